/*
 * Builds the XML text for one invoice, found by its DHOADONID, as a single string in the inv:
 * namespace, reading the invoice header, its line items and several lookup tables over the
 * supplied SqlConnection. CreateHDDTXML_TT32 reads the header first and may hand the whole job to
 * CreateHDDTXMLBangKe. Otherwise it appends header, seller, buyer and delivery data, optional
 * extension and transport fields, one item element per line, a tax breakdown, totals, branch data
 * and the output of two customization hooks. VAT codes seen while items are written are gathered
 * into flags that feed CreateXMLChiTietThue. The thread culture is switched to en-US for the call,
 * and a finally block restores it and closes the connection.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Drawing.Imaging;
using Gma.QrCodeNet.Encoding;
using System.Globalization;
using System.Threading;
using System.Xml.Schema;
using static HoaDonBangKeToXML.HoadonExtensionBusiness;
using static HoaDonBangKeToXML_V2.HoaDonToHTML;

namespace HoaDonBangKeToXML_V2
{
    public static partial class HoadonExtensionBusiness
    {
        /// <summary>
        /// Returns the finished XML, or an empty string when any step throws; in that case error is
        /// set to MsgLib.LoiXuatHoaDon with the exception message as its description. A non-empty
        /// result does not mean error was left alone, because the two customization hooks can set
        /// error while building goes on. glbUrlWebTraCuu may be empty, and the lookup URL is then
        /// read from SYSPARA. glbIsSuDungHoaDonExtension must be exactly 1 for extension fields to
        /// be read. The connection is closed on return even if the caller opened it.
        /// </summary>
        public static string CreateHDDTXML_TT32(decimal dHoadonId, ref MsgError error, SqlConnection connection, String glbUrlWebTraCuu, bool isBangKe_ShowHangChung = true, int glbIsSuDungHoaDonExtension = 0)
        {
            // The caller's culture is saved here so the finally block can put it back on every
            // exit path, including the early delegation and the catch.
            System.Globalization.CultureInfo oldCI = Thread.CurrentThread.CurrentCulture;
            // With en-US, numbers written through ToString and string concatenation use '.' as the
            // decimal point, a '/' inside a custom date format prints as a slash, and
            // DateTime.TryParse reads date strings as month/day/year.
            Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");

            String MAU_SO = "";
            // These datasets are declared outside the try so they exist for the whole method;
            // ds_extension and ds_extension_hang stay null unless a matching extension
            // configuration row is found.
            DataSet ds = null;
            DataSet ds_hang = null;
            DataSet ds_extension = null;
            DataSet ds_extension_hang = null;
            DataSet ds_loai_hoa_don = null;
            DataSet ds_truong_mo_rong = null;
            DataSet ds_url_tra_cuu = null;
            try
            {
                // The connection is opened only if it is not already open, and the finally block
                // closes it either way.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                String strSQL = "";
                // dHoadonId is a decimal, so formatting it into the SQL puts digits only into the
                // statement. The rest of the method reads ds.Tables[0].Rows[0]; if no invoice has
                // this id, that read throws and the outer catch returns an empty string.
                strSQL = string.Format(@"SELECT * FROM DHOADON WHERE DHOADONID = {0}", dHoadonId);
                ds = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL);

                // When THONG_BAO_BANG_KE is 1 and the caller allows it, the whole document comes
                // from CreateHDDTXMLBangKe. The finally block still runs after that call, so the
                // connection is closed once the delegated work has finished.
                double v_thongbaobangke = Common.CheckNullNumber(ds.Tables[0].Rows[0]["THONG_BAO_BANG_KE"]);
                if (v_thongbaobangke == 1 && isBangKe_ShowHangChung)
                    return CreateHDDTXMLBangKe(dHoadonId, ref error, connection, glbUrlWebTraCuu, glbIsSuDungHoaDonExtension);

                // The LEFT JOIN keeps line items that have no matching unit in SDVT; the unit name
                // from SDVT comes back as TEN_DVT2 so it does not clash with the line's own
                // TEN_DVT column.
                strSQL = string.Format(@"SELECT h.*, s.TEN_DVT As TEN_DVT2 FROM DHOADON_HANG h LEFT JOIN SDVT s ON h.MA_DVT=s.MA_DVT WHERE DHOADONID={0}", dHoadonId);

                ds_hang = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL);

                #region Xử lý chuỗi URL
                // The SYSPARA lookup runs only when the caller passes no URL, keyed by the
                // seller's unit code. If no row is found, the URL stays empty and later produces
                // an empty UrlWebTraCuu element.
                if (string.IsNullOrEmpty(glbUrlWebTraCuu))
                {
                    //URL tra cứu của cơ quan thuế được lưu trong bảng SYSPARA
                    strSQL = string.Format("SELECT A.ECUSSTRING FROM SYSPARA  A  WHERE A.MA_DV = '{0}' AND A.CODE='URL_WEB_TRA_CUU'", Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_MA_DV"]).Replace("'", "''"));
                    ds_url_tra_cuu = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL);
                    if (ds_url_tra_cuu.Tables[0].Rows.Count > 0)
                    {
                        // The query selects ECUSSTRING but the row is read as ECUSString; DataRow
                        // column lookup by name ignores case when there is no exact match, so this
                        // reads the selected column.
                        glbUrlWebTraCuu = ds_url_tra_cuu.Tables[0].Rows[0]["ECUSString"].ToString();
                    }
                }

                #endregion

                // Single quotes in the payment code are doubled before being placed inside the SQL
                // string literal.
                strSQL = string.Format(@"SELECT TEN_HINHTHUCTT FROM SHINHTHUCTT WHERE MA_HINHTHUCTT = '{0}'", ds.Tables[0].Rows[0]["MA_HINHTHUCTT"].ToString().Replace("'", "''"));
                // ExecuteScalar yields null when no row matches, and the null-conditional chain
                // turns that into an empty string.
                String hinhthuctt = SqlHelper.ExecuteScalar(connection, CommandType.Text, strSQL)?.ToString() ?? "";

                // A non-blank HINH_THUC_TT on the invoice overrides the name looked up from
                // SHINHTHUCTT. A DBNull value has an empty ToString, so it fails the blank test
                // and the looked-up name is kept.
                if (ds.Tables[0].Rows[0]["HINH_THUC_TT"] != null)
                {
                    if (!ds.Tables[0].Rows[0]["HINH_THUC_TT"].ToString().Trim().Equals(string.Empty))
                    {
                        hinhthuctt = ds.Tables[0].Rows[0]["HINH_THUC_TT"].ToString();
                    }
                }

                // When extensions are off, the WHERE 1 = 0 query still returns the table schema
                // with no rows. The Select calls below then find nothing, and every later
                // extension block is skipped without needing null checks.
                if (glbIsSuDungHoaDonExtension == 1)
                {
                    strSQL = string.Format("Select * from DCAUHINH_MORONG where   MA_DV = '{0}'", ds.Tables[0].Rows[0]["BEN_BAN_MA_DV"].ToString().Replace("'", "''"));
                }
                else
                {
                    strSQL = string.Format("Select * from DCAUHINH_MORONG where 1 =0");
                }

                ds_truong_mo_rong = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL);
                DataRow[] dt;
                DataRow[] dtHang;

                // Configuration rows are split by the table they describe: invoice header versus
                // line items. Only the first row of each kind is used.
                dt = ds_truong_mo_rong.Tables[0].Select("BANG_DU_LIEU='DHOADON'");
                dtHang = ds_truong_mo_rong.Tables[0].Select("BANG_DU_LIEU='DHOADON_HANG'");

                List<TruongMoRong> lstDhoadon = new List<TruongMoRong>();
                List<TruongMoRong> lstDhoadon_Hang = new List<TruongMoRong>();

                if (dt.Length > 0)
                {
                    // The header field list comes from GetColumnActive on the first header
                    // configuration row. The header extension data is loaded only in this branch,
                    // and the later header extension step runs under the same dt.Length check, so
                    // ds_extension is never read while null.
                    lstDhoadon = GetColumnActive(dt[0]);

                    strSQL = string.Format(@"SELECT * FROM DHOADON_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    ds_extension = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL);
                }

                // Same rule for line items: ds_extension_hang is loaded only when a line
                // configuration row exists, and the per-item lookup later runs only under the same
                // dtHang.Length check.
                if (dtHang.Length > 0)
                {
                    lstDhoadon_Hang = GetColumnActive(dtHang[0]);

                    strSQL = string.Format(@"SELECT * FROM DHOADON_HANG_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    ds_extension_hang = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL);
                }

                // The invoice type code is kept in v_ma_loai_hoa_don because the "07" test near
                // the end of the method reads it again.
                string v_ma_loai_hoa_don = ds.Tables[0].Rows[0]["MA_LOAI_HOA_DON"].ToString();
                strSQL = string.Format(@"SELECT TEN_LOAI_HOA_DON FROM SLOAI_HOA_DON WHERE MA_LOAI_HOA_DON = '{0}'", v_ma_loai_hoa_don.Replace("'", "''"));
                // This lookup goes through Common.FillDataSetInHashTableCache, with
                // "SLOAI_HOA_DON" as its last argument, rather than straight through SqlHelper.
                ds_loai_hoa_don = Common.FillDataSetInHashTableCache(strSQL, connection, "SLOAI_HOA_DON");
                // Stays "Hóa đơn" when no SLOAI_HOA_DON row matches the type code.
                string v_loai_hoa_don = "Hóa đơn";
                if (ds_loai_hoa_don.Tables[0].Rows.Count > 0)
                {
                    v_loai_hoa_don = Common.CheckNullString(ds_loai_hoa_don.Tables[0].Rows[0]["TEN_LOAI_HOA_DON"]);
                }

                // The document is built as text, element by element, so the order of Append calls
                // is the element order in the output.
                StringBuilder str_xml = new StringBuilder("");
                str_xml.Append(@"<?xml version='1.0' encoding='utf-8'?>");
                str_xml.Append(@"<inv:invoice xmlns:ds='http://www.w3.org/2000/09/xmldsig#' xmlns:inv='http://laphoadon.gdt.gov.vn/2014/09/invoicexml/v1'>");
                str_xml.Append(@"<inv:viewData>");
                // Because a header flag of 1 normally delegates earlier, BK is written here only
                // when the caller passed isBangKe_ShowHangChung as false.
                if (v_thongbaobangke == 1)
                {
                    str_xml.Append(@"<inv:printType>BK</inv:printType>");
                }
                else
                {
                    str_xml.Append(@"<inv:printType>HD</inv:printType>");
                }
                str_xml.Append(@"</inv:viewData>");
                str_xml.Append(@"<inv:invoiceData id='data'>");
                str_xml.Append(@"<inv:sellerAppRecordId />");
                str_xml.Append("<inv:invoiceAppRecordId>" + ds.Tables[0].Rows[0]["DHOADONID"] + "</inv:invoiceAppRecordId>");


                // For type "07", MAU_SO is written whole. Any other type writes only its first six
                // characters, so "01GTKT0/001" gives "01GTKT". A MAU_SO shorter than six
                // characters makes Substring throw, and the outer catch then returns an empty
                // string.
                if (Common.CheckNullString(ds.Tables[0].Rows[0]["MA_LOAI_HOA_DON"]) == "07")
                {
                    str_xml.Append("<inv:invoiceType>" + Common.CheckNullString(ds.Tables[0].Rows[0]["MAU_SO"]) + "</inv:invoiceType>");
                }
                else
                {
                    str_xml.Append("<inv:invoiceType>" + Common.CheckNullString(ds.Tables[0].Rows[0]["MAU_SO"]).Substring(0, 6) + "</inv:invoiceType>");
                }

                str_xml.Append("<inv:templateCode>" + ds.Tables[0].Rows[0]["MAU_SO"] + "</inv:templateCode>");
                // MAU_SO is kept for two later prefix tests: "03XKNB" switches on the transport
                // fields, and "03" adds quantityIn to each item.
                MAU_SO = Common.CheckNullString(ds.Tables[0].Rows[0]["MAU_SO"]);

                str_xml.Append("<inv:invoiceSeries>" + ds.Tables[0].Rows[0]["KY_HIEU"] + "</inv:invoiceSeries>");

                str_xml.Append("<inv:invoiceNumber>" + ds.Tables[0].Rows[0]["SO_HOA_DON"] + "</inv:invoiceNumber>");

                str_xml.Append("<inv:invoiceName>" + v_loai_hoa_don + "</inv:invoiceName>");
                // The issued, signed and submitted dates all take NGAY_HOA_DON. A null date gives
                // an empty element in each case, so all three elements are always present.
                if (!(ds.Tables[0].Rows[0]["NGAY_HOA_DON"] == DBNull.Value))
                {
                    str_xml.Append("<inv:invoiceIssuedDate>" + Convert.ToDateTime(ds.Tables[0].Rows[0]["NGAY_HOA_DON"]).ToString("yyyy/MM/dd") + "</inv:invoiceIssuedDate>");
                }
                else
                {
                    str_xml.Append("<inv:invoiceIssuedDate></inv:invoiceIssuedDate>");
                }
                if (!(ds.Tables[0].Rows[0]["NGAY_HOA_DON"] == DBNull.Value))
                {
                    str_xml.Append("<inv:signedDate>" + Convert.ToDateTime(ds.Tables[0].Rows[0]["NGAY_HOA_DON"]).ToString("yyyy/MM/dd") + "</inv:signedDate>");
                }
                else
                {
                    str_xml.Append("<inv:signedDate></inv:signedDate>");
                }
                if (!(ds.Tables[0].Rows[0]["NGAY_HOA_DON"] == DBNull.Value))
                {
                    str_xml.Append("<inv:submittedDate>" + Convert.ToDateTime(ds.Tables[0].Rows[0]["NGAY_HOA_DON"]).ToString("yyyy/MM/dd") + "</inv:submittedDate>");
                }
                else
                {
                    str_xml.Append("<inv:submittedDate></inv:submittedDate>");
                }
                // The rate is rounded to two decimals, so 23456.789 is written as 23456.79, with
                // '.' as the separator under en-US.
                str_xml.Append("<inv:exchangeRate>" + Common.CheckNullString(Math.Round(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TY_GIA"]), 2)) + "</inv:exchangeRate>");
                str_xml.AppendLine("<inv:currencyCode>" + ds.Tables[0].Rows[0]["MA_NT"] + "</inv:currencyCode>");

                // DBNull.ToString() returns an empty string. Tests of this shape therefore treat a
                // null column like an empty one and write a self-closing element. The same pattern
                // repeats for most optional header fields below.
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["GHI_CHU"].ToString()))
                {
                    str_xml.Append("<inv:invoiceNote>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["GHI_CHU"])) + "</inv:invoiceNote>");
                }
                else
                {
                    str_xml.Append("<inv:invoiceNote />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["GHI_CHU_NB"].ToString()))
                {
                    str_xml.AppendLine("<inv:INTERNALNOTE>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["GHI_CHU_NB"])) + "</inv:INTERNALNOTE>");
                }
                else
                {
                    str_xml.AppendLine("<inv:INTERNALNOTE />");
                }
                // The adjustment status is always written, and the original-invoice block is added
                // only for a status greater than 1.
                str_xml.Append("<inv:adjustmentType>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"])) + "</inv:adjustmentType>");

                if (Common.CheckNullInt(ds.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"]) > 1)
                {
                    DateTime v_ngayhoadongoc;
                    // If the original invoice date does not parse, v_ngayhoadongoc keeps
                    // DateTime.MinValue, and the reference text then shows the date as 01/01/0001.
                    DateTime.TryParse(Common.CheckNullString(ds.Tables[0].Rows[0]["NGAY_HOA_DON_GOC"]), out v_ngayhoadongoc);
                    // Quoting the slashes in the format prints them as written whatever the
                    // culture, giving day/month/year in the reference text.
                    String strOriginalInvoiceId = string.Format("Số: {0} Ký hiệu: {1} Ngày: {2}", Common.CheckNullString(ds.Tables[0].Rows[0]["SO_HOA_DON_GOC"]), Common.CheckNullString(ds.Tables[0].Rows[0]["KY_HIEU_GOC"]), v_ngayhoadongoc.ToString("dd'/'MM'/'yyyy"));
                    str_xml.Append("<inv:originalInvoiceId>" + strOriginalInvoiceId + "</inv:originalInvoiceId>");
                    str_xml.Append("<inv:additionalReferenceDesc>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["NOI_DUNG_DIEU_CHINH"])) + "</inv:additionalReferenceDesc>");
                    DateTime v_ngaydieuchinh;
                    // The adjustment date is written as year/month/day. If the value does not
                    // parse, the element is written empty rather than left out.
                    if (DateTime.TryParse(Common.CheckNullString(ds.Tables[0].Rows[0]["NGAY_DIEU_CHINH"]), out v_ngaydieuchinh))
                    {
                        str_xml.Append("<inv:additionalReferenceDate>" + v_ngaydieuchinh.ToString("yyyy'/'MM'/'dd") + "</inv:additionalReferenceDate>");
                    }
                    else
                    {
                        str_xml.Append("<inv:additionalReferenceDate></inv:additionalReferenceDate>");
                    }
                }

                // Only one payment entry is written, holding the payment method name worked out
                // above and the payment term text.
                str_xml.Append("<inv:payments>");
                str_xml.Append("<inv:payment>");
                str_xml.Append("<inv:paymentMethodName>" + Common.ConvertXMLData(hinhthuctt) + "</inv:paymentMethodName>");
                str_xml.Append("<inv:paymentNote>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["THOI_HAN_THANH_TOAN"])) + "</inv:paymentNote>");
                str_xml.Append("</inv:payment>");
                str_xml.Append("</inv:payments>");

                str_xml.Append("<inv:delivery>");
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["RECEITP"].ToString()))
                {
                    str_xml.Append("<inv:deliveryOrderNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["RECEITP"])) + "</inv:deliveryOrderNumber>");
                }
                else
                {
                    str_xml.Append("<inv:deliveryOrderNumber />");
                }
                // The URL is either the caller's value or the SYSPARA value found earlier; when
                // both are empty, the element is written self-closing.
                if (!string.IsNullOrEmpty(glbUrlWebTraCuu))
                {
                    str_xml.Append("<inv:UrlWebTraCuu>" + Common.ConvertXMLData(glbUrlWebTraCuu) + "</inv:UrlWebTraCuu>");
                }
                else
                {
                    str_xml.Append("<inv:UrlWebTraCuu/>");
                }
                str_xml.AppendLine("<inv:fromWarehouseName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["NOI_XUAT_HOA_DON"])) + "</inv:fromWarehouseName>");
                str_xml.AppendLine("<inv:containerNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["MA_NHAN_HOA_DON"])) + "</inv:containerNumber>");
                str_xml.Append("</inv:delivery>");
                str_xml.Append("<inv:sellerLegalName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_TEN_DV"])) + "</inv:sellerLegalName>");
                // The seller tax code is written as read, while the seller's name and address go
                // through Common.ConvertXMLData.
                String strBENBAN_MA_DV = Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_MA_DV"]);
                str_xml.Append("<inv:sellerTaxCode>" + strBENBAN_MA_DV + "</inv:sellerTaxCode>");
                str_xml.Append("<inv:sellerAddressLine>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_DIA_CHI"])) + "</inv:sellerAddressLine>");
                DataSet ds_donvi = null;
                strSQL = String.Format(@"SELECT * FROM SDONVI WHERE MA_DV = '{0}'", Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_MA_DV"]).Replace("'", "''"));
                // The seller's unit record supplies email, phone, fax, foreign-language name and
                // bank account holder. When SDONVI has no row, these five elements are left out
                // entirely rather than written empty.
                ds_donvi = Common.FillDataSetInHashTableCache(strSQL, connection, "SDONVI");

                if (ds_donvi.Tables[0].Rows.Count > 0)
                {
                    str_xml.Append("<inv:sellerEmail>" + Common.CheckNullString(ds_donvi.Tables[0].Rows[0]["EMAIL"]) + "</inv:sellerEmail>");
                    str_xml.Append("<inv:sellerPhoneNumber>" + Common.CheckNullString(ds_donvi.Tables[0].Rows[0]["DIEN_THOAI"]) + "</inv:sellerPhoneNumber>");
                    str_xml.Append("<inv:sellerFaxNumber>" + Common.CheckNullString(ds_donvi.Tables[0].Rows[0]["FAX"]) + "</inv:sellerFaxNumber>");
                    str_xml.Append("<inv:sellerLegalNameFrn>" + Common.ConvertXMLData(Common.CheckNullString(ds_donvi.Tables[0].Rows[0]["TEN_DV_TIENG_ANH"])) + "</inv:sellerLegalNameFrn>");
                    str_xml.Append("<inv:sellerBankAccName>" + Common.ConvertXMLData(Common.CheckNullString(ds_donvi.Tables[0].Rows[0]["NGAN_HANG_CHU_TAI_KHOAN1"])) + "</inv:sellerBankAccName>");
                }

                // Seller bank name and account come from the invoice row itself, not from SDONVI,
                // so they are written even when the unit lookup finds nothing.
                if (!string.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TEN"].ToString()))
                {
                    str_xml.Append("<inv:sellerBankName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TEN"])) + "</inv:sellerBankName>");
                }
                else
                {
                    str_xml.Append("<inv:sellerBankName />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString()))
                {
                    str_xml.Append("<inv:sellerBankAccount>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TAI_KHOAN"])) + "</inv:sellerBankAccount>");
                }
                else
                {
                    str_xml.Append("<inv:sellerBankAccount />");
                }
                str_xml.Append("<inv:sellerContactPersonName />");
                str_xml.Append("<inv:sellerSignedPersonName />");
                str_xml.Append("<inv:sellerSubmittedPersonName />");
                // Buyer fields follow one rule: a non-empty value goes through ConvertXMLData, and
                // an empty or null value gives a self-closing element, so every buyer element is
                // present.
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_HO_TEN"].ToString()))
                {
                    str_xml.Append("<inv:buyerDisplayName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_HO_TEN"])) + "</inv:buyerDisplayName>");
                }
                else
                {
                    str_xml.Append("<inv:buyerDisplayName />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_TEN_DV"].ToString()))
                {
                    str_xml.Append("<inv:buyerLegalName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_TEN_DV"])) + "</inv:buyerLegalName>");
                }
                else
                {
                    str_xml.Append("<inv:buyerLegalName />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_MA_DV"].ToString()))
                {
                    str_xml.Append("<inv:buyerTaxCode>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_MA_DV"])) + "</inv:buyerTaxCode>");
                }
                else
                {
                    str_xml.Append("<inv:buyerTaxCode />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_MA"].ToString()))
                {
                    str_xml.Append("<inv:BuyerCode>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_MA"])) + "</inv:BuyerCode>");
                }
                else
                {
                    str_xml.Append("<inv:BuyerCode />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_DIA_CHI"].ToString()))
                {
                    str_xml.Append("<inv:buyerAddressLine>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_DIA_CHI"])) + "</inv:buyerAddressLine>");
                }
                else
                {
                    str_xml.Append("<inv:buyerAddressLine />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_DIEN_THOAI"].ToString()))
                {
                    str_xml.Append("<inv:buyerPhoneNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_DIEN_THOAI"])) + "</inv:buyerPhoneNumber>");
                }
                else
                {
                    str_xml.Append("<inv:buyerPhoneNumber />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_FAX"].ToString()))
                {
                    str_xml.Append("<inv:buyerFaxNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_FAX"])) + "</inv:buyerFaxNumber>");
                }
                else
                {
                    str_xml.Append("<inv:buyerFaxNumber />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_EMAIL"].ToString()))
                {
                    str_xml.Append("<inv:buyerEmail>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_EMAIL"])) + "</inv:buyerEmail>");
                }
                else
                {
                    str_xml.Append("<inv:buyerEmail />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TEN"].ToString()))
                {
                    str_xml.Append("<inv:buyerBankName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TEN"])) + "</inv:buyerBankName>");
                }
                else
                {
                    str_xml.Append("<inv:buyerBankName />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TAI_KHOAN"].ToString()))
                {
                    str_xml.Append("<inv:buyerBankAccount>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TAI_KHOAN"])) + "</inv:buyerBankAccount>");
                }
                else
                {
                    str_xml.Append("<inv:buyerBankAccount />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["SO_HOP_DONG"].ToString()))
                {
                    str_xml.Append("<inv:contractNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["SO_HOP_DONG"])) + "</inv:contractNumber>");
                }
                else
                {
                    str_xml.Append("<inv:contractNumber />");
                }
                // The contract date is turned into a string and parsed again under en-US. A date
                // column that was formatted under the same culture parses back to the same date.
                // An empty or unparsable value gives an empty element.
                DateTime v_ngayhopdong;
                if (DateTime.TryParse(Common.CheckNullString(ds.Tables[0].Rows[0]["NGAY_HOP_DONG"]), out v_ngayhopdong))
                {
                    str_xml.Append("<inv:contractDate>" + v_ngayhopdong.ToString("yyyy/MM/dd") + "</inv:contractDate>");
                }
                else
                {
                    str_xml.Append("<inv:contractDate></inv:contractDate>");
                }
                DateTime v_ngaynhandonhang;
                if (DateTime.TryParse(Common.CheckNullString(ds.Tables[0].Rows[0]["NGAY_NHAN_DON_HANG"]), out v_ngaynhandonhang))
                {
                    str_xml.Append("<inv:receivingDate>" + v_ngaynhandonhang.ToString("yyyy/MM/dd") + "</inv:receivingDate>");
                }
                else
                {
                    str_xml.Append("<inv:receivingDate></inv:receivingDate>");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["SO_DON_HANG"].ToString()))
                {
                    str_xml.Append("<inv:orderNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["SO_DON_HANG"])) + "</inv:orderNumber>");
                }
                else
                {
                    str_xml.Append("<inv:orderNumber />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["DON_VI_NHAN_HANG"].ToString()))
                {
                    str_xml.Append("<inv:receivingComany>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["DON_VI_NHAN_HANG"])) + "</inv:receivingComany>");
                }
                else
                {
                    str_xml.Append("<inv:receivingComany />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["DIA_DIEM_NHAN_HANG"].ToString()))
                {
                    str_xml.Append("<inv:deliveryLocation>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["DIA_DIEM_NHAN_HANG"])) + "</inv:deliveryLocation>");
                }
                else
                {
                    str_xml.Append("<inv:deliveryLocation />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["DIEU_KIEN_GIAO_HANG"].ToString()))
                {
                    str_xml.Append("<inv:deliveryCondition>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["DIEU_KIEN_GIAO_HANG"])) + "</inv:deliveryCondition>");
                }
                else
                {
                    str_xml.Append("<inv:deliveryCondition />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["CHECK_NO"].ToString()))
                {
                    str_xml.Append("<inv:checkNo>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["CHECK_NO"])) + "</inv:checkNo>");
                }
                else
                {
                    str_xml.Append("<inv:checkNo />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["SO_BIEN_LAI"].ToString()))
                {
                    str_xml.Append("<inv:integrateKey>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["SO_BIEN_LAI"])) + "</inv:integrateKey>");
                }
                else
                {
                    str_xml.Append("<inv:integrateKey />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["SO_THAM_CHIEU_1"].ToString()))
                {
                    str_xml.Append("<inv:referenceNumber1>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["SO_THAM_CHIEU_1"])) + "</inv:referenceNumber1>");
                }
                else
                {
                    str_xml.Append("<inv:referenceNumber1 />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["SO_THAM_CHIEU_2"].ToString()))
                {
                    str_xml.Append("<inv:referenceNumber2>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["SO_THAM_CHIEU_2"])) + "</inv:referenceNumber2>");
                }
                else
                {
                    str_xml.Append("<inv:referenceNumber2 />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["PHI_KHAC"].ToString()))
                {
                    str_xml.Append("<inv:otherFees>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["PHI_KHAC"])) + "</inv:otherFees>");
                }
                else
                {
                    str_xml.Append("<inv:otherFees />");
                }



                // Unlike the fields above, useOfType, refDocNO and refDocType are left out
                // entirely when empty.
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["LOAI_HINH_SU_DUNG"].ToString()))
                {
                    str_xml.Append("<inv:useOfType>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["LOAI_HINH_SU_DUNG"])) + "</inv:useOfType>");

                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["REF_DOC_NO"].ToString()))
                {
                    str_xml.Append("<inv:refDocNO>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["REF_DOC_NO"])) + "</inv:refDocNO>");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["REF_DOC_TYPE"].ToString()))
                {
                    str_xml.Append("<inv:refDocType>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["REF_DOC_TYPE"])) + "</inv:refDocType>");

                }

                //qr_code
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["MA_QR_CODE"].ToString()))
                {
                    // The QR text is rendered by GetStringBase64QRCode, and its base64 output is
                    // wrapped as a PNG data URI before it is written.
                    string v_qr_base64 = "";
                    String str_code = Common.CheckNullString(ds.Tables[0].Rows[0]["MA_QR_CODE"]);
                    try
                    {
                        if (str_code.Length > 0)
                        {
                            v_qr_base64 = GetStringBase64QRCode(str_code);
                            v_qr_base64 = string.Format("data:image/png;base64,{0}", v_qr_base64);
                            str_xml.Append("<inv:qrCode>" + Common.ConvertXMLData(Common.CheckNullString(v_qr_base64)) + "</inv:qrCode>");
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any QR failure is rethrown with a prefixed message. The outer catch then
                        // turns it into the error description, and the method returns an empty
                        // string.
                        throw new Exception("Lỗi tạo QRCode: " + ex.Message);
                    }
                }
                else
                {
                    str_xml.Append("<inv:qrCode />");
                }
                
                
                // The userDefines element is always written; it holds header extension fields only
                // when a header configuration row was found.
                str_xml.AppendLine("<inv:userDefines>");

                if (dt.Length > 0)
                {
                    string str = CreateNodeExtension(ds_extension, lstDhoadon);
                    if (!string.IsNullOrEmpty(str))
                    {
                        str_xml.AppendLine(str);
                    }
                }

                str_xml.AppendLine("</inv:userDefines>");

                // For a MAU_SO starting with "03XKNB", every transport element below is written
                // even when its column is null. For other templates, an element is written only
                // when its column is not DBNull. These elements carry no inv: prefix.
                bool baoCao = MAU_SO.StartsWith("03XKNB");
                if (baoCao || ds.Tables[0].Rows[0]["TEN_DON_VI_VAN_CHUYEN"] != DBNull.Value) str_xml.Append("<shipPartyName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["TEN_DON_VI_VAN_CHUYEN"].ToString())) + "</shipPartyName>");
                if (baoCao || ds.Tables[0].Rows[0]["LENH_DIEU_DONG_SO"] != DBNull.Value) str_xml.Append("<commandMoveNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["LENH_DIEU_DONG_SO"].ToString())) + "</commandMoveNumber>");
                if (baoCao || ds.Tables[0].Rows[0]["HO_TEN_NGUOI_VAN_CHUYEN"] != DBNull.Value) str_xml.Append("<shipPersonName>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["HO_TEN_NGUOI_VAN_CHUYEN"].ToString())) + "</shipPersonName>");
                if (baoCao || ds.Tables[0].Rows[0]["MA_PHUONG_TIEN_VAN_CHUYEN"] != DBNull.Value) str_xml.Append("<shipDriverCode>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["MA_PHUONG_TIEN_VAN_CHUYEN"].ToString())) + "</shipDriverCode>");
                if (baoCao || ds.Tables[0].Rows[0]["MA_KHO_XUAT"] != DBNull.Value) str_xml.Append("<storedExportCode>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["MA_KHO_XUAT"].ToString())) + "</storedExportCode>");
                if (baoCao || ds.Tables[0].Rows[0]["MA_KHO_NHAP"] != DBNull.Value) str_xml.Append("<storedImportCode>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["MA_KHO_NHAP"].ToString())) + "</storedImportCode>");
                if (baoCao || ds.Tables[0].Rows[0]["BIEN_SO_XE"] != DBNull.Value) str_xml.Append("<driverPlateNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BIEN_SO_XE"].ToString())) + "</driverPlateNumber>");
                if (baoCao || ds.Tables[0].Rows[0]["LENH_DIEU_DONG_VE_VIEC"] != DBNull.Value) str_xml.Append("<commandMoveOfWork>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["LENH_DIEU_DONG_VE_VIEC"].ToString())) + "</commandMoveOfWork>");
                if (baoCao || ds.Tables[0].Rows[0]["SO_HOP_DONG_VAN_CHUYEN"] != DBNull.Value) str_xml.Append("<shipContractNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["SO_HOP_DONG_VAN_CHUYEN"].ToString())) + "</shipContractNumber>");
                if (baoCao || ds.Tables[0].Rows[0]["LENH_DIEU_DONG_CUA"] != DBNull.Value) str_xml.Append("<commandMoveOfOther>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["LENH_DIEU_DONG_CUA"].ToString())) + "</commandMoveOfOther>");
                // The three transport dates are parsed from their string form. When baoCao forces
                // a null date in, the parse fails and an empty element is written.
                if (baoCao || ds.Tables[0].Rows[0]["NGAY_XUAT_KHO"] != DBNull.Value)
                {
                    DateTime result = DateTime.MinValue;
                    if (DateTime.TryParse(Common.CheckNullString(ds.Tables[0].Rows[0]["NGAY_XUAT_KHO"]), out result))
                    {
                        str_xml.Append("<storedExportDate>" + result.ToString("yyyy'/'MM'/'dd") + "</storedExportDate>");
                    }
                    else
                    {
                        str_xml.Append("<storedExportDate></storedExportDate>");
                    }
                }
                if (baoCao || ds.Tables[0].Rows[0]["NGAY_NHAP_KHO"] != DBNull.Value)
                {
                    DateTime result = DateTime.MinValue;
                    if (DateTime.TryParse(Common.CheckNullString(ds.Tables[0].Rows[0]["NGAY_NHAP_KHO"]), out result))
                    {
                        str_xml.Append("<storedImportDate>" + result.ToString("yyyy'/'MM'/'dd") + "</storedImportDate>");
                    }
                    else
                    {
                        str_xml.Append("<storedImportDate></storedImportDate>");
                    }
                }
                if (baoCao || ds.Tables[0].Rows[0]["LENH_DIEU_DONG_NGAY"] != DBNull.Value)
                {
                    DateTime result = DateTime.MinValue;
                    if (DateTime.TryParse(Common.CheckNullString(ds.Tables[0].Rows[0]["LENH_DIEU_DONG_NGAY"]), out result))
                    {
                        str_xml.Append("<commandMoveDate>" + result.ToString("yyyy'/'MM'/'dd") + "</commandMoveDate>");
                    }
                    else
                    {
                        str_xml.Append("<commandMoveDate></commandMoveDate>");
                    }
                }

                // Each flag records whether at least one line carried a given VAT code. They are
                // set inside the item loop and read only once, by CreateXMLChiTietThue after the
                // loop.
                bool v_isthuesuat10p = false;
                bool v_isthuesuat8p = false;
                bool v_isthuesuat5p = false;
                bool v_isthuesuat0p = false;
                bool v_isthuesuatKKP = false;


                str_xml.Append("<inv:items>");
                // One item element is written per DHOADON_HANG row, in the order the query returns
                // them.
                foreach (DataRow dr_lh in ds_hang.Tables[0].Rows)
                {
                    str_xml.Append("<inv:item>");
                    str_xml.Append("<inv:lineNumber>" + Common.CheckNullString(dr_lh["STT"]) + "</inv:lineNumber>");
                    if (!String.IsNullOrEmpty(dr_lh["MA_HANG"].ToString()))
                    {
                        str_xml.Append("<inv:itemCode>" + Common.ConvertXMLData(Common.CheckNullString(dr_lh["MA_HANG"])) + "</inv:itemCode>");
                    }
                    else
                    {
                        str_xml.Append("<inv:itemCode />");
                    }
                    str_xml.Append("<inv:itemName>" + Common.ConvertXMLData(Common.CheckNullString(dr_lh["TEN_HANG"])) + "</inv:itemName>");
                    str_xml.Append("<inv:unitCode>" + Common.ConvertXMLData(Common.CheckNullString(dr_lh["MA_DVT"])) + "</inv:unitCode>");
                    // The line's own unit name wins. When it is empty, the SDVT name from the LEFT
                    // JOIN is used, and that may also be empty when no unit matched.
                    string v_unit_name = Common.CheckNullString(dr_lh["TEN_DVT"]);
                    string v_unit_name2 = Common.CheckNullString(dr_lh["TEN_DVT2"]);
                    if (v_unit_name.Equals(string.Empty)) v_unit_name = v_unit_name2;
                    str_xml.Append("<inv:unitName>" + Common.ConvertXMLData(v_unit_name) + "</inv:unitName>");
                    // Quantity, prices and amounts are left out when null, and are written through
                    // CheckNullString under the en-US culture set at the start.
                    if (!(dr_lh["SO_LUONG"] == DBNull.Value))
                    {
                        str_xml.Append("<inv:quantity>" + Common.CheckNullString(dr_lh["SO_LUONG"]) + "</inv:quantity>");
                    }
                    // quantityIn is added only for templates whose MAU_SO starts with "03". A
                    // MAU_SO shorter than two characters throws here, and the outer catch handles
                    // it.
                    if (MAU_SO.Substring(0, 2) == "03")
                    {
                        str_xml.Append("<inv:quantityIn>" + Common.CheckNullString(dr_lh["SO_LUONG_NHAP"]) + "</inv:quantityIn>");
                    }
                    if (!(dr_lh["DON_GIA"] == DBNull.Value))
                    {
                        str_xml.Append("<inv:unitPrice>" + Common.CheckNullString(dr_lh["DON_GIA"]) + "</inv:unitPrice>");
                    }
                    if (!(dr_lh["THANH_TIEN"] == DBNull.Value))
                    {
                        str_xml.Append("<inv:itemTotalAmountWithoutVat>" + Common.CheckNullString(dr_lh["THANH_TIEN"]) + "</inv:itemTotalAmountWithoutVat>");
                    }

                    if (!(dr_lh["DON_GIA_NT"] == DBNull.Value))
                    {
                        str_xml.Append("<inv:unitPriceFrn>" + Common.CheckNullString(dr_lh["DON_GIA_NT"]) + "</inv:unitPriceFrn>");
                    }

                    if (!(dr_lh["THANH_TIEN_NT"] == DBNull.Value))
                    {
                        str_xml.Append("<inv:itemTotalAmountWithoutVatFrn>" + Common.CheckNullString(dr_lh["THANH_TIEN_NT"]) + "</inv:itemTotalAmountWithoutVatFrn>");
                    }

                    if (!(dr_lh["VAT_TIEN_NT"] == DBNull.Value))
                    {
                        str_xml.Append("<inv:VatAmountFrn>" + Common.CheckNullString(dr_lh["VAT_TIEN_NT"]) + "</inv:VatAmountFrn>");
                    }

                    if (!(dr_lh["THANH_TIEN_SAU_THUE_NT"] == DBNull.Value))
                    {
                        str_xml.Append("<inv:ItemTotalAmountWithVatFrn>" + Common.CheckNullString(dr_lh["THANH_TIEN_SAU_THUE_NT"]) + "</inv:ItemTotalAmountWithVatFrn>");
                    }

                    if (!(dr_lh["THANH_TIEN_SAU_THUE"] == DBNull.Value))
                    {
                        str_xml.Append("<inv:ItemTotalAmountWithVat>" + Common.CheckNullString(dr_lh["THANH_TIEN_SAU_THUE"]) + "</inv:ItemTotalAmountWithVat>");
                    }

                    // The VAT code is written as a decimal. It is also read as an integer to set
                    // the matching flag for the tax breakdown, and a line with a null VAT sets no
                    // flag.
                    if (!(dr_lh["VAT"] == DBNull.Value))
                    {
                        str_xml.Append("<inv:vatPercentage>" + Common.CheckNullDecimal(dr_lh["VAT"]).ToString() + "</inv:vatPercentage>");
                        int v_Vat = Common.CheckNullInt(dr_lh["VAT"]);
                        if (v_Vat == -2) v_isthuesuatKKP = true;
                        if (v_Vat == -1) v_isthuesuat10p = true;
                        if (v_Vat == 0) v_isthuesuat8p = true;
                        if (v_Vat == 5) v_isthuesuat5p = true;
                        if (v_Vat == 10) v_isthuesuat0p = true;
                    }
                    // The isIncreaseItem element depends on the header's adjustment status. With
                    // status 5, it follows the line's IS_DIEU_CHINH, where 1 gives true. With
                    // status 9, it is always false. Any other status writes no element.
                    if (Common.CheckNullInt(ds.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"]) == 5)
                    {
                        if (Common.CheckNullInt(dr_lh["IS_DIEU_CHINH"]) == 1)
                        {
                            str_xml.Append("<inv:isIncreaseItem>true</inv:isIncreaseItem>");
                        }
                        else
                        {
                            str_xml.Append("<inv:isIncreaseItem>false</inv:isIncreaseItem>");
                        }
                    }
                    else if (Common.CheckNullInt(ds.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"]) == 9)
                    {
                        str_xml.Append("<inv:isIncreaseItem>false</inv:isIncreaseItem>");
                    }

                    // vatAmount is always written, even for a null VAT_TIEN.
                    str_xml.Append("<inv:vatAmount>" + Common.CheckNullString(dr_lh["VAT_TIEN"]) + "</inv:vatAmount>");

                    if (!(dr_lh["CHIET_KHAU_PHAN_TRAM"] == DBNull.Value))
                    {
                        str_xml.Append("<inv:CHIET_KHAU_PHAN_TRAM>" + Common.CheckNullString(dr_lh["CHIET_KHAU_PHAN_TRAM"]) + "</inv:CHIET_KHAU_PHAN_TRAM>");
                    }

                    if (!(dr_lh["CHIET_KHAU_TIEN"] == DBNull.Value))
                    {
                        str_xml.Append("<inv:CHIET_KHAU_TIEN>" + Common.CheckNullString(dr_lh["CHIET_KHAU_TIEN"]) + "</inv:CHIET_KHAU_TIEN>");
                    }

                    // THANH_TIEN_SAU_CK is read only when the item query returned such a column.
                    // Without this check, indexing a missing column would throw and end the
                    // export.
                    if (ds_hang.Tables[0].Columns.Contains("THANH_TIEN_SAU_CK"))
                    {
                        if (!(dr_lh["THANH_TIEN_SAU_CK"] == DBNull.Value))
                        {
                            str_xml.Append("<inv:ItemTotalAmountWithDiscount>" + Common.CheckNullString(dr_lh["THANH_TIEN_SAU_CK"]) + "</inv:ItemTotalAmountWithDiscount>");
                        }
                    }

                    #region Extension hàng hóa
                    if (dtHang.Length > 0)
                    {
                        // Extension data for a line is matched by its DHOADON_HANGID, and only the
                        // first matching row is used. A line with no extension row gets no
                        // extension fields.
                        DataRow[] extension_Hangs = ds_extension_hang.Tables[0].Select("DHOADON_HANGID=" + dr_lh["DHOADON_HANGID"]);
                        if (extension_Hangs.Length > 0)
                        {
                            string str = CreateNodeExtension(extension_Hangs.First(), lstDhoadon_Hang);
                            if (!string.IsNullOrEmpty(str)) str_xml.AppendLine(str);
                        }
                    }


                    #endregion Extension hàng hóa
                    string v_message_goods_add = "";
                    string xmlRowAdd = "";
                    // The customization hook can add extra XML to each item. When it returns
                    // nothing but sets a message, error is filled in, but the loop keeps going and
                    // the XML is still returned.
                    xmlRowAdd = GoodsAddXMLCustomize(dHoadonId, ds, ds_hang, dr_lh, connection, ref v_message_goods_add);
                    if (!string.IsNullOrEmpty(xmlRowAdd))
                    {
                        str_xml.AppendLine(xmlRowAdd);
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(v_message_goods_add))
                        {
                            error = MsgLib.LoiXuatHoaDon;
                            error.Description = v_message_goods_add;
                        }
                    }

                    str_xml.Append("</inv:item>");
                }
                str_xml.Append("</inv:items>");

                // The tax breakdown is built after all lines are read, so the flags reflect every
                // line's VAT code.
                string doc_chi_tiet_thue = CreateXMLChiTietThue(ds, v_isthuesuatKKP, v_isthuesuat10p, v_isthuesuat8p, v_isthuesuat5p, v_isthuesuat0p);
                str_xml.AppendLine(doc_chi_tiet_thue);

                // Totals are written as absolute values with the "G" format under en-US, so
                // -1500000 becomes 1500000. For status 5 adjustments, the sign is carried by the
                // is*Pos elements written further down.
                var v_tong_tien_thue = Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_TIEN_THUE"]);
                var v_tong_vat_nt = Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_VAT_NT"]);

                str_xml.Append("<inv:totalVATAmount>" + Math.Abs(v_tong_tien_thue).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalVATAmount>");
                str_xml.Append("<inv:totalVATAmountFrn>" + Math.Abs(v_tong_vat_nt).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalVATAmountFrn>");
                str_xml.Append("<inv:totalAmountWithVAT>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_THANH_TOAN"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalAmountWithVAT>");
                str_xml.Append("<inv:totalAmountWithVATFrn>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_THANH_TOAN_NT"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalAmountWithVATFrn>");

                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU"].ToString()))
                {
                    str_xml.Append("<inv:totalAmountWithVATInWords>" + ds.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU"] + "</inv:totalAmountWithVATInWords>");
                }
                else
                {
                    str_xml.Append("<inv:totalAmountWithVATInWords />");
                }
                if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU_NT"].ToString()))
                {
                    str_xml.Append("<inv:totalAmountWithVATInWordsFrn>" + ds.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU_NT"] + "</inv:totalAmountWithVATInWordsFrn>");
                }
                else
                {
                    str_xml.Append("<inv:totalAmountWithVATInWordsFrn />");
                }

                // CHIET_KHAU and TONG_CHIET_KHAU are both written as absolute values, even when
                // the columns are null.
                str_xml.Append("<inv:CHIET_KHAU>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["CHIET_KHAU"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:CHIET_KHAU>");
                str_xml.Append("<inv:discountAmount>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:discountAmount>");

                if (ds_hang.Tables[0].Columns.Contains("TONG_CHIET_KHAU_HANG"))
                {
                    if (!String.IsNullOrEmpty(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU_HANG"].ToString()))
                    {
                        str_xml.Append("<inv:ToltalGoodDiscountAmount>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU_HANG"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:ToltalGoodDiscountAmount>");
                    }
                }

                // Only a total discount strictly above zero gives true; zero or a negative
                // discount gives false.
                if (Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU"]) > 0)
                {
                    str_xml.Append("<inv:isDiscountAmtPos>true</inv:isDiscountAmtPos>");
                }
                else
                {
                    str_xml.Append("<inv:isDiscountAmtPos>false</inv:isDiscountAmtPos>");
                }
                str_xml.Append("<inv:discountAmountFrn>" + Math.Abs(Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU_NT"])).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:discountAmountFrn>");
                if (Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU_NT"]) > 0)
                {
                    str_xml.Append("<inv:isDiscountAmtPosFrn>true</inv:isDiscountAmtPosFrn>");
                }
                else
                {
                    str_xml.Append("<inv:isDiscountAmtPosFrn>false</inv:isDiscountAmtPosFrn>");
                }
                // For status 5, each sign flag is written true when its amount is above zero and
                // false when below. When the amount is exactly zero, the element is left out.
                if (Common.CheckNullInt(ds.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"]) == 5)
                {
                    if (Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_THANH_TOAN"]) > 0)
                    {
                        str_xml.Append("<inv:isTotalAmountPos>true</inv:isTotalAmountPos>");
                    }

                    if (Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_THANH_TOAN"]) < 0)
                    {
                        str_xml.Append("<inv:isTotalAmountPos>false</inv:isTotalAmountPos>");
                    }

                    // The VAT sign uses the sum of TONG_VAT and TONG_VAT5; for example, 100 plus
                    // -150 gives -50, so false is written.
                    if ((Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_VAT"]) + Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_VAT5"])) > 0)
                    {
                        str_xml.Append("<inv:isTotalVATAmountPos>true</inv:isTotalVATAmountPos>");
                    }

                    if ((Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_VAT"]) + Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_VAT5"])) < 0)
                    {
                        str_xml.Append("<inv:isTotalVATAmountPos>false</inv:isTotalVATAmountPos>");
                    }

                    if (Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_TIEN_HANG"]) > 0)
                    {
                        str_xml.Append("<inv:isTotalAmtWithoutVatPos>true</inv:isTotalAmtWithoutVatPos>");
                    }

                    if (Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_TIEN_HANG"]) < 0)
                    {
                        str_xml.Append("<inv:isTotalAmtWithoutVatPos>false</inv:isTotalAmtWithoutVatPos>");
                    }
                }

                // totalAmountWithoutVATNoneDiscount is the goods total before discount, written
                // without sign.
                var v_tong_tien_hang = Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_TIEN_HANG"]);
                str_xml.Append("<inv:totalAmountWithoutVATNoneDiscount>" + Math.Abs(v_tong_tien_hang).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalAmountWithoutVATNoneDiscount>");

                // The net amount is goods total minus total discount, then made absolute. For
                // example, 1000000 minus 50000 is written as 950000. The foreign-currency figure
                // below follows the same rule using the _NT columns.
                var v_tong_tien_hang_sau_ck = Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_TIEN_HANG"]) - Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU"]);
                str_xml.Append("<inv:totalAmountWithoutVAT>" + Math.Abs(v_tong_tien_hang_sau_ck).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalAmountWithoutVAT>");

                var v_tong_tien_hang_sau_ck_nt = Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_TIEN_HANG_NT"]) - Common.CheckNullNumber(ds.Tables[0].Rows[0]["TONG_CHIET_KHAU_NT"]);
                str_xml.Append("<inv:totalAmountWithoutVATFrn>" + Math.Abs(v_tong_tien_hang_sau_ck_nt).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</inv:totalAmountWithoutVATFrn>");
                // A branch is matched by seller unit and MA_CN. ISNULL lets a branch row whose
                // MA_CN is null match an empty branch code.
                strSQL = String.Format(@"SELECT * FROM SCHI_NHANH WHERE MA_DV = '{0}' AND ISNULL(MA_CN, '') = '{1}'", ds.Tables[0].Rows[0]["BEN_BAN_MA_DV"].ToString().Replace("'", "''"), Common.CheckNullString(ds.Tables[0].Rows[0]["MA_CN"]).Replace("'", "''"));
                DataSet ds_chi_nhanh = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL);
                String strChiNhanh = "";
                // A found branch writes five elements, including MA_CN and the branch name a
                // second time as fromWarehouseName_TEN_CN. When no branch is found, only empty
                // name, address and phone elements are written.
                if (ds_chi_nhanh.Tables[0].Rows.Count > 0)
                {
                    strChiNhanh += string.Format("<inv:MA_CN>{0}</inv:MA_CN>", Common.ConvertXMLData(Common.CheckNullString(ds_chi_nhanh.Tables[0].Rows[0]["MA_CN"])));
                    strChiNhanh += string.Format("<inv:TEN_CN>{0}</inv:TEN_CN>", Common.ConvertXMLData(Common.CheckNullString(ds_chi_nhanh.Tables[0].Rows[0]["TEN_CN"])));
                    strChiNhanh += string.Format("<inv:DIA_CHI_CN>{0}</inv:DIA_CHI_CN>", Common.ConvertXMLData(Common.CheckNullString(ds_chi_nhanh.Tables[0].Rows[0]["DIA_CHI"])));
                    strChiNhanh += string.Format("<inv:DIEN_THOAI_CN>{0}</inv:DIEN_THOAI_CN>", Common.ConvertXMLData(Common.CheckNullString(ds_chi_nhanh.Tables[0].Rows[0]["DIEN_THOAI"])));
                    strChiNhanh += string.Format("<inv:fromWarehouseName_TEN_CN>{0}</inv:fromWarehouseName_TEN_CN>", Common.ConvertXMLData(Common.CheckNullString(ds_chi_nhanh.Tables[0].Rows[0]["TEN_CN"])));

                }
                else
                {
                    strChiNhanh += "<inv:TEN_CN></inv:TEN_CN>";
                    strChiNhanh += "<inv:DIA_CHI_CN></inv:DIA_CHI_CN>";
                    strChiNhanh += "<inv:DIEN_THOAI_CN></inv:DIEN_THOAI_CN>";
                }

                if (!string.IsNullOrEmpty(strChiNhanh))
                {
                    str_xml.AppendLine(strChiNhanh);
                }

                // Type "07" invoices also get the vehicle plate, when it is not null, and the XML
                // returned by Common.CreateTNCNXML, which shares this method's error reference.
                if (v_ma_loai_hoa_don == "07")
                {
                    if (ds.Tables[0].Rows[0]["BIEN_SO_XE"] != DBNull.Value) str_xml.Append("<driverPlateNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds.Tables[0].Rows[0]["BIEN_SO_XE"].ToString())) + "</driverPlateNumber>");
                    var v_doc_xml_tn_cn = Common.CreateTNCNXML(Common.CheckNullDecimal(dHoadonId), ref error, connection);
                    str_xml.AppendLine(v_doc_xml_tn_cn);
                }

                string v_message = "";
                string v_doc_master_add = "";

                // The invoice-level hook works like the per-item one: its XML is appended when it
                // returns some, and a returned message alone sets error without stopping the
                // export.
                v_doc_master_add = InvoiceMasterAddXMLCustomize(dHoadonId, ds, ds_hang, connection, ref v_message);
                if (!string.IsNullOrEmpty(v_doc_master_add))
                {
                    str_xml.AppendLine(v_doc_master_add);
                }
                else
                {
                    if (!string.IsNullOrEmpty(v_message))
                    {
                        error = MsgLib.LoiXuatHoaDon;
                        error.Description = v_message;
                    }
                }

                // Both closing tags are appended last, so every section above must be written
                // before this point for the document to be well formed.
                str_xml.Append("</inv:invoiceData>");
                str_xml.Append("</inv:invoice>");
                return str_xml.ToString();
            }
            catch (Exception ex)
            {
                // Any exception from a query, a missing column, a Substring or a hook ends up
                // here. The caller gets an empty string and the exception message in
                // error.Description.
                error = MsgLib.LoiXuatHoaDon;
                error.Description = ex.Message;
                return "";
            }
            finally
            {
                // The connection is closed on every exit, including after a successful return and
                // after the early CreateHDDTXMLBangKe delegation.
                connection.Close();
                Thread.CurrentThread.CurrentCulture = oldCI; // restore
            }
        }
    }
}
