using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using Common = HoaDonBangKeToXML_V2;
using HoaDonBangKeToXML_V2;
using System.Data.Common;
using System.Globalization;

namespace HoaDonBangKeToXML
{
    public static partial class HoadonExtensionBusiness
    {
        #region write Invoice XML

        /// <summary>
        /// Runs its queries on the caller's connection, opening it if needed and leaving it open
        /// afterwards. It returns an empty string when no header row matches the id, and any
        /// exception, including date parse failures, reaches the caller.
        /// </summary>
        public static string CreateBIENBAN_XML(string DHOADON_BIENBANID, ref MsgError error, SqlConnection connection,string glbUrlWebTraCuu)
        {
            System.Text.StringBuilder invoiceXML = new System.Text.StringBuilder("");
            try
            {
                DataTable dtBienBan = new DataTable();
                DataTable dtBienBanCT = new DataTable();
                // Opened only when not already open, so a connection the caller opened earlier is
                // reused as is.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                string strQuery = "";
                           
                strQuery = "SELECT * FROM DHOADON_BIENBAN where DHOADON_BIENBANID = @DHOADON_BIENBANID";
                // The null-coalescing operator means a null id is sent as an empty string rather
                // than null. Only the first returned row is used below.
                dtBienBan = SqlHelper.ExecuteDataset(connection, CommandType.Text, strQuery, new SqlParameter("@DHOADON_BIENBANID", DHOADON_BIENBANID ?? string.Empty)).Tables[0];

                // The detail table's key column is spelled DHOADON_BIEN_BANID, but it takes the
                // same id value. These rows are loaded even when the signed branch below ignores
                // them.
                strQuery = "SELECT * FROM DHOADON_BIENBAN_CHITIET where DHOADON_BIEN_BANID = @DHOADON_BIENBANID";
                dtBienBanCT = SqlHelper.ExecuteDataset(connection, CommandType.Text, strQuery, new SqlParameter("@DHOADON_BIENBANID", DHOADON_BIENBANID ?? string.Empty)).Tables[0];

                if (dtBienBan.Rows.Count > 0)
                {
                    // A row whose TRANG_THAI_KY is "1" gets its NOI_DUNG_XML returned unchanged,
                    // so a stored document is never rebuilt and the detail rows are not read.
                    if (dtBienBan.Rows[0]["TRANG_THAI_KY"].ToString() == "1")
                    {
                        return dtBienBan.Rows[0]["NOI_DUNG_XML"].ToString();
                    }
                    else
                    {
                        // These three values identify the original invoice: they are written into
                        // the XML and also used as the lookup key in DHOADON for the currency.
                        string mauso = dtBienBan.Rows[0]["MAU_SO"].ToString();
                        string kyhieu = dtBienBan.Rows[0]["KY_HIEU"].ToString();
                        string soBd = dtBienBan.Rows[0]["SO_HOA_DON"].ToString();
                        // Currency defaults to "VND" and is replaced only when a DHOADON row
                        // matches all three keys. If several match, the first returned row wins.
                        string maNT = "VND";
                        //noi dung xml
                        DataTable dtMrHD = new DataTable();
                        string strQueryMrHD = "Select MA_NT from [DHOADON] Where MAU_SO=@MAU_SO And KY_HIEU=@KY_HIEU And SO_HOA_DON=@SO_HOA_DON";
                        dtMrHD = SqlHelper.ExecuteDataset(connection, CommandType.Text, strQueryMrHD, new SqlParameter("@MAU_SO", mauso), new SqlParameter("@KY_HIEU", kyhieu), new SqlParameter("@SO_HOA_DON", soBd)).Tables[0];
                        if (dtMrHD.Rows.Count > 0)
                            maNT = dtMrHD.Rows[0]["MA_NT"].ToString();
                        // The document is assembled as plain text, so element order here is the
                        // order in the output. Text fields are passed through
                        // Common.ConvertXMLData before insertion.
                        invoiceXML.Append("<?xml version='1.0' encoding='utf-8'?>");

                        invoiceXML.Append("<inv:invoice xmlns:ds='http://www.w3.org/2000/09/xmldsig#' xmlns:inv='http://laphoadon.gdt.gov.vn/2014/09/invoicexml/v1'>");
                        invoiceXML.Append("<inv:invoiceData id='data'>");
                        invoiceXML.Append("<inv:sellerAppRecordId/>");
                        invoiceXML.Append("<inv:invoiceAppRecordId></inv:invoiceAppRecordId>");
                        invoiceXML.Append("<inv:templateCode>" + mauso + "</inv:templateCode>");
                        invoiceXML.Append("<inv:invoiceSeries>" + kyhieu + "</inv:invoiceSeries>");
                        invoiceXML.Append("<inv:invoiceNumber>" + soBd + "</inv:invoiceNumber>");
                        // Appending the object concatenates its ToString(), so a DBNull
                        // SO_BIEN_BAN becomes an empty reportNo element.
                        invoiceXML.Append("<inv:reportNo>" + dtBienBan.Rows[0]["SO_BIEN_BAN"] + "</inv:reportNo>");
                        //payments
                        invoiceXML.Append("<inv:payments>");
                        // The payments block is always written with one empty payment element.
                        invoiceXML.Append("     <inv:payment>");
                        invoiceXML.Append("     </inv:payment>");
                        invoiceXML.Append(" </inv:payments>");
                        string invoiceName = string.Empty;
                        // Only the codes "XB" and "TT" get their own titles. Any other value,
                        // including an empty or DBNull LOAI_BIEN_BAN, falls to the default title,
                        // e.g. "DC" gets the default.
                        switch (dtBienBan.Rows[0]["LOAI_BIEN_BAN"].ToString())
                        {
                            case "XB":
                                invoiceName = "BIÊN BẢN HỦY HÓA ĐƠN";
                                break;
                            case "TT":
                                invoiceName = "BIÊN BẢN THAY THẾ HÓA ĐƠN";
                                break;
                            default:
                                invoiceName = "BIÊN BẢN ĐIỀU CHỈNH HÓA ĐƠN";
                                break;
                        }

                        invoiceXML.Append("<inv:invoiceName>" + invoiceName + "</inv:invoiceName>");
                        // DateTime.Parse uses the current culture and throws on an empty string,
                        // so a DBNull NGAY_BIEN_BAN raises FormatException, which is rethrown by
                        // the catch. Output is always yyyy-MM-dd.
                        invoiceXML.Append("<inv:invoiceDate>" + DateTime.Parse(dtBienBan.Rows[0]["NGAY_BIEN_BAN"].ToString()).ToString("yyyy-MM-dd") + "</inv:invoiceDate>");
                        invoiceXML.Append("<inv:currencyCode>" + maNT + "</inv:currencyCode>");
                        // adjustmentType is the literal 1 for every report type chosen above.
                        invoiceXML.Append("<inv:adjustmentType>1</inv:adjustmentType>");
                        invoiceXML.Append("<inv:sellerLegalName>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["BEN_BAN_TEN_DV"].ToString()) + "</inv:sellerLegalName>");
                        invoiceXML.Append("<inv:sellerTaxCode>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["BEN_BAN_MA_DV"].ToString()) + "</inv:sellerTaxCode>");
                        invoiceXML.Append("<inv:sellerAddressLine>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["BEN_BAN_DIA_CHI"].ToString()) + "</inv:sellerAddressLine>");
                        invoiceXML.Append("<inv:sellerPhoneNumber>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["BEN_BAN_DIEN_THOAI"].ToString()) + "</inv:sellerPhoneNumber>");
                        invoiceXML.Append("<inv:CHUC_VU_BB>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["BEN_BAN_NGUOI_DAI_DIEN_CV"].ToString()) + "</inv:CHUC_VU_BB>");
                        // The issued date comes from NGAY_HOA_DON, while signedDate on the next
                        // line reuses NGAY_BIEN_BAN and therefore always equals invoiceDate.
                        invoiceXML.Append("<inv:invoiceIssuedDate>" + DateTime.Parse(dtBienBan.Rows[0]["NGAY_HOA_DON"].ToString()).ToString("yyyy-MM-dd") + "</inv:invoiceIssuedDate>");
                        invoiceXML.Append("<inv:signedDate>" + DateTime.Parse(dtBienBan.Rows[0]["NGAY_BIEN_BAN"].ToString()).ToString("yyyy-MM-dd") + "</inv:signedDate>");
                        invoiceXML.Append("<inv:NGUOI_BAN>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["BEN_BAN_NGUOI_DAI_DIEN"].ToString()) + "</inv:NGUOI_BAN>");
                        invoiceXML.Append("<inv:sellerBankName> </inv:sellerBankName>");
                        invoiceXML.Append(" <inv:sellerBankAccount> </inv:sellerBankAccount>");
                        invoiceXML.Append(" <inv:buyerDisplayName>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["BEN_MUA_NGUOI_DAI_DIEN"].ToString()) + "</inv:buyerDisplayName>");
                        invoiceXML.Append(" <inv:buyerLegalName>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["BEN_MUA_TEN_DV"].ToString()) + "</inv:buyerLegalName>");
                        invoiceXML.Append(" <inv:buyerTaxCode>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["BEN_MUA_MA_DV"].ToString()) + "</inv:buyerTaxCode>");
                        invoiceXML.Append(" <inv:buyerAddressLine>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["BEN_MUA_DIA_CHI"].ToString()) + "</inv:buyerAddressLine>");
                        invoiceXML.Append(" <inv:buyerPhoneNumber>" + dtBienBan.Rows[0]["BEN_MUA_DIEN_THOAI"] + "</inv:buyerPhoneNumber>");
                        invoiceXML.Append(" <inv:CHUC_VU_BM>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["BEN_MUA_NGUOI_DAI_DIEN_CV"].ToString()) + "</inv:CHUC_VU_BM>");
                        invoiceXML.Append(" <inv:invoiceNote>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["LI_DO_DIEU_CHINH"].ToString()) + "</inv:invoiceNote>");
                        invoiceXML.Append(" <inv:buyerBankName></inv:buyerBankName>");
                        invoiceXML.Append(" <inv:buyerBankAccount></inv:buyerBankAccount>");
                        // Here the raw column value is passed to ConvertXMLData rather than its
                        // string form.
                        invoiceXML.Append("<inv:ServicesName>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["TEN_DICH_VU"]) + "</inv:ServicesName>");
                        // The items element is always written and stays empty when there are no
                        // detail rows.
                        invoiceXML.Append("<inv:items>");
                        if (dtBienBanCT.Rows.Count > 0)
                        {
                            // Each detail row becomes one item, in the order the query returned
                            // them, because the query has no ORDER BY. lineNumber comes from
                            // STT_HANG, not from the loop position.
                            foreach (DataRow dr in dtBienBanCT.Rows)
                            {
                                invoiceXML.Append("<inv:item>");
                                invoiceXML.Append("<inv:lineNumber>" + dr["STT_HANG"] + "</inv:lineNumber>");
                                invoiceXML.Append("<inv:itemCode>" + Common.Common.ConvertXMLData(dr["MA_HANG"]) + "</inv:itemCode>");
                                invoiceXML.Append("<inv:itemName>" + Common.Common.ConvertXMLData(dr["TEN_HANG"]) + "</inv:itemName>");
                                invoiceXML.Append("<inv:itemContensTrue>" + Common.Common.ConvertXMLData(dr["NOI_DUNG_DUNG"]) + "</inv:itemContensTrue>");
                                invoiceXML.Append("<inv:itemContensFalse>" + Common.Common.ConvertXMLData(dr["NOI_DUNG_SAI"]) + "</inv:itemContensFalse>");
                                invoiceXML.Append("<inv:itemTypeChange>" + Common.Common.ConvertXMLData(dr["KIEU_DIEU_CHINH"]) + "</inv:itemTypeChange>");
                                invoiceXML.Append("<inv:unitName>" + Common.Common.ConvertXMLData(dr["MA_DVT"]) + "</inv:unitName>");
                                // Numeric columns are concatenated through ToString() with the
                                // current culture. Under a culture that uses a comma as decimal
                                // separator, a value of 1.5 is written as "1,5".
                                invoiceXML.Append("<inv:Quantity>" + dr["SO_LUONG"] + "</inv:Quantity>");
                                invoiceXML.Append("<inv:QuantityChange>" + dr["SO_LUONG_DC"] + "</inv:QuantityChange>");
                                invoiceXML.Append("<inv:UnitPrice>" + dr["DON_GIA"] + "</inv:UnitPrice>");
                                invoiceXML.Append("<inv:UnitPriceChange>" + dr["DON_GIA_DC"] + "</inv:UnitPriceChange>");
                                invoiceXML.Append("<inv:itemAmountWithoutVat>" + dr["THANH_TIEN"] + "</inv:itemAmountWithoutVat>");
                                invoiceXML.Append("<inv:itemAmountWithoutVatChange>" + dr["THANH_TIEN_DC"] + "</inv:itemAmountWithoutVatChange>");
                                invoiceXML.Append("<inv:vatPercentage>" + dr["VAT"] + "</inv:vatPercentage>");
                                invoiceXML.Append("<inv:VatAmount>" + dr["VAT_TIEN"] + "</inv:VatAmount>");
                                invoiceXML.Append("<inv:vatPercentageChange>" + dr["VAT_DC"] + "</inv:vatPercentageChange>");
                                invoiceXML.Append("<inv:VatAmountChange>" + dr["VAT_TIEN_DC"] + "</inv:VatAmountChange>");
                                invoiceXML.Append("<inv:ChangeStatus>" + dr["IS_DIEU_CHINH"] + "</inv:ChangeStatus>");
                                invoiceXML.Append("</inv:item>");
                            }
                        }

                        invoiceXML.Append("</inv:items>");


                        // The total, like the item amounts, is written through ToString() of the
                        // stored value with no rounding or formatting.
                        invoiceXML.Append("<inv:totalAmountWithVAT>" + dtBienBan.Rows[0]["GIA_TRI_HOA_DON"].ToString() + "</inv:totalAmountWithVAT>");
                        // NOI_DUNG_SAI fills TruocGhi and NOI_DUNG_DUNG fills SauGhi, mirroring
                        // the per-item itemContensFalse/itemContensTrue pairing.
                        invoiceXML.Append("<inv:TruocGhi>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["NOI_DUNG_SAI"].ToString()) + "</inv:TruocGhi>");
                        invoiceXML.Append("<inv:SauGhi>" + Common.Common.ConvertXMLData(dtBienBan.Rows[0]["NOI_DUNG_DUNG"].ToString()) + "</inv:SauGhi>");

                        invoiceXML.Append("</inv:invoiceData>");
                        invoiceXML.Append("</inv:invoice>");

                    }


                }
                // Still empty here when no header row was found, since nothing was appended.
                return invoiceXML.ToString();
            }
            catch (Exception e)
            {
                // Rethrows whatever the queries, date parsing or XML building raised.
                throw e;
            }
        }

        /// <summary>
        /// Nội dung trường mở rộng
        /// </summary>
        private static string CreateNodeExtension(DataRow row, List<TruongMoRong> colActive)
        {
            // Writes one element per active field, named after the field with MoTa as its caption
            // attribute. The element is written even when the value is empty.
            StringBuilder xml = new StringBuilder();

            // The field name chooses the format: a name containing "NUMBER" is formatted as a
            // number, one containing "DATE" as dd/MM/yyyy, and anything else as text. A name
            // containing both is treated as a number because that check comes first.
            foreach (TruongMoRong columnxml in colActive)
            {
                string valueshow = columnxml.TenTruong;
                string value = "";
                if (valueshow.Contains("NUMBER"))
                {
                    // "G" with en-US gives a dot separator and no grouping, e.g. 1234.5 becomes
                    // "1234.5" whatever the server culture is.
                    value = Common.Common.CheckNullNumber(row[valueshow]).ToString("G", new System.Globalization.CultureInfo("en-US"));
                }
                else if (valueshow.Contains("DATE"))
                {
                    DateTime dDate = DateTime.MinValue;

                    // When the text does not parse as a date, value stays empty, so the element is
                    // written with no content.
                    if (DateTime.TryParse(Common.Common.CheckNullString(row[valueshow]), out dDate))
                    {
                        value = dDate.ToString("dd/MM/yyyy");
                    }
                }
                else
                    value = Common.Common.CheckNullString(row[valueshow]);

                string valueShow = "";
                if (!string.IsNullOrEmpty(value))
                    valueShow = Common.Common.ConvertXMLData(value);

                // TenTruong becomes the element name and MoTa is inserted into the attribute
                // without ConvertXMLData. Only the value itself is escaped.
                xml.Append("<" + columnxml.TenTruong + " caption='" + columnxml.MoTa + "'>" + valueShow + "</" + columnxml.TenTruong + ">");

            }
            return xml.ToString();
        }

        private static string CreateNodeExtension_TT68(DataRow row, List<TruongMoRong> colActive)
        {
            // Differs from the XML-element variant above: each field becomes a TTin group whose
            // KDLieu states the type ("string", "numeric" or "date"), dates use yyyy-MM-dd, and
            // empty values are left out entirely.
            StringBuilder xml = new StringBuilder();

            foreach (TruongMoRong columnxml in colActive)
            {
                string valueshow = columnxml.TenTruong;
                string kdlieu = "string";
                string value = "";
                // "G" formatting of a number never yields an empty string, so NUMBER fields are
                // always written as numeric.
                if (valueshow.Contains("NUMBER"))
                {
                    value = Common.Common.CheckNullNumber(row[valueshow]).ToString("G", new System.Globalization.CultureInfo("en-US"));
					kdlieu = "numeric";
                }
                else if (valueshow.Contains("DATE"))
                {
                    DateTime dDate = DateTime.MinValue;

                    // When parsing fails, kdlieu stays "string" but value stays empty, so the
                    // field is skipped by the check below.
                    if (DateTime.TryParse(Common.Common.CheckNullString(row[valueshow]), out dDate))
                    {
                        value = dDate.ToString("yyyy-MM-dd");
						kdlieu = "date";
                    }
                }
                else
                    value = Common.Common.CheckNullString(row[valueshow]);

                if (!string.IsNullOrEmpty(value))
				{
                    xml.Append("<TTin><TTruong>" + columnxml.MoTa + "</TTruong><KDLieu>" + kdlieu + "</KDLieu><DLieu>" + Common.Common.ConvertXMLData(value) + "</DLieu></TTin>");
				}
            }
            return xml.ToString();
        }
        #endregion

        /// <summary>
        /// Thong tin của hóa đơn
        /// </summary>
        private static string CreateNodeExtension(DataSet data, List<TruongMoRong> colActive)
        {
            // Same output as the DataRow overload, but it reads only the first row of the first
            // table and returns empty when that table has no rows.
            if(data.Tables[0].Rows.Count == 0)
                return string.Empty;

            StringBuilder xml = new StringBuilder();
            DataRow row = data.Tables[0].Rows[0];
            foreach (TruongMoRong columnxml in colActive)
            {
                string valueshow = columnxml.TenTruong;
                string value = "";
                if (valueshow.Contains("NUMBER"))
                {
                    value = Common.Common.CheckNullNumber(row[valueshow]).ToString("G", new System.Globalization.CultureInfo("en-US"));
                }
                else if (valueshow.Contains("DATE"))
                {
                    DateTime dDate = DateTime.MinValue;

                    if (DateTime.TryParse(Common.Common.CheckNullString(row[valueshow]), out dDate))
                    {
                        value = dDate.ToString("dd/MM/yyyy");
                    }
                }
                else
                    value = Common.Common.CheckNullString(row[valueshow]);

                string valueShow = "";
                if (!string.IsNullOrEmpty(value))
                    valueShow = Common.Common.ConvertXMLData(value);

                xml.Append("<" + columnxml.TenTruong + " caption='" + columnxml.MoTa + "'>" + valueShow + "</" + columnxml.TenTruong + ">");

            }
            return xml.ToString();
        }

        private static string CreateNodeExtension_TT68(DataSet data, List<TruongMoRong> colActive)
        {
            // A null dataset or an empty first table returns an empty string before any row
            // access.
            if (data == null || data.Tables[0].Rows.Count == 0)
                return string.Empty;

            StringBuilder xml = new StringBuilder();
            DataRow row = data.Tables[0].Rows[0];
            foreach (TruongMoRong columnxml in colActive)
            {
                string valueshow = columnxml.TenTruong;
                string value = "";
                string kdlieu = "string";
                if (valueshow.Contains("NUMBER"))
                {
                    // Numbers are rounded to 4 decimals before formatting here, e.g. 2.345678
                    // becomes "2.3457". The DataRow overload does not round.
                    value = Math.Round(Common.Common.CheckNullNumber(row[valueshow]), 4).ToString("G", new System.Globalization.CultureInfo("en-US"));
					kdlieu = "numeric";
                }
                else if (valueshow.Contains("DATE"))
                {
                    DateTime dDate = DateTime.MinValue;

                    if (DateTime.TryParse(Common.Common.CheckNullString(row[valueshow]), out dDate))
                    {
                        value = dDate.ToString("yyyy-MM-dd");
						kdlieu = "date";
                    }
                }
                else
                    value = Common.Common.CheckNullString(row[valueshow]);

                if (!string.IsNullOrEmpty(value))
				{
                    xml.Append("<TTin><TTruong>" + columnxml.MoTa + "</TTruong><KDLieu>" + kdlieu + "</KDLieu><DLieu>" + Common.Common.ConvertXMLData(value) + "</DLieu></TTin>");
				}
            }
            return xml.ToString();
        }

        private static string CreateXMLNodeExtension(DataRow rowData, DataTable tbColConfig)
        {
            // Each row of tbColConfig maps a source column (TEN_COT) to an element name (TEN_XML).
            // One element is written per config row, in config order.
            StringBuilder xml = new System.Text.StringBuilder("");

            foreach (DataRow dr in tbColConfig.Rows)
            {
                string sValue = "";
                string colname = dr["TEN_COT"].ToString();
                string colnameXML = dr["TEN_XML"].ToString();
                // When the source column is absent from rowData, sValue stays empty and an empty
                // element is still written.
                if (rowData.Table.Columns.Contains(colname))
                {
                    // The type is taken from the stored value at runtime, not from the column
                    // definition. A DBNull value therefore has type DBNull and falls to the string
                    // branch, as do types other than the four listed, such as float or short.
                    Type colType = rowData[colname].GetType();
                    if (colType == typeof(int) || colType == typeof(long) || colType == typeof(decimal) || colType == typeof(double))
                    {
                        sValue = Common.Common.CheckNullNumber(rowData[colname]).ToString("G", new System.Globalization.CultureInfo("en-US"));
                    }
                    else if (colType == typeof(DateTime))
                    {
                        DateTime dDate = DateTime.MinValue;
                        // The DateTime is converted to text and parsed back with the current
                        // culture before being formatted as dd/MM/yyyy.
                        if (DateTime.TryParse(Common.Common.CheckNullString(rowData[colname]), out dDate))
                        {
                            sValue = dDate.ToString("dd/MM/yyyy");
                        }
                    }
                    else
                        sValue = Common.Common.CheckNullString(rowData[colname]);

                }

                string valueShow = "";
                if (!string.IsNullOrEmpty(sValue))
                    valueShow = Common.Common.ConvertXMLData(sValue);

                // The element is always emitted, empty when the value is missing or empty.
                xml.Append("<" + colnameXML + ">" + valueShow + "</" + colnameXML + ">");
            }

            return xml.ToString();

        }
        #region Extension Note
        /// <summary>
        /// Builds TTin groups from a configuration table sorted by Order. At invoice level (isHang
        /// false), only config rows whose Region equals iRegion are used; for line items, all
        /// config rows are used. Rows with IsExtend "0" read from _RowData; any other IsExtend
        /// value reads from the extension dataset dsMR.
        /// </summary>
        private static string CreateNoteExtension_TT68_HoaDon(int iRegion, string sMaLoaiHD, string sTrangThaiDC, DataRow _RowData, DataTable dtConfigXML, DataSet dsMR, DataRow[] rowCauHinhMoRong, List<TruongMoRong> colActive, bool isHang = false)
        {
            string strResult = "";
            DataRow[] rowMainCau;
            if (!isHang)
                rowMainCau = dtConfigXML.Select("Region='" + iRegion.ToString() + "'", "Order ASC");
            else
                rowMainCau = dtConfigXML.Select("1=1", "Order ASC");

            for (int i = 0; i < rowMainCau.Length; i++)
            {
                // Only this branch applies the InvoiceType and AdjustType filters; extension
                // fields below are written without them.
                if (rowMainCau[i]["IsExtend"].ToString() == "0")
                {
                    // DBName may list several columns separated by '|'. Their non-empty values are
                    // joined with '|', e.g. DBName "A|B|C" with values "x", "", "y" gives "x|y",
                    // and the trailing pipe is trimmed.
                    string[] arrColumn = rowMainCau[i]["DBName"].ToString().Split('|');
                    string TenTruong = "";
                    if (arrColumn.Length > 1)//Join multi field
                    {
                        for (int c = 0; c < arrColumn.Length; c++)
                            if (_RowData[arrColumn[c]].ToString() != "")
                                TenTruong = TenTruong + _RowData[arrColumn[c]].ToString() + "|";
                        if (TenTruong != "")
                            TenTruong = TenTruong.Substring(0, TenTruong.Length - 1);
                    }
                    else
                        TenTruong = _RowData[rowMainCau[i]["DBName"].ToString()].ToString();

                    // An empty combined value writes nothing for this config row.
                    if (TenTruong != "")
                    {
                        // An empty InvoiceType or AdjustType applies the row to every case;
                        // otherwise it is a substring test, e.g. InvoiceType "01,02" with
                        // sMaLoaiHD "02" matches. An empty sMaLoaiHD or sTrangThaiDC also matches,
                        // because IndexOf of an empty string returns 0.
                        if (rowMainCau[i]["InvoiceType"].ToString() == "" || rowMainCau[i]["InvoiceType"].ToString().IndexOf(sMaLoaiHD) >= 0)//write ThongTinKhac
                            if (rowMainCau[i]["AdjustType"].ToString() == "" || rowMainCau[i]["AdjustType"].ToString().IndexOf(sTrangThaiDC) >= 0)
                            {
                                // DataType is copied verbatim into KDLieu. For date types the
                                // column is parsed again, and nothing is written when parsing
                                // fails.
                                if (rowMainCau[i]["DataType"].ToString() == "dateTime" || rowMainCau[i]["DataType"].ToString() == "date")
                                {
                                    //dieu chinh format YYYYMMDD
                                    DateTime result;
                                    if (DateTime.TryParse(Common.Common.CheckNullString(_RowData[rowMainCau[i]["DBName"].ToString()]), out result))
                                        strResult = strResult + "<TTin><TTruong>" + rowMainCau[i]["NameShow"].ToString() + "</TTruong><KDLieu>" + rowMainCau[i]["DataType"].ToString() + "</KDLieu><DLieu>" + result.ToString("yyyy-MM-dd") + "</DLieu></TTin>";
                                }
                                else if (rowMainCau[i]["DataType"].ToString() == "number")
                                    strResult = strResult + "<TTin><TTruong>" + rowMainCau[i]["NameShow"].ToString() + "</TTruong><KDLieu>" + rowMainCau[i]["DataType"].ToString() + "</KDLieu><DLieu>" + Math.Round(Common.Common.CheckNullNumber(_RowData[rowMainCau[i]["DBName"].ToString()]), 4).ToString("G", new System.Globalization.CultureInfo("en-US")) + "</DLieu></TTin>";
                                else
                                    strResult = strResult + "<TTin><TTruong>" + rowMainCau[i]["NameShow"].ToString() + "</TTruong><KDLieu>" + rowMainCau[i]["DataType"].ToString() + "</KDLieu><DLieu>" + Common.Common.ConvertXMLData(TenTruong) + "</DLieu></TTin>";
                            }
                    }
                }
                else
                {
                    // Extension fields are written only when rowCauHinhMoRong has at least one
                    // row; its contents are not otherwise read here.
                    if (rowCauHinhMoRong.Length > 0)
                    {
                        DataRow rowData;
                        // At invoice level the first row of dsMR's first table is used. For a line
                        // item, the row whose DHOADON_HANGID equals the current row's is used, and
                        // First() throws InvalidOperationException when none matches.
                        if (!isHang)
                            rowData = dsMR.Tables[0].Rows[0];
                        else
                            rowData = dsMR.Tables[0].Select("DHOADON_HANGID=" + _RowData["DHOADON_HANGID"].ToString()).First();//get row extend hang hoa
                        string[] arrColumn = rowMainCau[i]["DBName"].ToString().Split('|');
                        string TenTruong = "";
                        if (arrColumn.Length > 1)//Join multi field
                        {
                            for (int c = 0; c < arrColumn.Length; c++)
                                if (rowData[arrColumn[c]].ToString() != "")
                                    TenTruong = TenTruong + rowData[arrColumn[c]].ToString() + "|";
                            if (TenTruong != "")
                                TenTruong = TenTruong.Substring(0, TenTruong.Length - 1);
                        }
                        else
                            TenTruong = rowData[rowMainCau[i]["DBName"].ToString()].ToString();

                        if (TenTruong != "")
                        {
                            // A number overwrites the joined text with its rounded form. A date
                            // overwrites it only on a successful parse, so unparseable date text
                            // is still written as it was read.
                            if (rowMainCau[i]["DataType"].ToString() == "number")
                            {
                                TenTruong = Math.Round(Common.Common.CheckNullNumber(rowData[rowMainCau[i]["DBName"].ToString()]),4).ToString("G", new System.Globalization.CultureInfo("en-US"));
                            }
                            else if (rowMainCau[i]["DataType"].ToString() == "dateTime" || rowMainCau[i]["DataType"].ToString() == "date")
                            {
                                //dieu chinh format YYYYMMDD
                                DateTime result;
                                if (DateTime.TryParse(Common.Common.CheckNullString(rowData[rowMainCau[i]["DBName"].ToString()]), out result))
                                {                                    
                                    TenTruong = result.ToString("yyyy-MM-dd");
                                }
                            }

                            // Unlike the non-extension branch, every extension value goes through
                            // ConvertXMLData, including numbers and dates.
                            if (TenTruong != "")
                                strResult = strResult + "<TTin><TTruong>" + rowMainCau[i]["NameShow"].ToString() + "</TTruong><KDLieu>" + rowMainCau[i]["DataType"].ToString() + "</KDLieu><DLieu>" + Common.Common.ConvertXMLData(TenTruong) + "</DLieu></TTin>";
                        }
                    }
                }
            }
            return strResult;
        }

        /// <summary>
        ///  Lay truong du lieu da active
        /// </summary>
        private static List<TruongMoRong> GetColumnActive(DataRow row)
        {
            // Scans the row's columns in table order and keeps those whose name contains "ACTIVE"
            // and whose value is above 0. For example, NUMBER1_ACTIVE = 1 yields TenTruong
            // "NUMBER1" with MoTa read from NUMBER1_LABEL. The resulting name is what the
            // CreateNodeExtension helpers test for "NUMBER" or "DATE".
            List<TruongMoRong> colActive = new List<TruongMoRong>();
            foreach (DataColumn col in row.Table.Columns)
            {
                if (col.ColumnName.Contains("ACTIVE"))
                {
                    if (Common.Common.CheckNullNumberD(row[col.ColumnName]) > 0)
                    {
                        TruongMoRong column = new TruongMoRong();
                        column.TenTruong = col.ColumnName.Replace("_ACTIVE", "");
                        // The label column must exist in the same row; if it does not, the DataRow
                        // indexer throws ArgumentException.
                        column.MoTa = Common.Common.CheckNullString(row[col.ColumnName.Replace("_ACTIVE", "_LABEL")]);

                        colActive.Add(column);
                    }
                }
            }
            return colActive;
        }
        #endregion
    }
}
