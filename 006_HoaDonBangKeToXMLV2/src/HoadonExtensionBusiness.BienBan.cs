/*
 * Builds XML text for invoice-related records read from SQL Server, and builds extension-field
 * fragments from data rows. CreateBIENBAN_XML loads one DHOADON_BIENBAN header row and its
 * DHOADON_BIENBAN_CHITIET detail rows on the caller's connection. It returns the stored
 * NOI_DUNG_XML when TRANG_THAI_KY is "1", and otherwise writes an inv:invoice document by string
 * concatenation. GetColumnActive turns a row's *_ACTIVE and *_LABEL column pairs into a
 * TruongMoRong list, the shape that the CreateNodeExtension overloads take to emit either
 * caption-attributed elements or TTin blocks. CreateXMLNodeExtension and
 * CreateNoteExtension_TT68_HoaDon instead take their field lists from configuration tables.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.IO.Compression;
using System.Data.SqlClient;
using System.Text;
using Gma.QrCodeNet.Encoding;
namespace HoaDonBangKeToXML_V2
{
    public static partial class HoadonExtensionBusiness
    {
        
        /// <summary>
        /// Returns the XML for one DHOADON_BIENBANID, or an empty string when no header row
        /// matches, because sb is then never written to. The detail query runs even when the header
        /// query finds nothing.
        /// </summary>
        public static string CreateBIENBAN_XML(string DHOADON_BIENBANID, ref MsgError error, SqlConnection connection, string glbUrlWebTraCuu)
        {
            StringBuilder sb = new StringBuilder("");
            try
            {
                DataTable dtNewData = new DataTable();
                DataTable dtHangNewData = new DataTable();
                // A connection in any state other than Open is opened here and is left open when
                // the method returns, so closing it stays with the caller.
                if (!(connection.State == ConnectionState.Open))
                {
                    connection.Open();
                }
                string sql = "";
                sql = "SELECT * FROM DHOADON_BIENBAN where DHOADON_BIENBANID = @DHOADON_BIENBANID";
                // A null id is sent as DBNull, and an equality test against NULL matches no row,
                // so the method then returns an empty string.
                dtNewData = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql, new SqlParameter("@DHOADON_BIENBANID", (object)DHOADON_BIENBANID ?? DBNull.Value)).Tables[0];

                // The detail table links through the column DHOADON_BIEN_BANID, spelled
                // differently from the header key, but it is bound to the same parameter value.
                sql = "SELECT * FROM DHOADON_BIENBAN_CHITIET where DHOADON_BIEN_BANID = @DHOADON_BIENBANID";
                dtHangNewData = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql, new SqlParameter("@DHOADON_BIENBANID", (object)DHOADON_BIENBANID ?? DBNull.Value)).Tables[0];
                // Only the first header row is read from here on; any further matching rows are
                // ignored.
                if (dtNewData.Rows.Count > 0)
                {
                    // When TRANG_THAI_KY reads as the text "1", the stored XML is returned
                    // unchanged and nothing is rebuilt. Any other value, including DBNull, which
                    // gives an empty string, leads to a fresh build.
                    if (dtNewData.Rows[0]["TRANG_THAI_KY"].ToString() == "1")
                    {
                        return dtNewData.Rows[0]["NOI_DUNG_XML"].ToString();
                    }
                    string ma_hd = dtNewData.Rows[0]["MAU_SO"].ToString();
                    string ky_hieu = dtNewData.Rows[0]["KY_HIEU"].ToString();
                    string so_hd = dtNewData.Rows[0]["SO_HOA_DON"].ToString();
                    // The currency defaults to VND and is replaced by MA_NT from the first DHOADON
                    // row with the same template, series and number. If several rows match, the
                    // first one returned wins; if none matches, VND stays.
                    string loai_tien = "VND";
                    DataTable dtTmp = new DataTable();
                    string strsql = "Select MA_NT from [DHOADON] Where MAU_SO=@MAU_SO And KY_HIEU=@KY_HIEU And SO_HOA_DON=@SO_HOA_DON";
                    dtTmp = SqlHelper.ExecuteDataset(connection, CommandType.Text, strsql,
                        new SqlParameter("@MAU_SO", ma_hd),
                        new SqlParameter("@KY_HIEU", ky_hieu),
                        new SqlParameter("@SO_HOA_DON", so_hd)).Tables[0];
                    if (dtTmp.Rows.Count > 0) loai_tien = dtTmp.Rows[0]["MA_NT"].ToString();
                    // The element order of these Append calls is exactly the element order of the
                    // output, because no XML writer or DOM is involved.
                    sb.Append("<?xml version='1.0' encoding='utf-8'?>");
                    sb.Append("<inv:invoice xmlns:ds='http://www.w3.org/2000/09/xmldsig#' xmlns:inv='http://laphoadon.gdt.gov.vn/2014/09/invoicexml/v1'>");

                    sb.Append("<inv:invoiceData id='data'>");
                    sb.Append("<inv:sellerAppRecordId/>");
                    sb.Append("<inv:invoiceAppRecordId></inv:invoiceAppRecordId>");
                    sb.Append("<inv:templateCode>" + ma_hd + "</inv:templateCode>");
                    sb.Append("<inv:invoiceSeries>" + ky_hieu + "</inv:invoiceSeries>");
                    sb.Append("<inv:invoiceNumber>" + so_hd + "</inv:invoiceNumber>");
                    sb.Append("<inv:reportNo>" + dtNewData.Rows[0]["SO_BIEN_BAN"]?.ToString() + "</inv:reportNo>");
                    sb.Append("<inv:payments>");
                    sb.Append("     <inv:payment>");
                    sb.Append("     </inv:payment>");
                    sb.Append(" </inv:payments>");
                    string strTenbienban = string.Empty;

                    // LOAI_BIEN_BAN "XB" and "TT" each select their own title string. Any other
                    // value, including an empty one, falls to the default title.
                    switch (dtNewData.Rows[0]["LOAI_BIEN_BAN"].ToString())
                    {
                        case "XB":
                            strTenbienban = "BIÊN BẢN HỦY HÓA ĐƠN";
                            break;
                        case "TT":
                            strTenbienban = "BIÊN BẢN THAY THẾ HÓA ĐƠN";
                            break;
                        default:
                            strTenbienban = "BIÊN BẢN ĐIỀU CHỈNH HÓA ĐƠN";
                            break;
                    }
                    sb.Append("<inv:invoiceName>" + strTenbienban + "</inv:invoiceName>");
                    // DateTime.Parse uses the current culture and throws on empty text (DBNull) or
                    // unparseable text. The exception leaves through the catch below, so no XML is
                    // returned. The date is written as yyyy-MM-dd.
                    DateTime ngay_bien_ban = DateTime.Parse(dtNewData.Rows[0]["NGAY_BIEN_BAN"].ToString());
                    sb.Append("<inv:invoiceDate>" + ngay_bien_ban.ToString("yyyy-MM-dd") + "</inv:invoiceDate>");
                    sb.Append("<inv:currencyCode>" + loai_tien + "</inv:currencyCode>");
                    // adjustmentType is always the constant 1, whatever LOAI_BIEN_BAN holds.
                    sb.Append("<inv:adjustmentType>1</inv:adjustmentType>");
                    sb.Append("<inv:sellerLegalName>" + Common.ConvertXMLData(dtNewData.Rows[0]["BEN_BAN_TEN_DV"].ToString()) + "</inv:sellerLegalName>");
                    sb.Append("<inv:sellerTaxCode>" + Common.ConvertXMLData(dtNewData.Rows[0]["BEN_BAN_MA_DV"].ToString()) + "</inv:sellerTaxCode>");
                    sb.Append("<inv:sellerAddressLine>" + Common.ConvertXMLData(dtNewData.Rows[0]["BEN_BAN_DIA_CHI"].ToString()) + "</inv:sellerAddressLine>");
                    sb.Append("<inv:sellerPhoneNumber>" + Common.ConvertXMLData(dtNewData.Rows[0]["BEN_BAN_DIEN_THOAI"].ToString()) + "</inv:sellerPhoneNumber>");
                    sb.Append("<inv:CHUC_VU_BB>" + Common.ConvertXMLData(dtNewData.Rows[0]["BEN_BAN_NGUOI_DAI_DIEN_CV"].ToString()) + "</inv:CHUC_VU_BB>");
                    DateTime ngay_hoa_don = DateTime.Parse(dtNewData.Rows[0]["NGAY_HOA_DON"].ToString());
                    sb.Append("<inv:invoiceIssuedDate>" + ngay_hoa_don.ToString("yyyy-MM-dd") + "</inv:invoiceIssuedDate>");
                    // signedDate reuses NGAY_BIEN_BAN, so it always carries the same text as
                    // invoiceDate.
                    sb.Append("<inv:signedDate>" + ngay_bien_ban.ToString("yyyy-MM-dd") + "</inv:signedDate>");
                    sb.Append("<inv:NGUOI_BAN>" + Common.ConvertXMLData(dtNewData.Rows[0]["BEN_BAN_NGUOI_DAI_DIEN"].ToString()) + "</inv:NGUOI_BAN>");
                    sb.Append("<inv:sellerBankName> </inv:sellerBankName>");
                    sb.Append(" <inv:sellerBankAccount> </inv:sellerBankAccount>");
                    sb.Append(" <inv:buyerDisplayName>" + Common.ConvertXMLData(dtNewData.Rows[0]["BEN_MUA_NGUOI_DAI_DIEN"].ToString()) + "</inv:buyerDisplayName>");
                    sb.Append(" <inv:buyerLegalName>" + Common.ConvertXMLData(dtNewData.Rows[0]["BEN_MUA_TEN_DV"].ToString()) + "</inv:buyerLegalName>");
                    sb.Append(" <inv:buyerTaxCode>" + Common.ConvertXMLData(dtNewData.Rows[0]["BEN_MUA_MA_DV"].ToString()) + "</inv:buyerTaxCode>");

                    sb.Append(" <inv:buyerAddressLine>" + Common.ConvertXMLData(dtNewData.Rows[0]["BEN_MUA_DIA_CHI"].ToString()) + "</inv:buyerAddressLine>");
                    sb.Append(" <inv:buyerPhoneNumber>" + dtNewData.Rows[0]["BEN_MUA_DIEN_THOAI"]?.ToString() + "</inv:buyerPhoneNumber>");

                    sb.Append(" <inv:CHUC_VU_BM>" + Common.ConvertXMLData(dtNewData.Rows[0]["BEN_MUA_NGUOI_DAI_DIEN_CV"].ToString()) + "</inv:CHUC_VU_BM>");
                    sb.Append(" <inv:invoiceNote>" + Common.ConvertXMLData(dtNewData.Rows[0]["LI_DO_DIEU_CHINH"].ToString()) + "</inv:invoiceNote>");
                    sb.Append(" <inv:buyerBankName></inv:buyerBankName>");
                    sb.Append(" <inv:buyerBankAccount></inv:buyerBankAccount>");

                    // Here the raw column object, not its ToString result, is handed to
                    // Common.ConvertXMLData. The item fields below are passed the same way.
                    sb.Append("<inv:ServicesName>" + Common.ConvertXMLData(dtNewData.Rows[0]["TEN_DICH_VU"]) + "</inv:ServicesName>");

                    sb.Append("<inv:items>");
                    // With no detail rows, the document still contains an empty inv:items element.
                    if (dtHangNewData.Rows.Count > 0)
                    {
                        // Items are written in the order the detail query returned them, and that
                        // query has no ORDER BY. STT_HANG is copied into lineNumber but does not
                        // decide the order.
                        foreach (DataRow dRow in dtHangNewData.Rows)
                        {
                            sb.Append("<inv:item>");
                            sb.Append("<inv:lineNumber>" + dRow["STT_HANG"]?.ToString() + "</inv:lineNumber>");
                            sb.Append("<inv:itemCode>" + Common.ConvertXMLData(dRow["MA_HANG"]) + "</inv:itemCode>");
                            sb.Append("<inv:itemName>" + Common.ConvertXMLData(dRow["TEN_HANG"]) + "</inv:itemName>");
                            sb.Append("<inv:itemContensTrue>" + Common.ConvertXMLData(dRow["NOI_DUNG_DUNG"]) + "</inv:itemContensTrue>");
                            sb.Append("<inv:itemContensFalse>" + Common.ConvertXMLData(dRow["NOI_DUNG_SAI"]) + "</inv:itemContensFalse>");
                            sb.Append("<inv:itemTypeChange>" + Common.ConvertXMLData(dRow["KIEU_DIEU_CHINH"]) + "</inv:itemTypeChange>");
                            sb.Append("<inv:unitName>" + Common.ConvertXMLData(dRow["MA_DVT"]) + "</inv:unitName>");

                            // The numeric columns are written with DataRow value ToString, so
                            // decimal separators follow the current culture. A DBNull cell gives
                            // an empty element.
                            sb.Append("<inv:Quantity>" + dRow["SO_LUONG"]?.ToString() + "</inv:Quantity>");
                            sb.Append("<inv:QuantityChange>" + dRow["SO_LUONG_DC"]?.ToString() + "</inv:QuantityChange>");
                            sb.Append("<inv:UnitPrice>" + dRow["DON_GIA"]?.ToString() + "</inv:UnitPrice>");
                            sb.Append("<inv:UnitPriceChange>" + dRow["DON_GIA_DC"]?.ToString() + "</inv:UnitPriceChange>");
                            sb.Append("<inv:itemAmountWithoutVat>" + dRow["THANH_TIEN"]?.ToString() + "</inv:itemAmountWithoutVat>");
                            sb.Append("<inv:itemAmountWithoutVatChange>" + dRow["THANH_TIEN_DC"]?.ToString() + "</inv:itemAmountWithoutVatChange>");
                            sb.Append("<inv:vatPercentage>" + dRow["VAT"]?.ToString() + "</inv:vatPercentage>");
                            sb.Append("<inv:VatAmount>" + dRow["VAT_TIEN"]?.ToString() + "</inv:VatAmount>");
                            sb.Append("<inv:vatPercentageChange>" + dRow["VAT_DC"]?.ToString() + "</inv:vatPercentageChange>");
                            sb.Append("<inv:VatAmountChange>" + dRow["VAT_TIEN_DC"]?.ToString() + "</inv:VatAmountChange>");
                            sb.Append("<inv:ChangeStatus>" + dRow["IS_DIEU_CHINH"]?.ToString() + "</inv:ChangeStatus>");

                            sb.Append("</inv:item>");
                        }
                    }

                    sb.Append("</inv:items>");
                    // The total comes straight from the header's GIA_TRI_HOA_DON; it is not a sum
                    // of the item amounts.
                    sb.Append("<inv:totalAmountWithVAT>" + dtNewData.Rows[0]["GIA_TRI_HOA_DON"].ToString() + "</inv:totalAmountWithVAT>");
                    // TruocGhi and SauGhi take the header-level NOI_DUNG_SAI and NOI_DUNG_DUNG,
                    // alongside the per-item itemContensFalse and itemContensTrue.
                    sb.Append("<inv:TruocGhi>" + Common.ConvertXMLData(dtNewData.Rows[0]["NOI_DUNG_SAI"].ToString()) + "</inv:TruocGhi>");
                    sb.Append("<inv:SauGhi>" + Common.ConvertXMLData(dtNewData.Rows[0]["NOI_DUNG_DUNG"].ToString()) + "</inv:SauGhi>");
                    sb.Append("</inv:invoiceData>");
                    sb.Append("</inv:invoice>");
                }
                return sb.ToString();
            }
            catch (Exception ex)
            {
                // A failure in the queries, the date parsing or the connection reaches the caller
                // as an exception, and no partial XML is returned.
                throw ex;
            }
        }

        /// <summary>
        /// Writes one element per active column, named after TenTruong and carrying MoTa as a
        /// caption attribute. A name containing NUMBER is tested first, so a name containing both
        /// NUMBER and DATE is treated as a number. Numbers use "G" in en-US, so 1234.5 becomes
        /// "1234.5" with a dot and no grouping. DATE values become dd/MM/yyyy when they parse and
        /// stay empty otherwise. Every TenTruong must be a column of row, or the indexer throws.
        /// </summary>
        private static string CreateNodeExtension(DataRow row, List<TruongMoRong> colActive)
        {
            StringBuilder noteExtension = new StringBuilder();
            foreach (TruongMoRong col in colActive)
            {
                string cn = col.TenTruong;
                string newValue = "";
                if (cn.Contains("NUMBER"))
                {
                    newValue = Common.CheckNullNumber(row[cn]).ToString("G", new System.Globalization.CultureInfo("en-US"));
                }
                else if (cn.Contains("DATE"))
                {
                    DateTime convertedDate = DateTime.MinValue;
                    if (DateTime.TryParse(Common.CheckNullString(row[cn]), out convertedDate))
                    {
                        newValue = convertedDate.ToString("dd/MM/yyyy");
                    }
                }
                else
                    newValue = Common.CheckNullString(row[cn]);

                string inputData = "";
                if (!string.IsNullOrEmpty(newValue))
                    inputData = Common.ConvertXMLData(newValue);

                // Unlike the TT68 variant, an empty value still produces an element, here an empty
                // one. MoTa is placed inside single quotes without passing through ConvertXMLData.
                noteExtension.Append("<" + col.TenTruong + " caption='" + col.MoTa + "'>" + inputData + "</" + col.TenTruong + ">");
            }
            return noteExtension.ToString();
        }

        /// <summary>
        /// Classifies columns like the DataRow CreateNodeExtension overload, but writes dates as
        /// yyyy-MM-dd and wraps each value in TTin, TTruong, KDLieu and DLieu. KDLieu is set to
        /// numeric, date or string according to which branch formatted the value.
        /// </summary>
        private static string CreateNodeExtension_TT68(DataRow row, List<TruongMoRong> colActive)
        {
            StringBuilder noteExtension = new StringBuilder();
            foreach (TruongMoRong col in colActive)
            {
                string cn = col.TenTruong;
                string newDataType = "string";
                string newValue = "";
                // An unparseable DATE value keeps the type "string" and an empty value, so the
                // empty check below leaves it out.
                if (cn.Contains("NUMBER"))
                {
                    newValue = Common.CheckNullNumber(row[cn]).ToString("G", new System.Globalization.CultureInfo("en-US"));
                    newDataType = "numeric";
                }
                else if (cn.Contains("DATE"))
                {
                    DateTime convertedDate = DateTime.MinValue;
                    if (DateTime.TryParse(Common.CheckNullString(row[cn]), out convertedDate))
                    {
                        newValue = convertedDate.ToString("yyyy-MM-dd");
                        newDataType = "date";
                    }
                }
                else
                    newValue = Common.CheckNullString(row[cn]);

                // A NUMBER column always formats to non-empty text, so it is always written. Only
                // string values and empty or unparseable dates can be dropped here.
                if (!string.IsNullOrEmpty(newValue))
                {
                    noteExtension.Append("<TTin><TTruong>" + col.MoTa + "</TTruong><KDLieu>" + newDataType + "</KDLieu><DLieu>" + Common.ConvertXMLData(newValue) + "</DLieu></TTin>");
                }
            }
            return noteExtension.ToString();
        }

        /// <summary>
        /// Applies the DataRow formatting to the first row of the first table only. An empty first
        /// table returns an empty string before any column is read.
        /// </summary>
        private static string CreateNodeExtension(DataSet data, List<TruongMoRong> colActive)
        {
            if (data.Tables[0].Rows.Count == 0)
                return string.Empty;
            StringBuilder noteExtension = new StringBuilder();
            DataRow row = data.Tables[0].Rows[0];
            foreach (TruongMoRong col in colActive)
            {
                string cn = col.TenTruong;
                string newValue = "";
                if (cn.Contains("NUMBER"))
                {
                    newValue = Common.CheckNullNumber(row[cn]).ToString("G", new System.Globalization.CultureInfo("en-US"));
                }
                else if (cn.Contains("DATE"))
                {
                    DateTime convertedDate = DateTime.MinValue;
                    if (DateTime.TryParse(Common.CheckNullString(row[cn]), out convertedDate))
                    {
                        newValue = convertedDate.ToString("dd/MM/yyyy");
                    }
                }
                else
                    newValue = Common.CheckNullString(row[cn]);

                string inputData = "";
                if (!string.IsNullOrEmpty(newValue))
                    inputData = Common.ConvertXMLData(newValue);

                noteExtension.Append("<" + col.TenTruong + " caption='" + col.MoTa + "'>" + inputData + "</" + col.TenTruong + ">");
            }
            return noteExtension.ToString();
        }

        /// <summary>
        /// Works like the DataRow TT68 overload on the first row of the first table. The difference
        /// is that numbers are first rounded to 4 decimals, so 2.123456 is written as 2.1235. A
        /// null DataSet or an empty first table returns an empty string.
        /// </summary>
        private static string CreateNodeExtension_TT68(DataSet data, List<TruongMoRong> colActive)
        {
            if (data == null || data.Tables[0].Rows.Count == 0)
                return string.Empty;
            StringBuilder noteExtension = new StringBuilder();
            DataRow row = data.Tables[0].Rows[0];
            foreach (TruongMoRong col in colActive)
            {
                string cn = col.TenTruong;
                string newValue = "";
                string dataType = "string";
                if (cn.Contains("NUMBER"))
                {
                    newValue = Math.Round(Common.CheckNullNumber(row[cn]), 4).ToString("G", new System.Globalization.CultureInfo("en-US"));
                    dataType = "numeric";
                }
                else if (cn.Contains("DATE"))
                {
                    DateTime convertedDate = DateTime.MinValue;
                    if (DateTime.TryParse(Common.CheckNullString(row[cn]), out convertedDate))
                    {
                        newValue = convertedDate.ToString("yyyy-MM-dd");
                        dataType = "date";
                    }
                }
                else
                    newValue = Common.CheckNullString(row[cn]);

                if (!string.IsNullOrEmpty(newValue))
                {
                    noteExtension.Append("<TTin><TTruong>" + col.MoTa + "</TTruong><KDLieu>" + dataType + "</KDLieu><DLieu>" + Common.ConvertXMLData(newValue) + "</DLieu></TTin>");
                }
            }
            return noteExtension.ToString();
        }

        /// <summary>
        /// Each configuration row names a source column in TEN_COT and an element name in TEN_XML.
        /// The formatting follows the runtime type of the cell, not the column's name.
        /// </summary>
        private static string CreateXMLNodeExtension(DataRow rowData, DataTable tbColConfig)
        {
            StringBuilder noteExtension = new StringBuilder("");
            foreach (DataRow r in tbColConfig.Rows)
            {
                string newValue = "";
                string colname = r["TEN_COT"].ToString();
                string colXMLName = r["TEN_XML"].ToString();
                // A TEN_COT that rowData does not have still produces an empty TEN_XML element,
                // because newValue stays empty.
                if (rowData.Table.Columns.Contains(colname))
                {
                    Type t = rowData[colname].GetType();
                    // Only int, long, decimal and double go the numeric way. DBNull, float and
                    // other types take the string branch, and DateTime cells become dd/MM/yyyy.
                    if (t == typeof(int) || t == typeof(long) || t == typeof(decimal) || t == typeof(Double))
                    {
                        newValue = Common.CheckNullNumber(rowData[colname]).ToString("G", new System.Globalization.CultureInfo("en-US"));
                    }
                    else if (t == typeof(DateTime))
                    {
                        DateTime convertedDate = DateTime.MinValue;
                        if (DateTime.TryParse(Common.CheckNullString(rowData[colname]), out convertedDate))
                        {
                            newValue = convertedDate.ToString("dd/MM/yyyy");
                        }
                    }
                    else
                        newValue = Common.CheckNullString(rowData[colname]);
                }

                string inputData = "";
                if (!string.IsNullOrEmpty(newValue))
                    inputData = Common.ConvertXMLData(newValue);

                noteExtension.Append("<" + colXMLName + ">" + inputData + "</" + colXMLName + ">");
            }

            return noteExtension.ToString();
        }


        /// <summary>
        /// Builds TT68 TTin blocks from the dtConfigXML settings. Header calls (isHang false) use
        /// only the rows whose Region equals iRegion; item calls use every row. The rows are
        /// grouped by GroupBy. IsExtend "0" takes values from _RowData, and any other IsExtend
        /// value takes them from dsMR. Any exception is swallowed, and the method returns the text
        /// of the groups finished before the failure.
        /// </summary>
        private static string CreateNoteExtension_TT68_HoaDon(int iRegion, string sMaLoaiHD, string sTrangThaiDC, DataRow _RowData, DataTable dtConfigXML, DataSet dsMR, DataRow[] rowCauHinhMoRong, List<TruongMoRong> colActive, bool isHang = false, int iKieuDC = 1)
        {
            string strReturn = "";
            try
            {
                DataRow[] _Rows;
                // Select sorts the chosen configuration rows by the Order column, ascending.
                if (!isHang) _Rows = dtConfigXML.Select("Region='" + iRegion.ToString() + "'", "Order ASC");
                else _Rows = dtConfigXML.Select("1=1", "Order ASC");
                if (_Rows.Length == 0) return "";
                // The chosen rows are copied into a clone so that the sort and the distinct
                // GroupBy list below cover only these rows.
                DataTable dtConfig = dtConfigXML.Clone();
                for (int i = 0; i < _Rows.Length; i++) dtConfig.ImportRow(_Rows[i]);
                dtConfig.DefaultView.Sort = "GroupBy asc";

                // ToTable(true, GroupBy) yields one row per distinct GroupBy value in the view's
                // ascending order, and groups are written to the output in that order.
                DataTable dtGroup = dtConfig.DefaultView.ToTable(true, new[] { "GroupBy" });
                for (int g = 0; g < dtGroup.Rows.Count; g++)
                {
                    string strNewData = "";
                    bool isGroup = false;
                    // A GroupBy above zero makes the group's fields nested elements under one
                    // shared TTin. A GroupBy of zero or below writes each field as its own TTin.
                    if (Common.CheckNullInt(dtGroup.Rows[g]["GroupBy"]) > 0) isGroup = true;
                    DataRow[] rows = dtConfig.Select("GroupBy=" + dtGroup.Rows[g]["GroupBy"].ToString());
                    for (int i = 0; i < rows.Length; i++)
                    {
                        if (rows[i]["IsExtend"].ToString() == "0")
                        {
                            string strValue = "";
                            // _RowData must have the column named in DBName. Otherwise the indexer
                            // throws, and the catch below ends the whole method.
                            strValue = _RowData[rows[i]["DBName"].ToString()].ToString();
                            if (strValue != "")
                            {
                                // An empty InvoiceType or AdjustType accepts every input;
                                // otherwise the given code must occur as a substring. For example,
                                // InvoiceType "01,02" accepts sMaLoaiHD "02". An empty code is
                                // found at index 0 and so passes any filter.
                                if ((rows[i]["InvoiceType"].ToString() == "") || rows[i]["InvoiceType"].ToString().IndexOf(sMaLoaiHD) >= 0)
                                {
                                    if ((rows[i]["AdjustType"].ToString() == "") || (rows[i]["AdjustType"].ToString().IndexOf(sTrangThaiDC) >= 0))
                                    {
                                        // Numbers are multiplied by iKieuDC before being rounded
                                        // to 6 places, so with iKieuDC -1 a value of 1500.25 is
                                        // written as -1500.25. Dates become yyyy-MM-dd. Only
                                        // values of the other types go through ConvertXMLData.
                                        if (rows[i]["DataType"].ToString() == "dateTime" || rows[i]["DataType"].ToString() == "date")
                                            strValue = Convert.ToDateTime(_RowData[rows[i]["DBName"].ToString()]).ToString("yyyy-MM-dd");
                                        else if (rows[i]["DataType"].ToString() == "numeric")
                                            strValue = Math.Round(Common.CheckNullNumber(_RowData[rows[i]["DBName"].ToString()]) * iKieuDC, 6).ToString("G", new System.Globalization.CultureInfo("en-US"));
                                        else
                                            strValue = Common.ConvertXMLData(strValue);

                                        // Outside a group each field becomes its own TTin labelled
                                        // by NameShow. Inside a group only the XMLName element is
                                        // added, and the TTin wrapper is added after the loop.
                                        if (!isGroup)
                                            strNewData = strNewData + "<TTin><TTruong>" + rows[i]["NameShow"].ToString() + "</TTruong><KDLieu>" + rows[i]["DataType"].ToString() + "</KDLieu><DLieu>" + strValue + "</DLieu></TTin>";
                                        else
                                            strNewData = strNewData + "<" + rows[i]["XMLName"].ToString() + ">" + strValue + "</" + rows[i]["XMLName"].ToString() + ">";
                                    }
                                }
                            }
                        }
                        else
                        {
                            // An empty rowCauHinhMoRong skips every extension field. Apart from
                            // its Length, the array is not read here.
                            if (rowCauHinhMoRong.Length == 0)
                                continue;

                            DataRow rowData = null;
                            // For the header, the first row of dsMR's first table supplies the
                            // values, so an empty table throws and is swallowed by the catch. For
                            // an item, the matching DHOADON_HANGID row supplies them, and when no
                            // row matches the field is skipped.
                            if (!isHang) rowData = dsMR.Tables[0].Rows[0];
                            else
                            {
                                DataRow[] dtR = dsMR.Tables[0].Select("DHOADON_HANGID=" + _RowData["DHOADON_HANGID"].ToString());
                                if (dtR.Length > 0)
                                    rowData = dtR.First();
                            }
                            string strValue = "";
                            if (rowData != null) strValue = rowData[rows[i]["DBName"].ToString()].ToString();
                            if (strValue != "")
                            {
                                // This branch formats a DataType of "number" by rounding to 6
                                // places without the iKieuDC factor. Other types keep the raw cell
                                // text. Every value here then goes through ConvertXMLData.
                                if (rows[i]["DataType"].ToString() == "number")
                                    strValue = Math.Round(Common.CheckNullNumber(rowData[rows[i]["DBName"].ToString()]), 6).ToString("G", new System.Globalization.CultureInfo("en-US"));
                                else if (rows[i]["DataType"].ToString() == "dateTime" || rows[i]["DataType"].ToString() == "date")
                                    strValue = Convert.ToDateTime(rowData[rows[i]["DBName"].ToString()]).ToString("yyyy-MM-dd");
                                if (strValue != "")
                                    if (!isGroup)
                                        strNewData = strNewData + "<TTin><TTruong>" + rows[i]["NameShow"].ToString() + "</TTruong><KDLieu>" + rows[i]["DataType"].ToString() + "</KDLieu><DLieu>" + Common.ConvertXMLData(strValue) + "</DLieu></TTin>";
                                    else
                                        strNewData = strNewData + "<" + rows[i]["XMLName"].ToString() + ">" + Common.ConvertXMLData(strValue) + "</" + rows[i]["XMLName"].ToString() + ">";
                            }
                        }
                    }

                    // A non-empty group is wrapped in one TTin whose TTruong and KDLieu come from
                    // the group's first configuration row, even when that row's own value was left
                    // out. A group with no values writes nothing.
                    if (isGroup && !string.IsNullOrEmpty(strNewData))
                        strNewData = "<TTin><TTruong>" + rows[0]["NameShow"].ToString() + "</TTruong><KDLieu>" + rows[0]["DataType"].ToString() + "</KDLieu><DLieu>" + strNewData + "</DLieu></TTin>";
                    strReturn += strNewData;

                }
            }
            catch (Exception)
            {

            }
            return strReturn;
        }

        /// <summary>
        /// Collects every column whose name contains ACTIVE and whose value is above zero, in the
        /// table's column order. For example, X_ACTIVE holding 1 yields TenTruong "X", with MoTa
        /// read from X_LABEL. If the matching _LABEL column does not exist, the row indexer throws.
        /// </summary>
        private static List<TruongMoRong> GetColumnActive(DataRow row)
        {
            List<TruongMoRong> colActive = new List<TruongMoRong>();
            foreach (DataColumn dc in row.Table.Columns)
            {
                if (dc.ColumnName.Contains("ACTIVE"))
                {
                    if (Common.CheckNullNumberD(row[dc.ColumnName]) > 0)
                    {
                        TruongMoRong col = new TruongMoRong();
                        col.TenTruong = dc.ColumnName.Replace("_ACTIVE", "");
                        col.MoTa = Common.CheckNullString(row[dc.ColumnName.Replace("_ACTIVE", "_LABEL")]);
                        colActive.Add(col);
                    }
                }
            }
            return colActive;
        }
    }


}
