/*
 * Builds the e-invoice XML for one invoice in a summary layout: one item carries the invoice
 * totals instead of one item per goods line. The method reads the invoice header, its extension
 * rows, its goods lines and the seller's configuration tables over the given connection. It then
 * appends, in order, the header, delivery data, seller, buyer, custom fields, the transfer block
 * for 03 templates, the single item, the VAT breakdown from CreateXMLChiTietThue and the totals.
 * The finished string is returned only when every step succeeds; on failure error is filled and
 * the exception is rethrown. The connection is closed on every exit, even when the caller passed
 * it in open.
 */
using System;
using HoaDonBangKeToXML_V2;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml.Serialization;

namespace HoaDonBangKeToXML
{
    #region WEBSERVICE

    public static partial class HoadonExtensionBusiness
    {
        #region TAO HDDT

        //Create Ext
        internal static string CreateHDDTXMLBangKe(decimal dHoadonId, ref MsgError error, SqlConnection connection, string glbUrlWebTraCuu, int glbIsSuDungHoaDonExtension = 0)
        {
            // Builds the summary-line XML for one invoice: every goods line collapses into a
            // single item, and the per-rate tax breakdown comes from CreateXMLChiTietThue. The
            // invoice row must exist: with no row, Rows[0] throws and the catch below runs.
            DataSet ds_tt_chung = null;
            // The goods data sets are filled by queries below; all of them hang off the same
            // DHOADONID or the seller's MA_DV.
            DataSet dsHoadon_hang = null;
            DataSet dsHoadon_extension = null;
            DataSet dsHoadon_hang_extension = null;
            // dsSLHD receives the invoice-type lookup that supplies the invoiceName title.
            DataSet dsSLHD = null;
            DataSet dsCauHinhMorongHoaDon = null;
            DataSet dsCauHinhMorongHoaDonHang = null;
            DataSet dsCauHinhMorongHoaDonExtension = null;
            DataSet dsCauHinhMorongHoaDonHangExtension = null;
            // Becomes the name of the single summary item; it comes from the header's
            // TEN_HANG_CHUNG, not from any goods line.
            string tenHangHoa = "";
            // Receives THONG_BAO_BANG_KE from the header row, which is then written unchanged as
            // an element.
            var p_THONG_BAO_BANG_KE = 0;

            // Any query, cast or Substring failure inside this block lands in the catch, which
            // sets error and rethrows; the finally block still closes the connection.
            try
            {
                // A closed connection is opened here. Because finally closes it, a caller that
                // passed an open connection gets it back closed.
                if (connection.State != ConnectionState.Open) connection.Open();
                string strsql = "";
                // The decimal id is formatted straight into the query text. The header, extension,
                // goods and goods-extension queries all select by this same DHOADONID.
                strsql = $"SELECT * FROM DHOADON WHERE DHOADONID = {dHoadonId}";
                // ds_tt_chung holds the header; nearly every element below reads its Rows[0].
                ds_tt_chung = SqlHelper.ExecuteDataset(connection, CommandType.Text, strsql);

                strsql = $"SELECT * FROM DHOADON_EXTENSION WHERE DHOADONID = {dHoadonId}";
                // The extension rows are loaded here whether or not extensions are on, so
                // dsHoadon_extension is never null when its row count is checked further down.
                dsHoadon_extension = SqlHelper.ExecuteDataset(connection, CommandType.Text, strsql);
                strsql = $"SELECT * FROM DHOADON_HANG WHERE DHOADONID = {dHoadonId}";
                // The goods lines feed only the VAT-code flags and the distinct-VAT check; their
                // names, quantities and amounts are not written.
                dsHoadon_hang = SqlHelper.ExecuteDataset(connection, CommandType.Text, strsql);
                strsql = $"SELECT * FROM DHOADON_HANG_EXTENSION WHERE DHOADONID = {dHoadonId}";
                dsHoadon_hang_extension = SqlHelper.ExecuteDataset(connection, CommandType.Text, strsql);

                // maDv is the seller tax code from the header. It keys every configuration lookup
                // below: extension settings, XML field settings, issue details and branch address.
                var maDv = Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["BEN_BAN_MA_DV"]);

                // Looks up the payment method name from the code in the header's MA_HINHTHUCTT.
                strsql = "SELECT TEN_HINHTHUCTT FROM SHINHTHUCTT WHERE MA_HINHTHUCTT = @MA_HINHTHUCTT";
                // Concatenating with "" turns a missing lookup result (null) into an empty string.
                var tenHinhThucThanhToan = "" + SqlHelper.ExecuteScalar(connection, CommandType.Text, strsql,
                    new SqlParameter("@MA_HINHTHUCTT", Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["MA_HINHTHUCTT"])));
                // A non-blank free-text payment method on the invoice replaces the name looked up
                // from SHINHTHUCTT. A DBNull value gives an empty string, so the looked-up name is
                // kept.
                if (ds_tt_chung.Tables[0].Rows[0]["HINH_THUC_TT"] != null)
                {
                    if (!ds_tt_chung.Tables[0].Rows[0]["HINH_THUC_TT"].ToString().Trim().Equals(string.Empty))
                    {
                        tenHinhThucThanhToan = ds_tt_chung.Tables[0].Rows[0]["HINH_THUC_TT"].ToString();
                    }
                }

                //Kiem tra co su dung mo rong hay khong
                if (glbIsSuDungHoaDonExtension == 1)
                {
                    // With extensions on, every DCAUHINH_MORONG row for the seller is loaded; the
                    // DHOADON rows are picked out in memory just below.
                    strsql = "Select * from DCAUHINH_MORONG where   MA_DV = @MA_DV";
                    dsCauHinhMorongHoaDon = SqlHelper.ExecuteDataset(connection, CommandType.Text, strsql, new SqlParameter("@MA_DV", maDv));
                }
                else
                {
                    // The 1 = 0 filter returns an empty table that still has the DCAUHINH_MORONG
                    // columns. The Select below then finds nothing and no custom fields are added,
                    // without a null check.
                    strsql = "Select * from DCAUHINH_MORONG where 1 =0";
                    dsCauHinhMorongHoaDon = SqlHelper.ExecuteDataset(connection, CommandType.Text, strsql);
                }

                //Kiem tra co su dung mo rong hay khong
                var rows = dsCauHinhMorongHoaDon.Tables[0].Select("BANG_DU_LIEU='DHOADON'");
                // Stays empty when no DHOADON configuration row exists, and CreateNodeExtension
                // then receives this empty list.
                var listTruongMoRong = new List<TruongMoRong>();
                if (rows.Length > 0)
                {
                    // Only the first configuration row for DHOADON decides which extension columns
                    // are active.
                    listTruongMoRong = GetColumnActive(rows[0]);
                    // This reads the same extension rows again and replaces the data set loaded at
                    // the start.
                    strsql = $"SELECT * FROM DHOADON_EXTENSION WHERE DHOADONID = {dHoadonId}";
                    dsHoadon_extension = SqlHelper.ExecuteDataset(connection, CommandType.Text, strsql);
                }

                #region Tao ten hang chung

                // The name goes through ConvertXMLData once here, so it is written as it stands
                // when the item is built.
                tenHangHoa = Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["TEN_HANG_CHUNG"].CheckNullString());

                #endregion

                #region Tao cau hinh Morong

                // Four XML field-setting queries follow, one per table name, each limited to the
                // seller's MA_DV.
                strsql = "Select * from SCAU_HINH_HOA_DON_XML where TEN_BANG='DHOADON' AND MA_DV = @MA_DV";
                // dsCauHinhMorongHoaDon is reused here for the XML field settings of DHOADON. The
                // custom-field rows were already taken from the earlier DCAUHINH_MORONG result
                // into rows, so moving this query above that Select would change which table rows
                // reads.
                dsCauHinhMorongHoaDon = SqlHelper.ExecuteDataset(connection, CommandType.Text, strsql, new SqlParameter("@MA_DV", maDv));

                strsql = "Select * from SCAU_HINH_HOA_DON_XML where TEN_BANG='DHOADON_HANG' AND MA_DV = @MA_DV";
                dsCauHinhMorongHoaDonHang = SqlHelper.ExecuteDataset(connection, CommandType.Text, strsql, new SqlParameter("@MA_DV", maDv));

                strsql = "Select * from SCAU_HINH_HOA_DON_XML where TEN_BANG='DHOADON_EXTENSION' AND MA_DV = @MA_DV";
                dsCauHinhMorongHoaDonExtension = SqlHelper.ExecuteDataset(connection, CommandType.Text, strsql, new SqlParameter("@MA_DV", maDv));

                strsql = "Select * from SCAU_HINH_HOA_DON_XML where TEN_BANG='DHOADON_HANG_EXTENSION' AND MA_DV = @MA_DV";
                dsCauHinhMorongHoaDonHangExtension = SqlHelper.ExecuteDataset(connection, CommandType.Text, strsql, new SqlParameter("@MA_DV", maDv));

                // A DBNull type code gives an empty string. That finds no SLOAI_HOA_DON row, so
                // the default title is kept.
                var ma_loai_hoa_don = ds_tt_chung.Tables[0].Rows[0]["MA_LOAI_HOA_DON"].ToString();
                strsql = "SELECT TEN_LOAI_HOA_DON FROM SLOAI_HOA_DON WHERE MA_LOAI_HOA_DON = @MA_LOAI_HOA_DON";
                dsSLHD = SqlHelper.ExecuteDataset(connection, CommandType.Text, strsql, new SqlParameter("@MA_LOAI_HOA_DON", ma_loai_hoa_don));

                // This default title is used when the invoice type code has no row in
                // SLOAI_HOA_DON.
                var tenHieuDon = "Hóa đơn";
                if (dsSLHD.Tables[0].Rows.Count > 0)
                {
                    // Only the first matching type row supplies the title.
                    tenHieuDon = dsSLHD.Tables[0].Rows[0]["TEN_LOAI_HOA_DON"].CheckNullString();
                }

                #endregion

                #region Khai bao

                //==================================================

                var sb = new StringBuilder("");
                // mauso is the template code. Its first six characters give invoiceType, and its
                // first two decide whether the transfer block is added near the end.
                var mauso = ds_tt_chung.Tables[0].Rows[0]["MAU_SO"].CheckNullString();
                //==================================================
                sb.AppendLine("<?xml version='1.0' encoding='utf-8'?>");

                // The root declares the inv and ds prefixes used by every element below; the
                // transfer tags added later carry no prefix.
                sb.AppendLine("<inv:invoice xmlns:ds='http://www.w3.org/2000/09/xmldsig#' xmlns:inv='http://laphoadon.gdt.gov.vn/2014/09/invoicexml/v1'>");
                sb.AppendLine("<inv:viewData>");
                // printType is fixed to HD for this layout.
                sb.AppendLine("<inv:printType>HD</inv:printType>");
                sb.AppendLine("</inv:viewData>");
                sb.AppendLine("<inv:invoiceData id='data'>");
                // The seller record id is always written as an empty element.
                sb.AppendLine("<inv:sellerAppRecordId />");
                // The invoice's own DHOADONID is written as the record id, so the XML can be
                // traced back to its row.
                sb.AppendLine("<inv:invoiceAppRecordId>" + ds_tt_chung.Tables[0].Rows[0]["DHOADONID"] + "</inv:invoiceAppRecordId>");

                // MAU_SO must have at least six characters. A shorter value makes Substring throw,
                // and the whole export then fails through the catch.
                sb.AppendLine("<inv:invoiceType>" + mauso.Substring(0, 6) + "</inv:invoiceType>");
                // The full template code goes here. For a nine-character code, invoiceType above
                // holds the first six characters and templateCode all nine.
                sb.AppendLine("<inv:templateCode>" + ds_tt_chung.Tables[0].Rows[0]["MAU_SO"] + "</inv:templateCode>");
                sb.AppendLine("<inv:invoiceSeries>" + ds_tt_chung.Tables[0].Rows[0]["KY_HIEU"] + "</inv:invoiceSeries>");
                // Series and number are written raw, without ConvertXMLData, so their characters
                // reach the XML unchanged.
                sb.AppendLine("<inv:invoiceNumber>" + ds_tt_chung.Tables[0].Rows[0]["SO_HOA_DON"] + "</inv:invoiceNumber>");

                // An empty SO_BANG_KE gives a self-closing element rather than an empty pair.
                var bk = Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["SO_BANG_KE"]);
                if (!string.IsNullOrEmpty(bk)) sb.AppendLine("<inv:SoBangKe>" + bk + "</inv:SoBangKe>");
                else sb.AppendLine("<inv:SoBangKe />");

                // The title is inserted without ConvertXMLData.
                sb.AppendLine("<inv:invoiceName>" + tenHieuDon + "</inv:invoiceName>");

                DateTime dtngayHD;
                // The invoice date is parsed with the current culture. If it does not parse, the
                // issued, signed and submitted dates are all written as empty elements.
                if (DateTime.TryParse(Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["NGAY_HOA_DON"]), out dtngayHD))
                {
                    // The quoted slashes make the separator a literal slash in any culture. Month
                    // 3 and day 5 print as 03 and 05 after the four-digit year.
                    sb.AppendLine("<inv:invoiceIssuedDate>" + dtngayHD.ToString("yyyy'/'MM'/'dd") + "</inv:invoiceIssuedDate>");
                }
                else
                {
                    sb.AppendLine("<inv:invoiceIssuedDate />");
                }

                // NGAY_HOA_DON is parsed again for signedDate and then for submittedDate, so the
                // issued, signed and submitted dates always carry the same value.
                if (DateTime.TryParse(Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["NGAY_HOA_DON"]), out dtngayHD))
                {
                    sb.AppendLine("<inv:signedDate>" + dtngayHD.ToString("yyyy'/'MM'/'dd") + "</inv:signedDate>");
                }
                else
                {
                    sb.AppendLine("<inv:signedDate />");
                }

                if (DateTime.TryParse(Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["NGAY_HOA_DON"]), out dtngayHD))
                {
                    sb.AppendLine("<inv:submittedDate>" + dtngayHD.ToString("yyyy'/'MM'/'dd") + "</inv:submittedDate>");
                }
                else
                {
                    sb.AppendLine("<inv:submittedDate />");
                }
                // The exchange rate is rounded to two decimals, so 23456.789 is written as
                // 23456.79.
                sb.AppendLine("<inv:exchangeRate>" + Common.CheckNullString(Math.Round(Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TY_GIA"]), 2)) + "</inv:exchangeRate>");
                // The currency code is written raw from MA_NT.
                sb.AppendLine("<inv:currencyCode>" + ds_tt_chung.Tables[0].Rows[0]["MA_NT"] + "</inv:currencyCode>");

                // A DBNull GHI_CHU gives an empty ToString, which takes the empty-element branch.
                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["GHI_CHU"].ToString()))
                {
                    sb.AppendLine("<inv:invoiceNote>" + Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["GHI_CHU"].CheckNullString()) + "</inv:invoiceNote>");
                }
                else
                {
                    sb.AppendLine("<inv:invoiceNote />");
                }

                // Hoa don dieu chinh hay khong
                sb.AppendLine("<inv:adjustmentType>" + Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"].CheckNullString()) + "</inv:adjustmentType>");

                // Tao thong tin hoa don lien quan
                if (ds_tt_chung.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"].CheckNullInt() > 1)
                {
                    // This is reached only for adjustment states above 1. If NGAY_HOA_DON_GOC does
                    // not parse, the date stays DateTime.MinValue and prints as 01/01/0001.
                    DateTime dt_NgayHD_Goc;
                    DateTime.TryParse(Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["NGAY_HOA_DON_GOC"]), out dt_NgayHD_Goc);

                    // The reference is one text line with the date in dd/MM/yyyy order, unlike the
                    // yyyy/MM/dd order of the other date elements. It is not passed through
                    // ConvertXMLData.
                    string ThongtinHDLienquan = $"Số: {Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["SO_HOA_DON_GOC"])} Ký hiệu: {Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["KY_HIEU_GOC"])} Ngày: {dt_NgayHD_Goc.ToString("dd'/'MM'/'yyyy")}";

                    sb.AppendLine("<inv:originalInvoiceId>" +
                        ThongtinHDLienquan + "</inv:originalInvoiceId>");
                }

                // The adjustment description is written for every invoice; it is empty when
                // NOI_DUNG_DIEU_CHINH is blank.
                sb.AppendLine("<inv:additionalReferenceDesc>" +
                        Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["NOI_DUNG_DIEU_CHINH"].CheckNullString()) + "</inv:additionalReferenceDesc>");
                DateTime dateHDlienquan;
                // The adjustment date may be missing. The element is then written empty so the tag
                // always appears.
                if (DateTime.TryParse(Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["NGAY_DIEU_CHINH"]), out dateHDlienquan))
                {
                    sb.AppendLine("<inv:additionalReferenceDate>" + dateHDlienquan.ToString("yyyy'/'MM'/'dd") + "</inv:additionalReferenceDate>");
                }
                else
                {
                    sb.AppendLine("<inv:additionalReferenceDate></inv:additionalReferenceDate>");
                }

                // A single payment element holds the method name chosen above: the free-text value
                // if present, otherwise the looked-up name.
                sb.AppendLine("<inv:payments>");
                sb.AppendLine("<inv:payment>");
                sb.AppendLine("<inv:paymentMethodName>" + Common.ConvertXMLData(tenHinhThucThanhToan) + "</inv:paymentMethodName>");
                sb.AppendLine("</inv:payment>");
                sb.AppendLine("</inv:payments>");
                sb.AppendLine("<inv:delivery>");

                // Append adds no line break. That does not matter inside the XML, but the next tag
                // follows on the same line.
                if (!string.IsNullOrEmpty(glbUrlWebTraCuu))
                {
                    sb.Append("<inv:UrlWebTraCuu>" + Common.ConvertXMLData(glbUrlWebTraCuu) + "</inv:UrlWebTraCuu>");
                }
                else
                {
                    sb.Append("<inv:UrlWebTraCuu/>");
                }
                // This empty DataSet is replaced at once by the query result on the next
                // statement.
                var dhphathanh_chitiet = new DataSet();
                // Looks up issue details by seller, template and full series, keeping only rows
                // whose IS_TT_CN is 1.
                dhphathanh_chitiet = SqlHelper.ExecuteDataset(connection, CommandType.Text,
                    "SELECT * FROM DPHATHANH_CHITIET WHERE MA_DV = @MA_DV AND MAU_SO_HD = @MAU_SO_HD AND KY_HIEU_FULL = @KY_HIEU_FULL AND IS_TT_CN=1",
                    new SqlParameter("@MA_DV", maDv),
                    new SqlParameter("@MAU_SO_HD", Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["MAU_SO"])),
                    new SqlParameter("@KY_HIEU_FULL", Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["KY_HIEU"])));

                // Tao DeliveryNote
                var strMaNhanHoaDon = Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["MA_NHAN_HOA_DON"]);

                // Branch name, branch address and the branch-prefixed receive code are filled only
                // when a DPHATHANH_CHITIET row with IS_TT_CN = 1 matches this template and series.
                // Without one, empty delivery order and warehouse elements are written instead.
                if (dhphathanh_chitiet.Tables[0].Rows.Count > 0)
                {
                    // Only the first matching issue row is used; its TEN_CN becomes the warehouse
                    // name.
                    sb.AppendLine("<inv:fromWarehouseName>" + Common.ConvertXMLData(Common.CheckNullString(dhphathanh_chitiet.Tables[0].Rows[0]["TEN_CN"])) + "</inv:fromWarehouseName>");
                    var chinhanh = Common.CheckNullString(dhphathanh_chitiet.Tables[0].Rows[0]["MA_CN"]);
                    // The branch address is read from SCHI_NHANH by branch code and seller.
                    // Whatever comes back goes through CheckNullString before it is written as
                    // deliveryOrderContent.
                    var ncn = SqlHelper.ExecuteScalar(connection, CommandType.Text, "SELECT DIA_CHI FROM SCHI_NHANH WHERE MA_CN = @MA_CN AND MA_DV = @MA_DV",
                        new SqlParameter("@MA_CN", chinhanh),
                        new SqlParameter("@MA_DV", maDv));
                    sb.AppendLine("<inv:deliveryOrderContent>" + Common.ConvertXMLData(Common.CheckNullString(ncn)) + "</inv:deliveryOrderContent>");

                    // Ghep 4 ky tu cuoi ma chi nhanh vao ma nhan hoa don
                    if (chinhanh.Length >= 4)
                    {
                        // Don vi nay khong ghep ma chi nhanh
                        if (ds_tt_chung.Tables[0].Rows[0]["BEN_BAN_MA_DV"].ToString().Contains("0109999999"))
                        {
                            // For a seller code containing this value, the receive code is written
                            // without the branch prefix.
                            sb.AppendLine("<inv:containerNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["MA_NHAN_HOA_DON"])) + "</inv:containerNumber>");
                        }
                        else
                        {
                            // The last four characters of the branch code are put in front. Branch
                            // CN0012 with receive code ABC gives 0012ABC.
                            strMaNhanHoaDon = chinhanh.Substring(chinhanh.Length - 4, 4) + strMaNhanHoaDon;
                            sb.AppendLine("<inv:containerNumber>" + Common.ConvertXMLData(Common.CheckNullString(strMaNhanHoaDon)) + "</inv:containerNumber>");
                        }
                    }
                    else
                    {
                        // A branch code shorter than four characters leaves the receive code
                        // unprefixed.
                        sb.AppendLine("<inv:containerNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["MA_NHAN_HOA_DON"])) + "</inv:containerNumber>");
                    }
                }
                else
                {
                    // Only this path writes deliveryOrderNumber; the branch path writes
                    // deliveryOrderContent instead.
                    sb.AppendLine("<inv:deliveryOrderNumber />");
                    sb.AppendLine("<inv:fromWarehouseName />");
                    sb.AppendLine("<inv:containerNumber>" + Common.ConvertXMLData(Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["MA_NHAN_HOA_DON"])) + "</inv:containerNumber>");
                }

                sb.AppendLine("</inv:delivery>");
                // The seller's name, tax code and address go through ConvertXMLData, but the
                // phone, fax and bank fields below are written raw.
                sb.AppendLine("<inv:sellerLegalName>" + Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["BEN_BAN_TEN_DV"].CheckNullString()) + "</inv:sellerLegalName>");
                sb.AppendLine("<inv:sellerTaxCode>" + Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["BEN_BAN_MA_DV"].CheckNullString()) + "</inv:sellerTaxCode>");
                sb.AppendLine("<inv:sellerAddressLine>" + Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["BEN_BAN_DIA_CHI"].CheckNullString()) + "</inv:sellerAddressLine>");
                sb.AppendLine("<inv:sellerPhoneNumber>" + ds_tt_chung.Tables[0].Rows[0]["BEN_BAN_DIEN_THOAI"].CheckNullString() + "</inv:sellerPhoneNumber>");
                sb.AppendLine("<inv:sellerFaxNumber>" + ds_tt_chung.Tables[0].Rows[0]["BEN_BAN_FAX"].CheckNullString() + "</inv:sellerFaxNumber>");
                // Seller e-mail is always an empty element.
                sb.AppendLine("<inv:sellerEmail />");
                // A DBNull bank name gives an empty ToString, so the empty element is written.
                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TEN"].ToString()))
                {
                    sb.AppendLine("<inv:sellerBankName>" + ds_tt_chung.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TEN"].CheckNullString() + "</inv:sellerBankName>");
                }
                else
                {
                    sb.AppendLine("<inv:sellerBankName />");
                }

                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString()))
                {
                    sb.AppendLine("<inv:sellerBankAccount>" +
                                  ds_tt_chung.Tables[0].Rows[0]["BEN_BAN_NGAN_HANG_TAI_KHOAN"].CheckNullString() + "</inv:sellerBankAccount>");
                }
                else
                {
                    sb.AppendLine("<inv:sellerBankAccount />");
                }

                // Seller contact, signer and submitter names are always empty elements.
                sb.AppendLine("<inv:sellerContactPersonName />");
                sb.AppendLine("<inv:sellerSignedPersonName />");
                sb.AppendLine("<inv:sellerSubmittedPersonName />");

                // Each buyer field follows the same rule: a non-empty value is written, otherwise
                // a self-closing element.
                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_HO_TEN"].ToString()))
                {
                    sb.AppendLine("<inv:buyerDisplayName>" + Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_HO_TEN"].CheckNullString()) + "</inv:buyerDisplayName>");
                }
                else
                {
                    sb.AppendLine("<inv:buyerDisplayName />");
                }

                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_TEN_DV"].ToString()))
                {
                    sb.AppendLine("<inv:buyerLegalName>" + Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_TEN_DV"].CheckNullString()) + "</inv:buyerLegalName>");
                }
                else
                {
                    sb.AppendLine("<inv:buyerLegalName />");
                }

                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_MA_DV"].ToString()))
                {
                    // The buyer tax code is written without ConvertXMLData, unlike the other buyer
                    // text fields.
                    sb.AppendLine("<inv:buyerTaxCode>" +
                                  ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_MA_DV"].CheckNullString() + "</inv:buyerTaxCode>");
                }
                else
                {
                    sb.AppendLine("<inv:buyerTaxCode />");
                }

                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_MA"].ToString()))
                {
                    // contractNumber is filled from BEN_MUA_MA.
                    sb.AppendLine("<inv:contractNumber>" +
                                  ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_MA"].CheckNullString() + "</inv:contractNumber>");
                }
                else
                {
                    sb.AppendLine("<inv:contractNumber />");
                }

                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_DIA_CHI"].ToString()))
                {
                    sb.AppendLine("<inv:buyerAddressLine>" +
                                  Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_DIA_CHI"].CheckNullString()) + "</inv:buyerAddressLine>");
                }
                else
                {
                    sb.AppendLine("<inv:buyerAddressLine />");
                }

                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_DIEN_THOAI"].ToString()))
                {
                    sb.AppendLine("<inv:buyerPhoneNumber>" +
                                  Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_DIEN_THOAI"].CheckNullString()) + "</inv:buyerPhoneNumber>");
                }
                else
                {
                    sb.AppendLine("<inv:buyerPhoneNumber />");
                }

                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_FAX"].ToString()))
                {
                    sb.AppendLine("<inv:buyerFaxNumber>" +
                                  Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_FAX"].CheckNullString()) + "</inv:buyerFaxNumber>");
                }
                else
                {
                    sb.AppendLine("<inv:buyerFaxNumber />");
                }

                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_EMAIL"].ToString()))
                {
                    sb.AppendLine("<inv:buyerEmail>" + Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_EMAIL"].CheckNullString()) + "</inv:buyerEmail>");
                }
                else
                {
                    sb.AppendLine("<inv:buyerEmail />");
                }

                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TEN"].ToString()))
                {
                    sb.AppendLine("<inv:buyerBankName>" + Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TEN"].CheckNullString()) + "</inv:buyerBankName>");
                }
                else
                {
                    sb.AppendLine("<inv:buyerBankName />");
                }

                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TAI_KHOAN"].ToString()))
                {
                    sb.AppendLine("<inv:buyerBankAccount>" +
                                  Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["BEN_MUA_NGAN_HANG_TAI_KHOAN"].CheckNullString()) + "</inv:buyerBankAccount>");
                }
                else
                {
                    sb.AppendLine("<inv:buyerBankAccount />");
                }

                // The flag is read from the invoice header row, not from the goods lines.
                p_THONG_BAO_BANG_KE = Common.CheckNullInt(ds_tt_chung.Tables[0].Rows[0]["THONG_BAO_BANG_KE"]);

                // The bang ke notification flag is passed through as an integer. An empty value
                // becomes whatever CheckNullInt returns for it.
                sb.AppendLine("<inv:THONG_BAO_BANG_KE>" + p_THONG_BAO_BANG_KE + "</inv:THONG_BAO_BANG_KE>");

                // userDefines first receives the fields CreateXMLNodeExtension builds from the
                // header row and the DHOADON XML settings, then the extension nodes built from the
                // invoice's own extension rows.
                sb.AppendLine("<inv:userDefines>");

                //tao mo rong hoan doi
                string xmlMoRong = CreateXMLNodeExtension(ds_tt_chung.Tables[0].Rows[0], dsCauHinhMorongHoaDon.Tables[0]);
                // An empty result adds nothing, so userDefines may be left holding no child
                // elements.
                if (!string.IsNullOrEmpty(xmlMoRong))
                {
                    sb.AppendLine(xmlMoRong);
                }
                //---------

                //Tao Mo rong rieng
                if (dsHoadon_extension.Tables[0].Rows.Count > 0)
                {
                    // With extensions off, listTruongMoRong is empty, and CreateNodeExtension
                    // receives that empty list together with the extension rows.
                    var string_extension = CreateNodeExtension(dsHoadon_extension, listTruongMoRong);
                    if (!string.IsNullOrEmpty(string_extension))
                    {
                        sb.AppendLine(string_extension);
                    }
                }
                //---------
                sb.AppendLine("</inv:userDefines>");

                //Kiem tra co su dung mo rong hay khong
                if (rows.Length > 0)
                {
                    //Tao Mo rong rieng
                    var string_extension = CreateNodeExtension(dsHoadon_extension, listTruongMoRong);
                    if (!string.IsNullOrEmpty(xmlMoRong))
                    {
                        sb.AppendLine(string_extension);
                    }
                }
                //---------

                //Tao thong tin phieu xuat kho van chuyen noi bo
                if (mauso.Substring(0, 2) == "03")
                {
                    // Template codes starting with 03 add the internal transfer fields. Append
                    // adds no line breaks, so these unprefixed tags run together on one line.
                    sb.Append("<LENH_DIEU_DONG_SO>" +
                              Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["LENH_DIEU_DONG_SO"].CheckNullString()) + "</LENH_DIEU_DONG_SO>");
                    sb.Append("<HO_TEN_NGUOI_VAN_CHUYEN>" +
                              Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["HO_TEN_NGUOI_VAN_CHUYEN"].CheckNullString()) + "</HO_TEN_NGUOI_VAN_CHUYEN>");
                    sb.Append("<MA_PHUONG_TIEN_VAN_CHUYEN>" +
                              Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["MA_PHUONG_TIEN_VAN_CHUYEN"].CheckNullString()) + "</MA_PHUONG_TIEN_VAN_CHUYEN>");
                    sb.Append("<MA_KHO_XUAT>" +
                              Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["MA_KHO_XUAT"].CheckNullString()) + "</MA_KHO_XUAT>");
                    sb.Append("<MA_KHO_NHAP>" +
                              Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["MA_KHO_NHAP"].CheckNullString()) + "</MA_KHO_NHAP>");
                    sb.Append("<BIEN_SO_XE>" +
                              Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["BIEN_SO_XE"].CheckNullString()) + "</BIEN_SO_XE>");
                    sb.Append("<LENH_DIEU_DONG_VE_VIEC>" +
                              Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["LENH_DIEU_DONG_VE_VIEC"].CheckNullString()) + "</LENH_DIEU_DONG_VE_VIEC>");
                    sb.Append("<SO_HOP_DONG_VAN_CHUYEN>" +
                              Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["SO_HOP_DONG_VAN_CHUYEN"].CheckNullString()) + "</SO_HOP_DONG_VAN_CHUYEN>");

                    // A transfer date that does not parse is written as an empty element rather
                    // than DateTime.MinValue.
                    DateTime dt_NGAY_XUAT_KHO = DateTime.MinValue;
                    DateTime dt_NGAY_NHAP_KHO = DateTime.MinValue;
                    DateTime dt_LENH_DIEU_DONG_NGAY = DateTime.MinValue;

                    // The export and import dates follow the parse-or-empty rule, each in
                    // yyyy/MM/dd.
                    if (DateTime.TryParse(Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["NGAY_XUAT_KHO"]), out dt_NGAY_XUAT_KHO))
                    {
                        sb.Append("<NGAY_XUAT_KHO>" + dt_NGAY_XUAT_KHO.ToString("yyyy'/'MM'/'dd") + "</NGAY_XUAT_KHO>");
                    }
                    else
                    {
                        sb.Append("<NGAY_XUAT_KHO></NGAY_XUAT_KHO>");
                    }

                    if (DateTime.TryParse(Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["NGAY_NHAP_KHO"]), out dt_NGAY_NHAP_KHO))
                    {
                        sb.Append("<NGAY_NHAP_KHO>" + dt_NGAY_NHAP_KHO.ToString("yyyy'/'MM'/'dd") + "</NGAY_NHAP_KHO>");
                    }
                    else
                    {
                        sb.Append("<NGAY_NHAP_KHO></NGAY_NHAP_KHO>");
                    }

                    // The transfer order date is parsed and written by the same rule.
                    if (DateTime.TryParse(Common.CheckNullString(ds_tt_chung.Tables[0].Rows[0]["LENH_DIEU_DONG_NGAY"]), out dt_LENH_DIEU_DONG_NGAY))
                    {
                        sb.Append("<LENH_DIEU_DONG_NGAY>" + dt_LENH_DIEU_DONG_NGAY.ToString("yyyy'/'MM'/'dd") + "</LENH_DIEU_DONG_NGAY>");
                    }
                    else
                    {
                        sb.Append("<LENH_DIEU_DONG_NGAY></LENH_DIEU_DONG_NGAY>");
                    }

                    // LENH_DIEU_DONG_CUA is the last element of the transfer block and, like the
                    // others, goes through ConvertXMLData.
                    sb.Append("<LENH_DIEU_DONG_CUA>" +
                              Common.ConvertXMLData(ds_tt_chung.Tables[0].Rows[0]["LENH_DIEU_DONG_CUA"].CheckNullString()) + "</LENH_DIEU_DONG_CUA>");
                }
                //==================================================
                #endregion

                #region Hàng hóa

                sb.AppendLine("<inv:items>");
                // The VAT flags are declared here and reset again just before the goods loop.
                var hanghoa_vatkct = false;
                var hanghoa_vatkhongct = false;
                var hanghoa_vat0 = false;
                var hanghoa_vat5 = false;
                var hanghoa_vat10 = false;
                int lineItem = 0;

                // This format always sends exactly one item, so lineItem stays 1 and the item
                // carries the invoice totals instead of per-line values.
                lineItem++;
                // The item is opened once; no loop over goods lines writes further items.
                sb.AppendLine("<inv:item>");
                sb.AppendLine("<inv:lineNumber>" + lineItem.ToString() + "</inv:lineNumber>");
                // Item code, unit names and quantity are always empty, because the single item
                // stands for all the goods.
                sb.AppendLine("<inv:itemCode />");

                // The name was already passed through ConvertXMLData when it was read.
                sb.AppendLine("<inv:itemName>" + tenHangHoa + "</inv:itemName>");
                sb.AppendLine("<inv:unitCode />");
                sb.AppendLine("<inv:unitName />");
                sb.AppendLine("<inv:quantity />");
                // The amount without VAT is goods total minus discount, written as an absolute
                // value. For example, goods of -1000000 with no discount are written as 1000000.
                // The sign survives only through the isTotal... flags added for status 5.
                if (ds_tt_chung.Tables[0].Rows[0]["TONG_TIEN_HANG"] != DBNull.Value)
                {
                    var dTongTienBeforeVAT =
                        Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_TIEN_HANG"]) -
                        Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_CHIET_KHAU"]);
                    sb.AppendLine("<inv:itemTotalAmountWithoutVat>" + Math.Abs(dTongTienBeforeVAT) + "</inv:itemTotalAmountWithoutVat>");
                }

                // These flags record which VAT codes appear on any goods line. -2 and -1 are two
                // separate no-tax codes, and 0, 5 and 10 are rates. Any other value sets no flag
                // and so adds no breakdown row.
                hanghoa_vatkct = false;
                hanghoa_vatkhongct = false;
                hanghoa_vat0 = false;
                hanghoa_vat5 = false;
                hanghoa_vat10 = false;
                // Several flags can be set together. Lines at 5 and at 10 set both hanghoa_vat5
                // and hanghoa_vat10, and both rates then appear in the breakdown.
                foreach (DataRow row in dsHoadon_hang.Tables[0].Rows)
                {
                    if (row["VAT"] != null)
                    {
                        // CheckNullInt turns the stored VAT into an integer before it is compared
                        // with the five known codes.
                        var vat = row["VAT"].CheckNullInt();
                        if (vat == -2)
                            hanghoa_vatkhongct = true;
                        if (vat == -1)
                            hanghoa_vatkct = true;
                        if (vat == 0)
                            hanghoa_vat0 = true;
                        if (vat == 5)
                            hanghoa_vat5 = true;
                        if (vat == 10)
                            hanghoa_vat10 = true;
                    }
                }

                // The foreign-currency amount is written only when TONG_TIEN_HANG_NT is not
                // DBNull.
                if (ds_tt_chung.Tables[0].Rows[0]["TONG_TIEN_HANG_NT"] != DBNull.Value)
                {
                    // TONG_TIEN_HANG_NT minus TONG_CHIET_KHAU_NT, made absolute: 500 minus 20
                    // gives 480.
                    var dTongTienBeforeVAT = Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_TIEN_HANG_NT"]) - Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_CHIET_KHAU_NT"]);
                    sb.AppendLine("<inv:itemTotalAmountWithoutVatFrn>" + Math.Abs(dTongTienBeforeVAT) + "</inv:itemTotalAmountWithoutVatFrn>");
                }

                // The distinct VAT values across the goods lines decide the percentage. With one
                // rate it is printed. With mixed rates, or no goods lines, the element is left
                // empty.
                var distinctDataTable = dsHoadon_hang.Tables[0].DefaultView.ToTable(true, "VAT");
                // Two lines at 10 give one distinct row and a percentage of 10, while lines at 5
                // and at 10 give two rows and an empty element. DBNull counts as a distinct value
                // of its own.
                if (distinctDataTable.Rows.Count == 1)
                {
                    // A single no-tax code is printed as it stands, so lines all at -1 give a
                    // percentage of -1.
                    double _Vat = Common.CheckNullNumber(distinctDataTable.Rows[0]["VAT"]);
                    sb.AppendLine("<inv:vatPercentage>" + _Vat + "</inv:vatPercentage>");
                }
                else sb.AppendLine("<inv:vatPercentage></inv:vatPercentage>");

                // The item's VAT amount is TONG_VAT as stored, without Math.Abs, unlike the other
                // amounts in this item.
                sb.AppendLine("<inv:vatAmount>" + Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_VAT"]) + "</inv:vatAmount>");

                // The single item closes here, and the items list closes right after it.
                sb.AppendLine("</inv:item>");

                sb.AppendLine("</inv:items>");

                // This printed date uses the machine clock when the XML is built, not the invoice
                // date.
                sb.AppendLine("<inv:dateView>ngày " + DateTime.Now.Day.ToString() + " tháng " +
                              DateTime.Now.Month.ToString() + " năm " + DateTime.Now.Year.ToString() + "</inv:dateView>");


                // The tax breakdown relies on the flags set above, so it must run after the goods
                // loop.
                String vatCT = CreateXMLChiTietThue(ds_tt_chung, dsHoadon_hang, hanghoa_vatkhongct, hanghoa_vatkct, hanghoa_vat0, hanghoa_vat5, hanghoa_vat10);
                // The breakdown is inserted after dateView and before the totals.
                sb.AppendLine(vatCT);

                // totalVATAmount comes from TONG_TIEN_THUE, a different column from the TONG_VAT
                // written in the item.
                double dTongVAT = Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_TIEN_THUE"]);


                // Totals are written as absolute values. Negative adjustment amounts lose their
                // sign here.
                sb.AppendLine("<inv:totalVATAmount>" + Math.Abs(dTongVAT) + "</inv:totalVATAmount>");
                // The totals with VAT, in base and foreign currency, are made absolute in the same
                // way.
                sb.AppendLine("<inv:totalAmountWithVAT>" + Math.Abs(Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_THANH_TOAN"])) + "</inv:totalAmountWithVAT>");
                sb.AppendLine("<inv:totalAmountWithVATFrn>" + Math.Abs(Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_THANH_TOAN_NT"])) + "</inv:totalAmountWithVATFrn>");
                // The amount in words is written raw, without ConvertXMLData.
                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU"].ToString()))
                {
                    sb.AppendLine("<inv:totalAmountWithVATInWords>" + ds_tt_chung.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU"] + "</inv:totalAmountWithVATInWords>");
                }
                else
                {
                    sb.AppendLine("<inv:totalAmountWithVATInWords />");
                }
                if (!string.IsNullOrEmpty(ds_tt_chung.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU"].ToString()))
                {
                    // The foreign-currency amount in words is taken from
                    // TONG_THANH_TOAN_BANG_CHU_NT.
                    sb.AppendLine("<inv:totalAmountWithVATInWordsFrn>" + ds_tt_chung.Tables[0].Rows[0]["TONG_THANH_TOAN_BANG_CHU_NT"] + "</inv:totalAmountWithVATInWordsFrn>");
                }
                else
                {
                    sb.AppendLine("<inv:totalAmountWithVATInWordsFrn />");
                }
                // Formatting with en-US "G" always uses a dot as the decimal separator, whatever
                // the server culture. For example, 1234.5 is written as 1234.5, not 1234,5.
                sb.Append("<inv:CHIET_KHAU>" + Math.Abs(Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["CHIET_KHAU"])).ToString("G", new CultureInfo("en-US")) + "</inv:CHIET_KHAU>");
                // Math.Abs drops the discount's sign, so the isDiscountAmtPos flag below is the
                // only place the sign shows: a discount of -300 is written as 300 with false.
                sb.AppendLine("<inv:discountAmount>" + Math.Abs(Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_CHIET_KHAU"])).ToString("G", new CultureInfo("en-US")) + "</inv:discountAmount>");
                // The flag is true only for a discount above zero. A zero discount is reported as
                // false.
                if (Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_CHIET_KHAU"]) > 0) { sb.AppendLine("<inv:isDiscountAmtPos>true</inv:isDiscountAmtPos>"); }
                else { sb.AppendLine("<inv:isDiscountAmtPos>false</inv:isDiscountAmtPos>"); }
                // The foreign-currency discount and its flag mirror the base ones, using the _NT
                // column.
                sb.AppendLine("<inv:discountAmountFrn>" + Math.Abs(Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_CHIET_KHAU_NT"])).ToString("G", new CultureInfo("en-US")) + "</inv:discountAmountFrn>");
                if (Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_CHIET_KHAU_NT"]) > 0) { sb.AppendLine("<inv:isDiscountAmtPosFrn>true</inv:isDiscountAmtPosFrn>"); }
                else { sb.AppendLine("<inv:isDiscountAmtPosFrn>false</inv:isDiscountAmtPosFrn>"); }

                // Status 5 adds sign flags for the totals. A value of exactly zero matches neither
                // comparison, so that flag is left out entirely.
                if (Common.CheckNullInt(ds_tt_chung.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"]) == 5)
                {//Thay the thông tin
                    // A TONG_THANH_TOAN of -250000 writes only the false flag.
                    if (Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_THANH_TOAN"]) > 0)
                        sb.AppendLine("<inv:isTotalAmountPos>true</inv:isTotalAmountPos>");

                    if (Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_THANH_TOAN"]) < 0)
                        sb.AppendLine("<inv:isTotalAmountPos>false</inv:isTotalAmountPos>");

                    // The VAT sign is taken from TONG_VAT plus TONG_VAT5 together. For example,
                    // 500 and -800 sum to -300, which gives false.
                    if ((Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_VAT"])) + Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_VAT5"]) > 0)
                        sb.AppendLine("<inv:isTotalVATAmountPos>true</inv:isTotalVATAmountPos>");

                    if ((Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_VAT"])) + Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_VAT5"]) < 0)
                        sb.AppendLine("<inv:isTotalVATAmountPos>false</inv:isTotalVATAmountPos>");

                    // This flag tests TONG_TIEN_HANG alone, before the discount, while
                    // totalAmountWithoutVAT below subtracts the discount.
                    if (Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_TIEN_HANG"]) > 0)
                        sb.AppendLine("<inv:isTotalAmtWithoutVatPos>true</inv:isTotalAmtWithoutVatPos>");

                    if (Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_TIEN_HANG"]) < 0)
                        sb.AppendLine("<inv:isTotalAmtWithoutVatPos>false</inv:isTotalAmtWithoutVatPos>");
                }

                // The same goods-minus-discount rule as the item amount, applied here to the
                // invoice-level total.
                var dTongTienDanghoa = Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_TIEN_HANG"]) -
                                       Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_CHIET_KHAU"]);

                // Goods of 1000000 with a discount of 50000 give 950000. A negative result is
                // written without its sign.
                sb.AppendLine("<inv:totalAmountWithoutVAT>" + Math.Abs(dTongTienDanghoa) + "</inv:totalAmountWithoutVAT>");

                // Unlike the item amount, this total is written even when TONG_TIEN_HANG_NT is
                // DBNull, because that value then passes through CheckNullNumber.
                var dTongTienDanghoa_NT = Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_TIEN_HANG_NT"]) - Common.CheckNullNumber(ds_tt_chung.Tables[0].Rows[0]["TONG_CHIET_KHAU_NT"]);
                sb.AppendLine("<inv:totalAmountWithoutVATFrn>" + Math.Abs(dTongTienDanghoa_NT) + "</inv:totalAmountWithoutVATFrn>");

                sb.AppendLine(" </inv:invoiceData>");
                sb.AppendLine("</inv:invoice>");
                // The XML is returned only when every step above succeeded; a failure on the way
                // returns no partial document.
                return sb.ToString();

                #endregion
            }
            catch (Exception ex)
            {
                // The caller receives both the error message object and the rethrown exception, so
                // the original stack trace is kept.
                error = MsgLib.LoiXuatHoaDon;
                // Only the exception's message is copied into error.Description.
                error.Description = ex.Message;

                throw;
            }
            finally
            {
                // This runs on success and on failure, so the connection is closed whenever the
                // method returns or throws.
                connection.Close();
            }
        }

        #endregion
    }

    #endregion
}
