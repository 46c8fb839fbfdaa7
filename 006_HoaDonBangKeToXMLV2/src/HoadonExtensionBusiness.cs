/*
 * Builds the XML document for one receipt row from DHOADON_BIEN_LAI, and checks a proposed invoice
 * date against issued number ranges and invoices already used. CheckNgayHoaDon runs two lookups
 * inside the caller's transaction and stops at the first conflict it finds. CreateBIENLAI_XML
 * reads the receipt row and several lookup tables over a single connection, appends elements in a
 * fixed order to one StringBuilder, and returns the text. SQL is built by string concatenation,
 * and each string value placed inside quotes goes through EscapeSql first. Neither method throws
 * for data errors: each sets a MsgError based on MsgLib.LoiXuatHoaDon carrying the exception
 * message, and CreateBIENLAI_XML then returns an empty string.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;

namespace HoaDonBangKeToXML_V2
{
    public static partial class HoadonExtensionBusiness
    {
        /// <summary>
        /// Ghi đè lại business can thiệp từ bên ngoài
        /// </summary>
        public static clsHoaDonBusinessXMLOverridable objCustomize;

        /// <summary>
        /// Doubles each single quote so a value can sit inside a quoted SQL literal; for example
        /// a'b becomes a''b. A null input returns null, and concatenating that into the query adds
        /// nothing, which gives an empty literal ''.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Returns true only when neither query finds a conflict. On the first conflict, or on any
        /// exception, it fills msgError and returns false. Both queries run on objTrans, so they
        /// see uncommitted changes made earlier in the same transaction.
        /// </summary>
        private static bool CheckNgayHoaDon(string maSoThue, string mauSo, string kyHieu, DateTime ngayHoaDon, string maLoaiDon, ref MsgError msgError, SqlTransaction objTrans)
        {
            // Any failure, such as a lost connection or a missing column, is turned into a false
            // result with the exception text, so callers only need to check the return value.
            try
            {
                string sSql = string.Empty;
                DataSet objData = new DataSet();
                //Checked ngay hóa đơn khi tạo mới so với ngày bắt đầu 
                sSql = " select  NGAY_BAT_DAU_SU_DUNG from ( ";
                // The inner query takes the earliest start date across unused numbers (IS_SU_DUNG
                // = 0) in published ranges (IS_PHAT_HANH = '1'). Because MIN over no rows still
                // returns one NULL row, the outer filter is what removes the row when nothing
                // matches.
                sSql += " select  min( NGAY_BAT_DAU_SU_DUNG) as NGAY_BAT_DAU_SU_DUNG from DPHATHANH_HOADON A inner join DPHATHANH_CHITIET B on A.DPHATHANH_CHITIETID = B.DPHATHANH_CHITIETID  ";
                sSql += " where A.MA_DV = '" + EscapeSql(maSoThue) + "' AND A.MA_LOAI_HOA_DON = '" + EscapeSql(maLoaiDon) + "' AND A.IS_SU_DUNG = 0 AND B.IS_PHAT_HANH = '1'  ";
                // This query matches the series through the detail table's KY_HIEU_FULL, while the
                // second query uses KY_HIEU on DPHATHANH_HOADON itself.
                sSql += " AND B.KY_HIEU_FULL = '" + EscapeSql(kyHieu) + "' ";
                sSql += " AND A.MAU_SO = '" + EscapeSql(mauSo) + "' ) X ";
                // The bound is the end of the invoice day. For an invoice on day D, a start date
                // at any time on D passes, while any time on D+1 or later returns a row and fails
                // the check.
                sSql += " where  X.NGAY_BAT_DAU_SU_DUNG  > '" + ngayHoaDon.ToString("yyyy-MM-dd") + " 23:59:59' ";

                objData = SqlHelper.ExecuteDataset(objTrans, sSql, "DPHATHANH_HOADON");

                // A row here means the earliest unused number in this form and series only becomes
                // valid after the requested day, so the invoice date is too early.
                if (objData.Tables[0].Rows.Count > 0)
                {
                    msgError = MsgLib.LoiXuatHoaDon;
                    msgError.Description = "Bạn phải nhập ngày hóa đơn lớn hơn hoặc bằng ngày bắt đầu sử dụng";
                    return false;
                }
                //Checked ngay hóa đơn khi tạo mới so với ngày đã tạo hóa đơn
                sSql = "select  NGAY_SU_DUNG,SO_HOA_DON from DPHATHANH_HOADON ";
                sSql += " where MA_DV = '" + EscapeSql(maSoThue) + "' AND MA_LOAI_HOA_DON = '" + EscapeSql(maLoaiDon) + "'";
                sSql += " AND KY_HIEU = '" + EscapeSql(kyHieu) + "' ";
                sSql += " AND MAU_SO = '" + EscapeSql(mauSo) + "' ";
                sSql += " AND NGAY_SU_DUNG  > '" + ngayHoaDon.ToString("yyyy-MM-dd") + " 23:59:59'";
                // Only numbers already used (IS_SU_DUNG = 1) whose TRANG_THAI is 0 or NULL count;
                // rows with any other status are ignored.
                sSql += " AND IS_SU_DUNG = 1 ";
                sSql += " AND ISNULL(TRANG_THAI,0) = 0 ";
                // Sorting newest first puts the latest conflicting invoice in row 0, so the
                // message names the date the user must reach.
                sSql += " order by  NGAY_SU_DUNG desc ";
                objData = SqlHelper.ExecuteDataset(objTrans, sSql, "DPHATHANH_HOADON");

                if (objData.Tables[0].Rows.Count > 0)
                {
                    // The message repeats the conflicting NGAY_SU_DUNG as dd/MM/yyyy and adds that
                    // invoice's number. For example, if the latest conflicting row is number 120,
                    // the user is told to pick a date on or after that invoice's day.
                    string tb = "Bạn phải nhập ngày hóa đơn lớn hơn hoặc bằng ngày " + Convert.ToDateTime(objData.Tables[0].Rows[0]["NGAY_SU_DUNG"]).ToString("dd/MM/yyyy") + "\r\n( Vì đã có hóa đơn có số: " + objData.Tables[0].Rows[0]["SO_HOA_DON"]?.ToString() + " ngày " + Convert.ToDateTime(objData.Tables[0].Rows[0]["NGAY_SU_DUNG"]).ToString("dd/MM/yyyy") + ")";

                    msgError = MsgLib.LoiXuatHoaDon;
                    msgError.Description = tb;
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                msgError = MsgLib.LoiXuatHoaDon;
                msgError.Description = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Returns the receipt as an XML string, or an empty string with error filled if anything
        /// throws, including a missing receipt row. The connection is opened when needed and always
        /// closed in finally, even if the caller passed it in already open. glbIsSuDungNgoaiTeVAT
        /// set to 1 switches the currency code to the row's own value, and glbUrlWebTraCuu fills
        /// the lookup URL element.
        /// </summary>
        public static string CreateBIENLAI_XML(string DHOADON_BIEN_LAIID, ref MsgError error, SqlConnection connection, int glbIsSuDungNgoaiTeVAT, string glbUrlWebTraCuu)
        {
            DataSet objData = null;
            DataSet objLoaiHDon = null;
            // Collects one itemLien element per copy; it stays empty when no DPHATHANH_KHOITAO row
            // is found.
            string lienId = string.Empty;
            DataSet objXMLConfig = null;
            // Reused for each configured user-defined field in the loop further down.
            string strValue = string.Empty;
            try
            {
                // Opened only if not already open, yet closed unconditionally at the end.
                if (connection.State != System.Data.ConnectionState.Open)
                {
                    connection.Open();
                }
                string sSql = "";
                sSql = string.Format("SELECT * FROM DHOADON_BIEN_LAI WHERE DHOADON_BIEN_LAIID = '{0}'", EscapeSql(DHOADON_BIEN_LAIID));
                objData = SqlHelper.ExecuteDataset(connection, System.Data.CommandType.Text, sSql);

                // Rows[0] throws when the ID matches no receipt; the catch block turns that into
                // an empty result with the error set.
                string sLoaiHoaDon = objData.Tables[0].Rows[0]["MA_LOAI_HOA_DON"].ToString();
                sSql = string.Format("SELECT TEN_LOAI_HOA_DON FROM SLOAI_HOA_DON WHERE MA_LOAI_HOA_DON = '{0}'", EscapeSql(sLoaiHoaDon));
                objLoaiHDon = SqlHelper.ExecuteDataset(connection, System.Data.CommandType.Text, sSql);
                // Fallback title, used when the invoice type code has no row in SLOAI_HOA_DON.
                string tenLoaiHoaDon = "Hóa đơn";
                if (objLoaiHDon.Tables[0].Rows.Count > 0)
                {
                    tenLoaiHoaDon = Common.CheckNullString(objLoaiHDon.Tables[0].Rows[0]["TEN_LOAI_HOA_DON"]);
                }
                // The release ID is read as a number and written back into the query text with its
                // default formatting.
                double dblIDHD = Common.CheckNullNumber(objData.Tables[0].Rows[0]["DPHATHANH_KHOITAOID"]);
                sSql = string.Format("Select DPHATHANH_KHOITAO.* from DPHATHANH_KHOITAO where DPHATHANH_KHOITAOID = '{0}'", dblIDHD);
                DataSet objKhoiTao = SqlHelper.ExecuteDataset(connection, System.Data.CommandType.Text, sSql);
                if (objKhoiTao.Tables[0].Rows.Count > 0)
                {
                    // SO_LIEN sets how many LIENn columns are read. For example, SO_LIEN = 3 reads
                    // LIEN1, LIEN2 and LIEN3 and produces "Liên 1: …" through "Liên 3: …". A value
                    // of 0 or NULL produces none.
                    double slLien = Common.CheckNullNumber(objKhoiTao.Tables[0].Rows[0]["SO_LIEN"]);
                    for (int i = 1; i <= slLien; i++)
                    {
                        lienId = lienId + "<inv:itemLien><inv:Lien>Liên " + i.ToString() + ": " + objKhoiTao.Tables[0].Rows[0]["LIEN" + i.ToString()].ToString() + "</inv:Lien></inv:itemLien>";
                    }
                }

                // SELECT TAO LIST CAU CAU HINH HOA DON XML
                sSql = string.Format("Select * from SCAU_HINH_HOA_DON_XML where LOAI_BANG='HOADON_BIEN_LAI' AND MA_DV = '{0}'", EscapeSql(Convert.ToString(objData.Tables[0].Rows[0]["BEN_BAN_MA_DV"])));
                // Per-seller field mapping for this receipt type; its rows drive the configurable
                // userDefines elements later on.
                objXMLConfig = SqlHelper.ExecuteDataset(connection, System.Data.CommandType.Text, sSql);

                // Step 1: instantiate the StringBuilder class.
                StringBuilder strXml = new StringBuilder("");
                // The elements below are appended in a fixed order and without indentation;
                // readers of this XML may depend on that order.
                strXml.Append("<?xml version='1.0' encoding='utf-8'?>");
                strXml.Append("<inv:invoice xmlns:ds='http://www.w3.org/2000/09/xmldsig#' xmlns:inv='http://laphoadon.gdt.gov.vn/2014/09/invoicexml/v1'>");
                strXml.Append("<inv:viewData>");
                strXml.Append("<inv:printType>HD</inv:printType>");
                strXml.Append("</inv:viewData>");
                strXml.Append("<inv:invoiceData id='data'>");

                // The copy elements are added only when at least one copy was found, so no empty
                // placeholder is written.
                if (!string.IsNullOrEmpty(lienId))
                {
                    strXml.AppendLine(lienId);
                }

                strXml.Append("<inv:sellerAppRecordId />");
                strXml.Append("<inv:invoiceAppRecordId>" + objData.Tables[0].Rows[0]["DHOADON_BIEN_LAIID"]?.ToString() + "</inv:invoiceAppRecordId>");
                // Uses the first six characters of MAU_SO. A shorter or empty value makes
                // Substring throw, and the whole method then returns an empty string.
                strXml.Append("<inv:invoiceType>" + Common.CheckNullString(objData.Tables[0].Rows[0]["MAU_SO"]).Substring(0, 6) + "</inv:invoiceType>");
                strXml.Append("<inv:templateCode>" + objData.Tables[0].Rows[0]["MAU_SO"]?.ToString() + "</inv:templateCode>");
                strXml.Append("<inv:invoiceSeries>" + objData.Tables[0].Rows[0]["KY_HIEU"]?.ToString() + "</inv:invoiceSeries>");
                strXml.Append("<inv:invoiceNumber>" + objData.Tables[0].Rows[0]["SO_HOA_DON"]?.ToString() + "</inv:invoiceNumber>");
                strXml.Append("<inv:invoiceName>" + tenLoaiHoaDon + "</inv:invoiceName>");

                DateTime ngayHoaDon;

                // NGAY_HOA_DON is parsed three times, once each for issued, signed and submitted
                // date. All three get the same yyyy/MM/dd value, or all three are left empty if
                // the value does not parse.
                if (DateTime.TryParse(Common.CheckNullString(objData.Tables[0].Rows[0]["NGAY_HOA_DON"]), out ngayHoaDon))
                {
                    strXml.Append("<inv:invoiceIssuedDate>" + ngayHoaDon.ToString("yyyy'/'MM'/'dd") + "</inv:invoiceIssuedDate>");
                }
                else
                {
                    strXml.Append("<inv:invoiceIssuedDate></inv:invoiceIssuedDate>");
                }

                if (DateTime.TryParse(Common.CheckNullString(objData.Tables[0].Rows[0]["NGAY_HOA_DON"]), out ngayHoaDon))
                {
                    strXml.Append("<inv:signedDate>" + ngayHoaDon.ToString("yyyy'/'MM'/'dd") + "</inv:signedDate>");
                }
                else
                {
                    strXml.Append("<inv:signedDate></inv:signedDate>");
                }

                if (DateTime.TryParse(Common.CheckNullString(objData.Tables[0].Rows[0]["NGAY_HOA_DON"]), out ngayHoaDon))
                {
                    strXml.Append("<inv:submittedDate>" + ngayHoaDon.ToString("yyyy'/'MM'/'dd") + "</inv:submittedDate>");
                }
                else
                {
                    strXml.Append("<inv:submittedDate></inv:submittedDate>");
                }

                // The exchange rate is rounded to 2 decimals before being written as text.
                strXml.Append("<inv:exchangeRate>" + Common.CheckNullString(Math.Round(Common.CheckNullNumber(objData.Tables[0].Rows[0]["TY_GIA"]), 2)) + "</inv:exchangeRate>");

                // Only a flag value of 1 takes MA_NT from the row; any other value forces VND.
                if (glbIsSuDungNgoaiTeVAT == 1)
                {
                    strXml.Append("<inv:currencyCode>" + Common.CheckNullString(objData.Tables[0].Rows[0]["MA_NT"]) + "</inv:currencyCode>");
                }
                else
                {
                    strXml.Append("<inv:currencyCode>VND</inv:currencyCode>");
                }

                // Optional text fields follow one pattern: a non-empty value is XML-encoded with
                // ConvertXMLData, and an empty or DBNull value (whose ToString is empty) becomes a
                // self-closing element.
                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["GHI_CHU"].ToString()))
                {
                    strXml.Append("<inv:invoiceNote>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["GHI_CHU"])) + "</inv:invoiceNote>");
                }
                else
                {
                    strXml.Append("<inv:invoiceNote />");
                }

                strXml.Append("<inv:payments>");
                strXml.Append("<inv:payment>");

                sSql = string.Format("SELECT TEN_HINHTHUCTT FROM SHINHTHUCTT WHERE MA_HINHTHUCTT = '{0}'", EscapeSql(Convert.ToString(objData.Tables[0].Rows[0]["MA_HINHTHUCTT"])));
                // ExecuteScalar returns null when the payment code has no match; the ?. and ??
                // turn that into an empty method name instead of an exception.
                string tenHinhThucThanhToan = SqlHelper.ExecuteScalar(connection, System.Data.CommandType.Text, sSql)?.ToString() ?? "";

                strXml.Append("<inv:paymentMethodName>" + tenHinhThucThanhToan + "</inv:paymentMethodName>");
                strXml.Append("</inv:payment>");
                strXml.Append("</inv:payments>");

                strXml.Append("<inv:delivery>");

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["RECEITP"].ToString()))
                {
                    strXml.Append("<inv:deliveryOrderNumber>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["RECEITP"])) + "</inv:deliveryOrderNumber>");
                }
                else
                {
                    strXml.Append("<inv:deliveryOrderNumber />");
                }

                if (!string.IsNullOrEmpty(glbUrlWebTraCuu))
                {
                    strXml.Append("<inv:UrlWebTraCuu>" + Common.ConvertXMLData(glbUrlWebTraCuu) + "</inv:UrlWebTraCuu>");
                }
                else
                {
                    strXml.Append("<inv:UrlWebTraCuu/>");
                }

                DataSet dsChiNhanh = new DataSet();
                // Looks for a branch-issuing range (IS_TT_CN=1) that matches this seller, form and
                // series. Only the first matching row is used.
                dsChiNhanh = SqlHelper.ExecuteDataset(connection, CommandType.Text, "SELECT * FROM DPHATHANH_CHITIET WHERE MA_DV ='" + EscapeSql(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_BAN_MA_DV"])) + "' AND MAU_SO_HD='" + EscapeSql(objData.Tables[0].Rows[0]["MAU_SO"]?.ToString()) + "' AND KY_HIEU_FULL='" + EscapeSql(objData.Tables[0].Rows[0]["KY_HIEU"]?.ToString()) + "' AND IS_TT_CN=1");
                string maNhanHD = Common.CheckNullString(objData.Tables[0].Rows[0]["MA_NHAN_HOA_DON"]);
                // deliveryOrderContent is written only when such a branch row exists; without one,
                // that element is left out entirely rather than written empty.
                if (dsChiNhanh.Tables[0].Rows.Count > 0)
                {

                    strXml.AppendLine("<inv:fromWarehouseName>" + Common.ConvertXMLData(Common.CheckNullString(dsChiNhanh.Tables[0].Rows[0]["TEN_CN"])) + "</inv:fromWarehouseName>");
                    string maCN = Common.CheckNullString(dsChiNhanh.Tables[0].Rows[0]["MA_CN"]);
                    // The branch address comes from SCHI_NHANH by branch code and seller. A
                    // missing row gives an empty string through CheckNullString.
                    string traDiaChiHD = Common.CheckNullString(SqlHelper.ExecuteScalar(connection, CommandType.Text, "SELECT DIA_CHI FROM SCHI_NHANH WHERE MA_CN=N'" + EscapeSql(maCN) + "' AND MA_DV ='" + EscapeSql(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_BAN_MA_DV"])) + "'"));
                    strXml.AppendLine("<inv:deliveryOrderContent>" + Common.ConvertXMLData(traDiaChiHD) + "</inv:deliveryOrderContent>");

                    // Branch codes shorter than 4 characters cannot supply a 4-character suffix,
                    // so the receipt's MA_NHAN_HOA_DON is written unchanged.
                    if (!(maCN.Length < 4))
                    {
                        #region Bat buoc theo MST rieng
                        // For one specific seller tax code, the plain MA_NHAN_HOA_DON is always
                        // written, whatever the branch code. Contains matches that code anywhere
                        // in BEN_BAN_MA_DV.
                        if (objData.Tables[0].Rows[0]["BEN_BAN_MA_DV"].ToString().Contains("0100773885"))
                        {
                            strXml.AppendLine("<inv:containerNumber>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["MA_NHAN_HOA_DON"])) + "</inv:containerNumber>");
                        }
                        else
                        {
                            // Prefixes the last 4 characters of the branch code. For example,
                            // MA_CN "CN0012" with MA_NHAN_HOA_DON "ABC" gives "0012ABC".
                            maNhanHD = maCN.Substring(maCN.Length - 4, 4) + maNhanHD;
                            strXml.AppendLine("<inv:containerNumber>" + Common.ConvertXMLData(maNhanHD) + "</inv:containerNumber>");
                        }
                        #endregion

                    }
                    else
                    {
                        strXml.AppendLine("<inv:containerNumber>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["MA_NHAN_HOA_DON"])) + "</inv:containerNumber>");
                    }
                }
                else
                {
                    strXml.AppendLine("<inv:fromWarehouseName />");
                    strXml.AppendLine("<inv:containerNumber>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["MA_NHAN_HOA_DON"])) + "</inv:containerNumber>");
                }

                strXml.Append("</inv:delivery>");

                strXml.Append("<inv:sellerLegalName>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_BAN_TEN_DV"])) + "</inv:sellerLegalName>");
                // The seller tax code, phone and fax go in as read, without ConvertXMLData.
                strXml.Append("<inv:sellerTaxCode>" + Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_BAN_MA_DV"]) + "</inv:sellerTaxCode>");
                strXml.Append("<inv:sellerAddressLine>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_BAN_DIA_CHI"])) + "</inv:sellerAddressLine>");
                strXml.Append("<inv:sellerPhoneNumber>" + Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_BAN_DIEN_THOAI"]) + "</inv:sellerPhoneNumber>");
                strXml.Append("<inv:sellerFaxNumber>" + Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_BAN_FAX"]) + "</inv:sellerFaxNumber>");
                // Several seller contact elements are always emitted empty so that the element set
                // stays the same on every receipt.
                strXml.Append("<inv:sellerEmail />");

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TEN"].ToString()))
                {
                    strXml.Append("<inv:sellerBankName>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TEN"])) + "</inv:sellerBankName>");
                }
                else
                {
                    strXml.Append("<inv:sellerBankName />");
                }

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString()))
                {
                    strXml.Append("<inv:sellerBankAccount>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TAI_KHOAN"])) + "</inv:sellerBankAccount>");
                }
                else
                {
                    strXml.Append("<inv:sellerBankAccount />");
                }

                strXml.Append("<inv:sellerContactPersonName />");
                strXml.Append("<inv:sellerSignedPersonName />");
                strXml.Append("<inv:sellerSubmittedPersonName />");

                // Buyer fields use the same non-empty or self-closing pattern, one element per
                // column.
                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["BEN_MUA_HO_TEN"].ToString()))
                {
                    strXml.Append("<inv:buyerDisplayName>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_MUA_HO_TEN"])) + "</inv:buyerDisplayName>");
                }
                else
                {
                    strXml.Append("<inv:buyerDisplayName />");
                }

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["BEN_MUA_TEN_DV"].ToString()))
                {
                    strXml.Append("<inv:buyerLegalName>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_MUA_TEN_DV"])) + "</inv:buyerLegalName>");
                }
                else
                {
                    strXml.Append("<inv:buyerLegalName />");
                }

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["BEN_MUA_MA_DV"].ToString()))
                {
                    strXml.Append("<inv:buyerTaxCode>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_MUA_MA_DV"])) + "</inv:buyerTaxCode>");
                }
                else
                {
                    strXml.Append("<inv:buyerTaxCode />");
                }

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["BEN_MUA_MA"].ToString()))
                {
                    strXml.Append("<inv:contractNumber>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_MUA_MA"])) + "</inv:contractNumber>");
                }
                else
                {
                    strXml.Append("<inv:contractNumber />");
                }

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["BEN_MUA_DIA_CHI"].ToString()))
                {
                    strXml.Append("<inv:buyerAddressLine>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_MUA_DIA_CHI"])) + "</inv:buyerAddressLine>");
                }
                else
                {
                    strXml.Append("<inv:buyerAddressLine />");
                }

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["BEN_MUA_DIEN_THOAI"].ToString()))
                {
                    strXml.Append("<inv:buyerPhoneNumber>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_MUA_DIEN_THOAI"])) + "</inv:buyerPhoneNumber>");
                }
                else
                {
                    strXml.Append("<inv:buyerPhoneNumber />");
                }

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["BEN_MUA_FAX"].ToString()))
                {
                    strXml.Append("<inv:buyerFaxNumber>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_MUA_FAX"])) + "</inv:buyerFaxNumber>");
                }
                else
                {
                    strXml.Append("<inv:buyerFaxNumber />");
                }

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["BEN_MUA_EMAIL"].ToString()))
                {
                    strXml.Append("<inv:buyerEmail>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_MUA_EMAIL"])) + "</inv:buyerEmail>");
                }
                else
                {
                    strXml.Append("<inv:buyerEmail />");
                }

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TEN"].ToString()))
                {
                    strXml.Append("<inv:buyerBankName>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TEN"])) + "</inv:buyerBankName>");
                }
                else
                {
                    strXml.Append("<inv:buyerBankName />");
                }

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TAI_KHOAN"].ToString()))
                {
                    strXml.Append("<inv:buyerBankAccount>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TAI_KHOAN"])) + "</inv:buyerBankAccount>");
                }
                else
                {
                    strXml.Append("<inv:buyerBankAccount />");
                }

                // Opens the custom section. The fixed fields come first, then the fields
                // configured per seller, then DUEDATE.
                strXml.AppendLine("<inv:userDefines>");

                #region --------XML-------------


                // These fixed fields are always emitted, even when empty, since CheckNullString
                // and ConvertXMLData return text for a DBNull cell.
                strXml.Append("<SUBJECT>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["INVOICE_SUBJECT"].ToString())) + "</SUBJECT>");
                strXml.Append("<NGUOI_THU_HUONG>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BENEFICIARY_NAME"].ToString())) + "</NGUOI_THU_HUONG>");
                // The beneficiary account and bank are taken from the seller's own bank columns,
                // which also feed sellerBankAccount and sellerBankName above.
                strXml.Append("<SO_TAI_KHOAN_NTH>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString())) + "</SO_TAI_KHOAN_NTH>");
                strXml.Append("<TEN_NGAN_HANG_NTH>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TEN"].ToString())) + "</TEN_NGAN_HANG_NTH>");
                strXml.Append("<DIA_CHI_NGAN_HANG_NTH>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_DIA_CHI"].ToString())) + "</DIA_CHI_NGAN_HANG_NTH>");
                strXml.Append("<SWIFT_CODE>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["SWIFT_CODE"].ToString())) + "</SWIFT_CODE>");
                strXml.Append("<PROJECT_CODE>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["PROJECT_CODE"].ToString())) + "</PROJECT_CODE>");
                strXml.Append("<INVOICE_SUB_TYPE>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["INVOICE_SUB_TYPE"].ToString())) + "</INVOICE_SUB_TYPE>");
                strXml.Append("<PAYMENT_TYPE_IN_WORDS>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["PAYMENT_TYPE_IN_WORDS"].ToString())) + "</PAYMENT_TYPE_IN_WORDS>");
                strXml.Append("<PAY_TO_TYPE>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["PAY_TO_TYPE"].ToString())) + "</PAY_TO_TYPE>");
                strXml.Append("<ProjectPhone>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["PROJECT_PHONE"].ToString())) + "</ProjectPhone>");
                strXml.Append("<REF_NO>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["REF_NO"].ToString())) + "</REF_NO>");
                strXml.Append("<PAYMENT_NOTES>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["PAYMENT_NOTES"].ToString())) + "</PAYMENT_NOTES>");
                strXml.Append("<THOI_HAN_THANH_TOAN>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["THOI_HAN_THANH_TOAN"])) + "</THOI_HAN_THANH_TOAN>");
                strXml.Append("<TONG_DA_THANH_TOAN>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["TONG_DA_THANH_TOAN"])) + "</TONG_DA_THANH_TOAN>");
                strXml.Append("<CHECK_NO>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["CHECK_NO"].ToString())) + "</CHECK_NO>");
                strXml.Append("<MA_CN>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["MA_CN"].ToString())) + "</MA_CN>");

                strXml.Append("<TEN_CN>" + Common.ConvertXMLData(Common.CheckNullString(objData.Tables[0].Rows[0]["TEN_CN"].ToString())) + "</TEN_CN>");

                // Each config row adds one element named by TEN_XML. Rows whose TEN_BANG is not
                // HOADON_BIEN_LAI, or whose TEN_COT is not a column of the receipt row, produce an
                // empty element rather than being skipped.
                foreach (DataRow row in objXMLConfig.Tables[0].Rows)
                {
                    switch (row["TEN_BANG"].ToString())
                    {
                        case "HOADON_BIEN_LAI":
                            if (objData.Tables[0].Columns.Contains(row["TEN_COT"].ToString()))
                            {
                                // A DataRow cell holds DBNull rather than null when empty. DBNull
                                // then flows through the lines below as an empty string, with no
                                // type matched, and ends as a self-closing element. This break
                                // leaves only the switch, not the loop.
                                if (objData.Tables[0].Rows[0][row["TEN_COT"].ToString()] == null)
                                {
                                    strValue = "";
                                    break;
                                }
                                strValue = Common.ConvertXMLData(objData.Tables[0].Rows[0][row["TEN_COT"].ToString()].ToString());
                                Type type = objData.Tables[0].Rows[0][row["TEN_COT"].ToString()].GetType();
                                // Numeric columns are written through CheckNullNumber in the
                                // general format with en-US culture, so the decimal separator is a
                                // dot whatever the server culture.
                                if (type == typeof(int) || type == typeof(long) || type == typeof(decimal) || type == typeof(double))
                                {
                                    strValue = Common.CheckNullNumber(objData.Tables[0].Rows[0][row["TEN_COT"].ToString()]).ToString("G", new System.Globalization.CultureInfo("en-US"));
                                }
                                if (type == typeof(DateTime))
                                {
                                    if (DateTime.TryParse(Common.CheckNullString(objData.Tables[0].Rows[0][row["TEN_COT"].ToString()]), out ngayHoaDon))
                                    {
                                        // Configured date columns use dd/MM/yyyy, unlike the
                                        // yyyy/MM/dd used for the issue dates and DUEDATE.
                                        strValue = ngayHoaDon.ToString("dd'/'MM'/'yyyy");
                                    }
                                    else
                                    {
                                        strValue = "";
                                    }
                                }
                            }
                            else
                            {
                                strValue = "";
                            }
                            break;
                        default:
                            strValue = "";
                            break;
                    }
                    // An empty value after formatting becomes a self-closing element, so each
                    // config row always yields exactly one element.
                    if (!string.IsNullOrEmpty(strValue))
                    {
                        strValue = "<" + row["TEN_XML"]?.ToString() + ">" + strValue + "</" + row["TEN_XML"]?.ToString() + ">";
                    }
                    else
                    {
                        strValue = "<" + row["TEN_XML"]?.ToString() + "/>";
                    }
                    strXml.Append(strValue);
                }
                DateTime ngayThanhToan;
                // The due date comes from THOI_HAN_THANH_TOAN_NGAY. If that value is missing or
                // does not parse, an empty DUEDATE element is written.
                if (DateTime.TryParse(Common.CheckNullString(objData.Tables[0].Rows[0]["THOI_HAN_THANH_TOAN_NGAY"]), out ngayThanhToan))
                {
                    strXml.Append("<DUEDATE>" + ngayThanhToan.ToString("yyyy'/'MM'/'dd") + "</DUEDATE>");
                }
                else
                {
                    strXml.Append("<DUEDATE/>");
                }
                #endregion
                strXml.AppendLine("</inv:userDefines>");

                // A receipt carries no line items, so the items element is written empty.
                strXml.Append("<inv:items>");
                strXml.Append("</inv:items>");

                // The date text uses the server's current date when the XML is built, not
                // NGAY_HOA_DON.
                strXml.Append("<inv:dateView>ngày " + DateTime.Now.Day.ToString() + " tháng " + DateTime.Now.Month.ToString() + " năm " + DateTime.Now.Year.ToString() + "</inv:dateView>");

                // The absolute value is taken, so a negative TONG_THANH_TOAN is written as a
                // positive total, in en-US general format.
                strXml.Append("<inv:totalAmountWithVAT>" + Math.Abs(Common.CheckNullNumber(objData.Tables[0].Rows[0]["TONG_THANH_TOAN"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalAmountWithVAT>");

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU"].ToString()))
                {
                    // The amount-in-words texts are written without ConvertXMLData, unlike most
                    // text fields.
                    strXml.Append("<inv:totalAmountWithVATInWords>" + objData.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU"]?.ToString() + "</inv:totalAmountWithVATInWords>");
                }
                else
                {
                    strXml.Append("<inv:totalAmountWithVATInWords />");
                }

                if (!string.IsNullOrEmpty(objData.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU_NT"].ToString()))
                {
                    strXml.Append("<inv:totalAmountWithVATInWordsFrn>" + objData.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU_NT"]?.ToString() + "</inv:totalAmountWithVATInWordsFrn>");
                }
                else
                {
                    strXml.Append("<inv:totalAmountWithVATInWordsFrn />");
                }

                // A second, empty userDefines element follows the filled one inside invoiceData.
                strXml.Append("<inv:userDefines />");
                strXml.Append("</inv:invoiceData>");
                strXml.Append("</inv:invoice>");
                return strXml.ToString();
            }
            catch (Exception ex)
            {
                // Any exception from any step ends here. The caller gets an empty string and reads
                // the reason from error.Description.
                error = MsgLib.LoiXuatHoaDon;
                error.Description = ex.Message;
                return "";
            }
            finally
            {
                // Runs on both success and failure, so the connection is closed when the method
                // returns, whatever its state on entry.
                connection.Close();
            }
        }
    }
}
