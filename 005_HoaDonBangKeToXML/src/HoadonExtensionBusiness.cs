/*
 * Builds the XML text of one receipt record in an `inv:invoice` layout, and checks whether an
 * invoice date is allowed for a given unit, invoice type, series and template. `CheckNgayHoaDon`
 * runs two lookups through `ExecuteDatasetWithParameters` on the caller's transaction and returns
 * false as soon as one of them finds a blocking row. `CreateBIENLAI_XML` works on a plain
 * connection through `SqlHelper`: it reads the receipt row, looks up related names, copies and
 * branch data, and appends elements to one `StringBuilder` in a fixed order. Neither method throws
 * to its caller: failures are written into the `ref MsgError` argument, with false or an empty
 * string returned.
 */
using Gma.QrCodeNet.Encoding;
using System;
using HoaDonBangKeToXML_V2;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;

namespace HoaDonBangKeToXML
{
    public static partial class HoadonExtensionBusiness
    {
        public static clsHoaDonBusinessXMLOverridable objCustomize;

        private static DataSet ExecuteDatasetWithParameters(SqlTransaction objTrans, string sSQL, string tableName, string maSoThue, string maLoaiDon, string kyHieu, string mauSo)
        {
            // The command takes both the connection and the transaction from `objTrans`, so it
            // reads within that transaction and sees rows the transaction has already written but
            // not yet committed.
            using (SqlCommand cmd = new SqlCommand(sSQL, objTrans.Connection, objTrans))
            {
                // A null argument is bound as an empty string rather than DBNull, so a missing
                // value makes the equality filters look for blank columns instead of failing.
                cmd.Parameters.Add(new SqlParameter("@MA_DV", maSoThue ?? string.Empty));
                cmd.Parameters.Add(new SqlParameter("@MA_LOAI_HOA_DON", maLoaiDon ?? string.Empty));
                cmd.Parameters.Add(new SqlParameter("@KY_HIEU", kyHieu ?? string.Empty));
                cmd.Parameters.Add(new SqlParameter("@MAU_SO", mauSo ?? string.Empty));
                DataSet ds = new DataSet();
                using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                {
                    // `Fill` creates a single table under `tableName`, which is why callers can
                    // read the result as `Tables[0]`.
                    da.Fill(ds, tableName);
                }
                return ds;
            }
        }

        /// <summary>
        /// Returns true when `ngayHoaDon` is allowed for the unit, type, series and template. It
        /// returns false, with a message in `msgError`, when the earliest start-of-use date of
        /// unused released numbers is after that day, or when an already used, active invoice has a
        /// later use date. Any exception also yields false, with the exception message as the
        /// description.
        /// </summary>
        private static bool CheckNgayHoaDon(string maSoThue, string mauSo, string kyHieu, DateTime ngayHoaDon, string maLoaiDon, ref MsgError msgError, SqlTransaction objTrans)
        {
            try
            {
                string sSQL = string.Empty;
                DataSet downloadDataSet = new DataSet();
                //Kiểm tra nếu ngày hóa đơn < ngày bắt đầu sử dụng (thời điểm đăng ký sử dụng)
                sSQL = " select  NGAY_BAT_DAU_SU_DUNG from ( ";
                // The inner `MIN` always produces one row, even when nothing matches, and then its
                // value is NULL. The outer comparison with NULL is not true, so an empty match
                // returns no rows and does not block the invoice.
                sSQL = sSQL + " select  min( NGAY_BAT_DAU_SU_DUNG) as NGAY_BAT_DAU_SU_DUNG from DPHATHANH_HOADON A inner join DPHATHANH_CHITIET B on A.DPHATHANH_CHITIETID = B.DPHATHANH_CHITIETID  ";
                // Only numbers not yet used (`IS_SU_DUNG = 0`) whose detail record is released
                // (`IS_PHAT_HANH = '1'`) set the start date. The series is matched against
                // `KY_HIEU_FULL` of the detail table here, but against `KY_HIEU` of the invoice
                // table in the second query.
                sSQL = sSQL + " where A.MA_DV = @MA_DV AND A.MA_LOAI_HOA_DON = @MA_LOAI_HOA_DON AND A.IS_SU_DUNG = 0 AND B.IS_PHAT_HANH = '1'  ";
                sSQL = sSQL + " AND B.KY_HIEU_FULL = @KY_HIEU ";
                sSQL = sSQL + " AND A.MAU_SO = @MAU_SO ) X ";
                // The invoice date's time part is dropped and the bound is the last second of that
                // day. A start date later that same day therefore does not block, and only a start
                // date on a later day does.
                sSQL = sSQL + " where  X.NGAY_BAT_DAU_SU_DUNG  > '" + ngayHoaDon.ToString("yyyy-MM-dd") + " 23:59:59' ";
                downloadDataSet = ExecuteDatasetWithParameters(objTrans, sSQL, "DPHATHANH_HOADON", maSoThue, maLoaiDon, kyHieu, mauSo);
                // A returned row means the earliest start-of-use date falls on a day after the
                // invoice date.
                if (downloadDataSet.Tables[0].Rows.Count > 0)
                {
                    msgError = MsgLib.LoiXuatHoaDon;
                    msgError.Description = "Bạn phải nhập ngày hóa đơn lớn hơn hoặc bằng ngày bắt đầu sử dụng";
                    return false;
                }

                //Kiểm tra nếu ngày hóa đơn < ngày hóa đơn đã dùng trước đó
                sSQL = "select  NGAY_SU_DUNG,SO_HOA_DON from DPHATHANH_HOADON ";
                sSQL = sSQL + " where MA_DV = @MA_DV AND MA_LOAI_HOA_DON = @MA_LOAI_HOA_DON";
                sSQL = sSQL + " AND KY_HIEU = @KY_HIEU ";
                sSQL = sSQL + " AND MAU_SO = @MAU_SO ";
                // Same end-of-day bound as the first check: an invoice already used later on the
                // same day is not a conflict.
                sSQL = sSQL + " AND NGAY_SU_DUNG  > '" + ngayHoaDon.ToString("yyyy-MM-dd") + " 23:59:59'";
                sSQL += " AND IS_SU_DUNG = 1 ";
                sSQL += " AND ISNULL(TRANG_THAI,0) = 0 ";
                // Sorting descending puts the latest conflicting use date in row 0, and that row
                // is what the message below quotes.
                sSQL += " order by  NGAY_SU_DUNG desc ";
                downloadDataSet = ExecuteDatasetWithParameters(objTrans, sSQL, "DPHATHANH_HOADON", maSoThue, maLoaiDon, kyHieu, mauSo);
                if (downloadDataSet.Tables[0].Rows.Count > 0)
                {
                    // The message names the number and date of that latest later invoice,
                    // formatted as `dd/MM/yyyy`, so the user knows the earliest acceptable date.
                    string msg = "Bạn phải nhập ngày hóa đơn lớn hơn hoặc bằng ngày " + Convert.ToDateTime(downloadDataSet.Tables[0].Rows[0]["NGAY_SU_DUNG"]).ToString("dd/MM/yyyy") + "\r\n( Vì đã có hóa đơn có số: " + downloadDataSet.Tables[0].Rows[0]["SO_HOA_DON"] + " ngày " + Convert.ToDateTime(downloadDataSet.Tables[0].Rows[0]["NGAY_SU_DUNG"]).ToString("dd/MM/yyyy") + ")";
                    msgError = MsgLib.LoiXuatHoaDon;
                    msgError.Description = msg;

                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                // A query or conversion error is reported the same way as a date rule failure, so
                // callers cannot tell the two apart by the return value alone.
                msgError = MsgLib.LoiXuatHoaDon;
                msgError.Description = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Returns the XML string for the receipt with the given ID, or an empty string after
        /// filling `error` when anything throws. `glbIsSuDungNgoaiTeVAT` chooses between the stored
        /// currency code and a fixed `VND`. `glbUrlWebTraCuu` is copied into the `UrlWebTraCuu`
        /// element. The connection is opened if needed and is closed before returning in every
        /// case.
        /// </summary>
        public static string CreateBIENLAI_XML(string DHOADON_BIEN_LAIID, ref MsgError error, System.Data.SqlClient.SqlConnection connection, int glbIsSuDungNgoaiTeVAT, string glbUrlWebTraCuu)
        {
            DataSet downloadDataSet = null;
            DataSet downloadDataSetTenLoaiHoaDon = null;
            string sLien = string.Empty;

            DataSet dsMappingXML = null;
            string sValueOutput = string.Empty;
            try
            {
                // The connection is opened only when it is not already open, but the `finally`
                // block closes it regardless of the state it arrived in.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                string iCommandText = "";
                iCommandText = "SELECT * FROM DHOADON_BIEN_LAI WHERE DHOADON_BIEN_LAIID = @DHOADON_BIEN_LAIID";
                downloadDataSet = SqlHelper.ExecuteDataset(connection, CommandType.Text, iCommandText, new SqlParameter("@DHOADON_BIEN_LAIID", (object)DHOADON_BIEN_LAIID ?? DBNull.Value));
                // Every later step reads row 0 of this result. An unknown ID therefore raises an
                // exception here, which lands in the catch block and produces an empty result.
                string maloaihoadon = downloadDataSet.Tables[0].Rows[0]["MA_LOAI_HOA_DON"].ToString();

                iCommandText = "SELECT TEN_LOAI_HOA_DON FROM SLOAI_HOA_DON WHERE MA_LOAI_HOA_DON = @MA_LOAI_HOA_DON";
                downloadDataSetTenLoaiHoaDon = SqlHelper.ExecuteDataset(connection, CommandType.Text, iCommandText, new SqlParameter("@MA_LOAI_HOA_DON", maloaihoadon));
                // This fallback name is kept when the invoice type code has no row in
                // `SLOAI_HOA_DON`.
                string tenloaihoadon = "Hóa đơn";
                if (downloadDataSetTenLoaiHoaDon.Tables[0].Rows.Count > 0)
                {
                    tenloaihoadon = Common.CheckNullString(downloadDataSetTenLoaiHoaDon.Tables[0].Rows[0]["TEN_LOAI_HOA_DON"]);
                }

                // The initialisation record supplies the number of copies and the label of each
                // copy. If it is missing, `sLien` stays empty and no copy elements are written.
                double DPHATHANH_KHOITAOID = Common.CheckNullNumber(downloadDataSet.Tables[0].Rows[0]["DPHATHANH_KHOITAOID"]);
                iCommandText = "Select DPHATHANH_KHOITAO.* from DPHATHANH_KHOITAO where DPHATHANH_KHOITAOID = @DPHATHANH_KHOITAOID";
                DataSet downloadDataSetDphathanhId = SqlHelper.ExecuteDataset(connection, CommandType.Text, iCommandText, new SqlParameter("@DPHATHANH_KHOITAOID", DPHATHANH_KHOITAOID.ToString()));

                if (downloadDataSetDphathanhId.Tables[0].Rows.Count > 0)
                {
                    double soLien = Common.CheckNullNumber(downloadDataSetDphathanhId.Tables[0].Rows[0]["SO_LIEN"]);
                    // One `itemLien` element is written per copy, and the label is read from the
                    // column `LIEN` plus its index. For example, `SO_LIEN` = 3 produces three
                    // elements, "Liên 1: " followed by `LIEN1` up to "Liên 3: " followed by
                    // `LIEN3`. This requires those columns to exist for every index up to
                    // `SO_LIEN`.
                    for (int i = 1; i <= soLien; i++)
                    {
                        sLien = sLien + "<inv:itemLien>" + "<inv:Lien>" + "Liên " + i + ": " + downloadDataSetDphathanhId.Tables[0].Rows[0]["LIEN" + i] + "</inv:Lien>" + "</inv:itemLien>";
                    }
                }

                // These mapping rows, scoped to the seller's unit and the receipt table, drive the
                // dynamic `userDefines` tags written further down. The query result is kept until
                // the loop that uses it.
                iCommandText = "Select * from SCAU_HINH_HOA_DON_XML where LOAI_BANG='HOADON_BIEN_LAI' AND MA_DV = @MA_DV";
                dsMappingXML = SqlHelper.ExecuteDataset(connection, CommandType.Text, iCommandText, new SqlParameter("@MA_DV", downloadDataSet.Tables[0].Rows[0]["BEN_BAN_MA_DV"]));

                StringBuilder sqlQuery = new StringBuilder("");
                sqlQuery.Append("<?xml version='1.0' encoding='utf-8'?>");
                sqlQuery.Append("<inv:invoice xmlns:ds='http://www.w3.org/2000/09/xmldsig#'");
                sqlQuery.Append(" xmlns:inv='http://laphoadon.gdt.gov.vn/2014/09/invoicexml/v1'>");
                sqlQuery.Append("<inv:viewData>");
                sqlQuery.Append("<inv:printType>HD</inv:printType>");
                sqlQuery.Append("</inv:viewData>");
                sqlQuery.Append("<inv:invoiceData id='data'>");

                if(!string.IsNullOrEmpty(sLien))
                {
                    sqlQuery.AppendLine(sLien);
                }

                sqlQuery.Append("<inv:sellerAppRecordId />");
                sqlQuery.Append("<inv:invoiceAppRecordId>" + downloadDataSet.Tables[0].Rows[0]["DHOADON_BIEN_LAIID"] + "</inv:invoiceAppRecordId>");
                // The invoice type is the first six characters of the template code, so
                // `ABCDEF/123` gives `ABCDEF`. A template shorter than six characters throws, and
                // the method then returns an empty string.
                sqlQuery.Append("<inv:invoiceType>" + Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["MAU_SO"]).Substring(0, 6) + "</inv:invoiceType>");
                sqlQuery.Append("<inv:templateCode>" + downloadDataSet.Tables[0].Rows[0]["MAU_SO"] + "</inv:templateCode>");
                sqlQuery.Append("<inv:invoiceSeries>" + downloadDataSet.Tables[0].Rows[0]["KY_HIEU"] + "</inv:invoiceSeries>");
                sqlQuery.Append("<inv:invoiceNumber>" + downloadDataSet.Tables[0].Rows[0]["SO_HOA_DON"] + "</inv:invoiceNumber>");
                sqlQuery.Append("<inv:invoiceName>" + tenloaihoadon + "</inv:invoiceName>");
                DateTime ngayHoaDon;
                // The issued, signed and submitted dates are all taken from the same
                // `NGAY_HOA_DON` value. The quoted slashes in the format keep a literal `/`
                // whatever the current culture. An unparsable or null date writes an empty element
                // in each of the three places.
                if (DateTime.TryParse(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["NGAY_HOA_DON"]), out ngayHoaDon))
                {
                    sqlQuery.Append("<inv:invoiceIssuedDate>" + ngayHoaDon.ToString("yyyy'/'MM'/'dd") + "</inv:invoiceIssuedDate>");
                }
                else
                {
                    sqlQuery.Append("<inv:invoiceIssuedDate></inv:invoiceIssuedDate>");
                }
                //signedDate dùng chung FXML > parse xml
                if (DateTime.TryParse(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["NGAY_HOA_DON"]), out ngayHoaDon))
                {
                    sqlQuery.Append("<inv:signedDate>" + ngayHoaDon.ToString("yyyy'/'MM'/'dd") + "</inv:signedDate>");
                }
                else
                {
                    sqlQuery.Append("<inv:signedDate></inv:signedDate>");
                }
                //submittedDate dùng chung FXML > parse xml
                if (DateTime.TryParse(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["NGAY_HOA_DON"]), out ngayHoaDon))
                {
                    sqlQuery.Append("<inv:submittedDate>" + ngayHoaDon.ToString("yyyy'/'MM'/'dd") + "</inv:submittedDate>");
                }
                else
                {
                    sqlQuery.Append("<inv:submittedDate></inv:submittedDate>");
                }
                //exchangeRate dùng chung FXML > parse xml
                sqlQuery.Append("<inv:exchangeRate>" + Common.CheckNullString(Math.Round(Common.CheckNullNumber(downloadDataSet.Tables[0].Rows[0]["TY_GIA"]), 2)) + "</inv:exchangeRate>");
                // Only when the foreign-currency flag equals exactly 1 does the stored currency
                // code `MA_NT` appear. Any other value, including 0, writes `VND`.
                if (glbIsSuDungNgoaiTeVAT == 1)
                {
                    //currencyCode dùng chung FXML > parse xml
                    sqlQuery.Append("<inv:currencyCode>" + Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["MA_NT"]) + "</inv:currencyCode>");
                }
                else
                {
                    sqlQuery.Append("<inv:currencyCode>VND</inv:currencyCode>");
                }

                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["GHI_CHU"].ToString()))
                {
                    sqlQuery.Append("<inv:invoiceNote>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["GHI_CHU"])) + "</inv:invoiceNote>");
                }
                else
                {
                    sqlQuery.Append("<inv:invoiceNote />");
                }

                // thêm phương thức thanh toán
                sqlQuery.Append("<inv:payments>");
                sqlQuery.Append("<inv:payment>");
                iCommandText = "SELECT TEN_HINHTHUCTT FROM SHINHTHUCTT WHERE MA_HINHTHUCTT = @MA_HINHTHUCTT";
                // `Convert.ToString` turns a null scalar result (no matching payment method) into
                // an empty string, so the element is written empty rather than failing.
                string tenhttt = Convert.ToString(SqlHelper.ExecuteScalar(connection, CommandType.Text, iCommandText, new SqlParameter("@MA_HINHTHUCTT", Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["MA_HINHTHUCTT"]))));
                sqlQuery.Append("<inv:paymentMethodName>" + tenhttt + "</inv:paymentMethodName>");
                sqlQuery.Append("</inv:payment>");
                sqlQuery.Append("</inv:payments>");
                sqlQuery.Append("<inv:delivery>");
                //<deliveryOrderNumber> dùng chung FXML > parse xml
                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["RECEITP"].ToString()))
                {
                    sqlQuery.Append("<inv:deliveryOrderNumber>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["RECEITP"])) + "</inv:deliveryOrderNumber>");
                }
                else
                {
                    sqlQuery.Append("<inv:deliveryOrderNumber />");
                }

                #region Add Url Tra Cứu Tổng Cục Thuế

                if (!string.IsNullOrEmpty(glbUrlWebTraCuu))
                {
                    sqlQuery.Append("<inv:UrlWebTraCuu>" + Common.ConvertXMLData(glbUrlWebTraCuu) + "</inv:UrlWebTraCuu>");
                }
                else
                {
                    sqlQuery.Append("<inv:UrlWebTraCuu/>");
                }
                #endregion

                DataSet downloadDataSetDiaChiTiepNhan = new DataSet();

                // The detail record of this seller, template and series marked with `IS_TT_CN = 1`
                // supplies the branch data for the delivery block. When none exists, the else
                // branch writes an empty warehouse name and the raw receiving code.
                downloadDataSetDiaChiTiepNhan = SqlHelper.ExecuteDataset(connection, CommandType.Text, "SELECT * FROM DPHATHANH_CHITIET WHERE MA_DV = @MA_DV AND MAU_SO_HD = @MAU_SO_HD AND KY_HIEU_FULL = @KY_HIEU_FULL AND IS_TT_CN=1",
                    new SqlParameter("@MA_DV", Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_MA_DV"])),
                    new SqlParameter("@MAU_SO_HD", Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["MAU_SO"])),
                    new SqlParameter("@KY_HIEU_FULL", Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["KY_HIEU"])));
                // Holds the receipt's receiving code. Most sellers with a branch code of four or
                // more characters get the branch prefix added to it below.
                string maDiaChiTiepNhanHoaDon = Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["MA_NHAN_HOA_DON"]);

                if (downloadDataSetDiaChiTiepNhan.Tables[0].Rows.Count > 0)
                {
                    sqlQuery.AppendLine("<inv:fromWarehouseName>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSetDiaChiTiepNhan.Tables[0].Rows[0]["TEN_CN"])) + "</inv:fromWarehouseName>");

                    string macn = Common.CheckNullString(downloadDataSetDiaChiTiepNhan.Tables[0].Rows[0]["MA_CN"]);

                    // The branch address is looked up by branch code within the seller's unit and
                    // written as the delivery content. A missing branch gives an empty string
                    // through `CheckNullString`.
                    string diachicn = Common.CheckNullString(SqlHelper.ExecuteScalar(connection, CommandType.Text, "SELECT DIA_CHI FROM SCHI_NHANH WHERE MA_CN = @MA_CN AND MA_DV = @MA_DV",
                        new SqlParameter("@MA_CN", SqlDbType.NVarChar) { Value = macn },
                        new SqlParameter("@MA_DV", Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_MA_DV"]))));

                    sqlQuery.AppendLine("<inv:deliveryOrderContent>" + Common.ConvertXMLData(diachicn) + "</inv:deliveryOrderContent>");

                    // For branch codes of at least four characters, the container number becomes
                    // the last four characters of the branch code followed by the receiving code.
                    // For example, branch `CN0012` with receiving code `ABC` gives `0012ABC`.
                    // Shorter branch codes keep the receiving code unchanged.
                    if (macn.Length >= 4)
                    {
                        // Sellers whose unit code contains this literal keep the plain receiving
                        // code even when the branch code is long enough for the prefix.
                        if (downloadDataSet.Tables[0].Rows[0]["BEN_BAN_MA_DV"].ToString().Contains("0100773885"))
                        {
                            sqlQuery.AppendLine("<inv:containerNumber>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["MA_NHAN_HOA_DON"])) + "</inv:containerNumber>");
                        }
                        else
                        {
                            maDiaChiTiepNhanHoaDon = macn.Substring(macn.Length - 4, 4) + maDiaChiTiepNhanHoaDon;
                            sqlQuery.AppendLine("<inv:containerNumber>" + Common.ConvertXMLData(maDiaChiTiepNhanHoaDon) + "</inv:containerNumber>");
                        }
                    }
                    else
                    {
                        sqlQuery.AppendLine("<inv:containerNumber>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["MA_NHAN_HOA_DON"])) + "</inv:containerNumber>");
                    }

                }
                else
                {
                    sqlQuery.AppendLine("<inv:fromWarehouseName />");
                    sqlQuery.AppendLine("<inv:containerNumber>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["MA_NHAN_HOA_DON"])) + "</inv:containerNumber>");
                }
                sqlQuery.Append("</inv:delivery>");

                //thông tin người bán  
                sqlQuery.Append("<inv:sellerLegalName>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_TEN_DV"])) + "</inv:sellerLegalName>");
                sqlQuery.Append("<inv:sellerTaxCode>" + Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_MA_DV"]) + "</inv:sellerTaxCode>");
                sqlQuery.Append("<inv:sellerAddressLine>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_DIA_CHI"])) + "</inv:sellerAddressLine>");
                sqlQuery.Append("<inv:sellerPhoneNumber>" + Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_DIEN_THOAI"]) + "</inv:sellerPhoneNumber>");
                sqlQuery.Append("<inv:sellerFaxNumber>" + Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_FAX"]) + "</inv:sellerFaxNumber>");
                sqlQuery.Append("<inv:sellerEmail />");

                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TEN"].ToString()))
                {
                    sqlQuery.Append("<inv:sellerBankName>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TEN"])) + "</inv:sellerBankName>");
                }
                else
                {
                    sqlQuery.Append("<inv:sellerBankName />");
                }

                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString()))
                {
                    sqlQuery.Append("<inv:sellerBankAccount>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TAI_KHOAN"])) + "</inv:sellerBankAccount>");
                }
                else
                {
                    sqlQuery.Append("<inv:sellerBankAccount />");
                }

                sqlQuery.Append("<inv:sellerContactPersonName />");
                sqlQuery.Append("<inv:sellerSignedPersonName />");
                sqlQuery.Append("<inv:sellerSubmittedPersonName />");

                //thông tin người mua   
                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_HO_TEN"].ToString()))
                {
                    sqlQuery.Append("<inv:buyerDisplayName>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_HO_TEN"])) + "</inv:buyerDisplayName>");
                }
                else
                {
                    sqlQuery.Append("<inv:buyerDisplayName />");
                }

                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_TEN_DV"].ToString()))
                {
                    sqlQuery.Append("<inv:buyerLegalName>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_TEN_DV"])) + "</inv:buyerLegalName>");
                }
                else
                {
                    sqlQuery.Append("<inv:buyerLegalName />");
                }

                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_MA_DV"].ToString()))
                {
                    sqlQuery.Append("<inv:buyerTaxCode>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_MA_DV"])) + "</inv:buyerTaxCode>");
                }
                else
                {
                    sqlQuery.Append("<inv:buyerTaxCode />");
                }

                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_MA"].ToString()))
                {
                    sqlQuery.Append("<inv:contractNumber>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_MA"])) + "</inv:contractNumber>");
                }
                else
                {
                    sqlQuery.Append("<inv:contractNumber />");
                }

                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_DIA_CHI"].ToString()))
                {
                    sqlQuery.Append("<inv:buyerAddressLine>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_DIA_CHI"])) + "</inv:buyerAddressLine>");
                }
                else
                {
                    sqlQuery.Append("<inv:buyerAddressLine />");
                }

                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_DIEN_THOAI"].ToString()))
                {
                    sqlQuery.Append("<inv:buyerPhoneNumber>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_DIEN_THOAI"])) + "</inv:buyerPhoneNumber>");
                }
                else
                {
                    sqlQuery.Append("<inv:buyerPhoneNumber />");
                }

                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_FAX"].ToString()))
                {
                    sqlQuery.Append("<inv:buyerFaxNumber>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_FAX"])) + "</inv:buyerFaxNumber>");
                }
                else
                {
                    sqlQuery.Append("<inv:buyerFaxNumber />");
                }

                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_EMAIL"].ToString()))
                {
                    sqlQuery.Append("<inv:buyerEmail>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_EMAIL"])) + "</inv:buyerEmail>");
                }
                else
                {
                    sqlQuery.Append("<inv:buyerEmail />");
                }

                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TEN"].ToString()))
                {
                    sqlQuery.Append("<inv:buyerBankName>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TEN"])) + "</inv:buyerBankName>");
                }
                else
                {
                    sqlQuery.Append("<inv:buyerBankName />");
                }

                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TAI_KHOAN"].ToString()))
                {
                    sqlQuery.Append("<inv:buyerBankAccount>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TAI_KHOAN"])) + "</inv:buyerBankAccount>");
                }
                else
                {
                    sqlQuery.Append("<inv:buyerBankAccount />");
                }
                // The fixed custom tags come first and read their receipt columns by name. A
                // column missing from the `DHOADON_BIEN_LAI` row throws and ends the whole method
                // with an empty result.
                sqlQuery.AppendLine("<inv:userDefines>");

                sqlQuery.Append("<SUBJECT>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["INVOICE_SUBJECT"].ToString())) + "</SUBJECT>");
                sqlQuery.Append("<NGUOI_THU_HUONG>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BENEFICIARY_NAME"].ToString())) + "</NGUOI_THU_HUONG>");
                sqlQuery.Append("<SO_TAI_KHOAN_NTH>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString())) + "</SO_TAI_KHOAN_NTH>");
                sqlQuery.Append("<TEN_NGAN_HANG_NTH>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TEN"].ToString())) + "</TEN_NGAN_HANG_NTH>");
                sqlQuery.Append("<DIA_CHI_NGAN_HANG_NTH>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_DIA_CHI"].ToString())) + "</DIA_CHI_NGAN_HANG_NTH>");
                sqlQuery.Append("<SWIFT_CODE>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["SWIFT_CODE"].ToString())) + "</SWIFT_CODE>");
                sqlQuery.Append("<PROJECT_CODE>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["PROJECT_CODE"].ToString())) + "</PROJECT_CODE>");
                sqlQuery.Append("<INVOICE_SUB_TYPE>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["INVOICE_SUB_TYPE"].ToString())) + "</INVOICE_SUB_TYPE>");
                sqlQuery.Append("<PAYMENT_TYPE_IN_WORDS>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["PAYMENT_TYPE_IN_WORDS"].ToString())) + "</PAYMENT_TYPE_IN_WORDS>");
                sqlQuery.Append("<PAY_TO_TYPE>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["PAY_TO_TYPE"].ToString())) + "</PAY_TO_TYPE>");
                sqlQuery.Append("<ProjectPhone>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["PROJECT_PHONE"].ToString())) + "</ProjectPhone>");
                sqlQuery.Append("<REF_NO>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["REF_NO"].ToString())) + "</REF_NO>");
                sqlQuery.Append("<PAYMENT_NOTES>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["PAYMENT_NOTES"].ToString())) + "</PAYMENT_NOTES>");
                sqlQuery.Append("<THOI_HAN_THANH_TOAN>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["THOI_HAN_THANH_TOAN"])) + "</THOI_HAN_THANH_TOAN>");
                sqlQuery.Append("<TONG_DA_THANH_TOAN>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["TONG_DA_THANH_TOAN"])) + "</TONG_DA_THANH_TOAN>");
                sqlQuery.Append("<CHECK_NO>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["CHECK_NO"].ToString())) + "</CHECK_NO>");
                sqlQuery.Append("<MA_CN>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["MA_CN"].ToString())) + "</MA_CN>");
                sqlQuery.Append("<TEN_CN>" + Common.ConvertXMLData(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["TEN_CN"].ToString())) + "</TEN_CN>");

                #region Sinh thêm các tag động
                // Each mapping row adds one element named by `TEN_XML`. The value is taken only
                // when `TEN_BANG` is `HOADON_BIEN_LAI` and `TEN_COT` names an existing, non-null
                // column. Any other case writes an empty element. `sValueOutput` is reassigned on
                // every path, so no value carries over from the previous row.
                foreach (DataRow drMapping in dsMappingXML.Tables[0].Rows)
                {
                    string tenBang = drMapping["TEN_BANG"].ToString();
                    switch (tenBang)
                    {
                        case "HOADON_BIEN_LAI":
                            if (downloadDataSet.Tables[0].Columns.Contains(drMapping["TEN_COT"].ToString()))
                            {
                                if (downloadDataSet.Tables[0].Rows[0][drMapping["TEN_COT"].ToString()] == DBNull.Value)
                                {
                                    sValueOutput = "";
                                }
                                else
                                {
                                    sValueOutput = Common.ConvertXMLData(downloadDataSet.Tables[0].Rows[0][drMapping["TEN_COT"].ToString()].ToString());

                                    Type clrColType = downloadDataSet.Tables[0].Rows[0][drMapping["TEN_COT"].ToString()].GetType();
                                    // Numeric columns are written with general formatting in en-US
                                    // culture. A value of 1500000.5 therefore becomes `1500000.5`,
                                    // with a dot and no grouping, whatever the server culture.
                                    if (clrColType == typeof(Int32) || clrColType == typeof(Int64) || clrColType == typeof(decimal) || clrColType == typeof(double))
                                    {
                                        sValueOutput = Common.CheckNullNumber(downloadDataSet.Tables[0].Rows[0][drMapping["TEN_COT"].ToString()]).ToString("G", new CultureInfo("en-US"));
                                    }
                                    // Date columns are written day first as `dd/MM/yyyy`, which
                                    // differs from the `yyyy/MM/dd` used for the standard invoice
                                    // dates and for `DUEDATE`.
                                    if (clrColType == typeof(DateTime))
                                    {
                                        DateTime dt;
                                        if (DateTime.TryParse(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0][drMapping["TEN_COT"].ToString()]), out dt))
                                        {
                                            sValueOutput = dt.ToString("dd'/'MM'/'yyyy");
                                        }
                                        else
                                        {
                                            sValueOutput = "";
                                        }
                                    }
                                }
                            }
                            else
                            {
                                sValueOutput = "";
                            }
                            break;
                        default:
                            sValueOutput = "";
                            break;
                    }
                    // The element name is taken as stored in `TEN_XML`, so the mapping table must
                    // hold valid XML names. An empty value gives a self-closing tag.
                    if (!string.IsNullOrEmpty(sValueOutput))
                    {
                        sValueOutput = "<" + drMapping["TEN_XML"] + ">" + sValueOutput + "</" + drMapping["TEN_XML"] + ">";
                    }
                    else
                    {
                        sValueOutput = "<" + drMapping["TEN_XML"] + "/>";
                    }
                    sqlQuery.Append(sValueOutput);
                }
                #endregion

                DateTime dueDate;
                // The payment due date is written as `yyyy/MM/dd` when `THOI_HAN_THANH_TOAN_NGAY`
                // parses as a date, and as an empty `DUEDATE` element otherwise.
                if (DateTime.TryParse(Common.CheckNullString(downloadDataSet.Tables[0].Rows[0]["THOI_HAN_THANH_TOAN_NGAY"]), out dueDate))
                {
                    sqlQuery.Append("<DUEDATE>" + dueDate.ToString("yyyy'/'MM'/'dd") + "</DUEDATE>");
                }
                else
                {
                    sqlQuery.Append("<DUEDATE/>");
                }
                sqlQuery.AppendLine("</inv:userDefines>");

                // Receipts are written with an empty items list, so no line details appear in this
                // XML.
                sqlQuery.Append("<inv:items>");
                sqlQuery.Append("</inv:items>");
                // The view date is the time of generation taken from the server clock, not the
                // invoice date, and it is written in words with day, month and year numbers.
                sqlQuery.Append("<inv:dateView>ngày " + DateTime.Now.Day.ToString() + " tháng " + DateTime.Now.Month.ToString() + " năm " + DateTime.Now.Year.ToString() + "</inv:dateView>");
                // The total is made positive with `Math.Abs`, so a stored -250000 is written as
                // `250000`, using the same en-US general format as the dynamic numeric tags.
                sqlQuery.Append("<inv:totalAmountWithVAT>" + Math.Abs(Common.CheckNullNumber(downloadDataSet.Tables[0].Rows[0]["TONG_THANH_TOAN"])).ToString("G", new CultureInfo("en-US")) + "</inv:totalAmountWithVAT>");

                // The amounts in words are copied exactly as stored, in local and foreign
                // currency. An empty value writes a self-closing element.
                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU"].ToString()))
                {
                    sqlQuery.Append("<inv:totalAmountWithVATInWords>" + downloadDataSet.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU"] + "</inv:totalAmountWithVATInWords>");
                }
                else
                {
                    sqlQuery.Append("<inv:totalAmountWithVATInWords />");
                }

                if (!string.IsNullOrEmpty(downloadDataSet.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU_NT"].ToString()))
                {
                    sqlQuery.Append("<inv:totalAmountWithVATInWordsFrn>" + downloadDataSet.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU_NT"] + "</inv:totalAmountWithVATInWordsFrn>");
                }
                else
                {
                    sqlQuery.Append("<inv:totalAmountWithVATInWordsFrn />");
                }
                sqlQuery.Append("<inv:userDefines />");
                sqlQuery.Append("</inv:invoiceData>");
                sqlQuery.Append("</inv:invoice>");
                return sqlQuery.ToString();
            }
            catch (Exception ex)
            {
                // Any failure, including a missing row, column or short template code, is reported
                // through `error` with the exception message, and the empty return string is what
                // callers can test for.
                error = MsgLib.LoiXuatHoaDon;
                error.Description = ex.Message;
                return "";
            }
            finally
            {
                // Closing here hands the connection back closed even if the caller opened it
                // beforehand, so a caller that needs it again must reopen it.
                connection.Close();
            }

        }

    }
}
