/*
 * Builds the invoice XML document as a string for one invoice id. It reads the invoice header, its
 * line items, seller parameters and optional extension configuration through the given connection,
 * then appends elements to a StringBuilder in a fixed order: general info, seller, buyer, item
 * list, totals and a trailing other-info block. At five header points, and once per line item, it
 * asks configured extension helpers and partner customization hooks for extra nodes and places
 * their output inside TTKhac elements. Problems are reported through the ref MsgError. Any
 * exception yields an empty string. The finally block closes the connection and restores the
 * thread culture.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Web;
using HoaDonBangKeToXML_V2;
using System.Collections.Generic;
using System.Threading;
using System.Globalization;
using System.Linq;

namespace HoaDonBangKeToXML
{
    public static partial class HoadonExtensionBusiness
    {
        /// <summary>
        /// Returns the XML text, or "" when an exception is caught. The connection is opened if
        /// needed and is closed at the end, even if the caller passed it already open. The
        /// glbUrlWebTraCuu argument wins over the stored parameter only when it is non-empty.
        /// isBangKe_ShowHangChung only matters when the invoice's THONG_BAO_BANG_KE flag is 1.
        /// glbIsSuDungHoaDonExtension must be 1 for extension configuration to be loaded at all.
        /// </summary>
        public static string CreateHDDTXML_TT68(decimal dHoadonId, ref MsgError error, SqlConnection connection, string glbUrlWebTraCuu, bool isBangKe_ShowHangChung = true, int glbIsSuDungHoaDonExtension = 0)
        {
            // The old culture is saved so the finally block can put it back. Every exit path
            // therefore restores it.
            CultureInfo oldculture = Thread.CurrentThread.CurrentCulture;
            // en-US makes double and decimal ToString use "." as the decimal separator. It also
            // fixes how DateTime.TryParse reads the stored dates. The rate-label code below
            // searches for "." in formatted decimals, so it relies on this culture.
            Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");
            DataSet dsHoadon = null, dsHoadonChiTiet = null, dsExtension = null, dsExtension_HangHoa = null, dsCauHinh = null, dsCauHinhRieng = null;
            // Every step below runs inside the try. A missing row, a failing query or any other
            // exception ends in the catch and produces an empty result.
            try
            {
                if (connection.State != System.Data.ConnectionState.Open)
                {
                    connection.Open();
                }
                string SQL = "";

                //Xuat hoa don
                SQL = String.Format("SELECT a.*,b.TEN_LOAI_HOA_DON,c.TEN_HINHTHUCTT FROM DHOADON a left join SLOAI_HOA_DON b on a.MA_LOAI_HOA_DON=b.MA_LOAI_HOA_DON left join SHINHTHUCTT c on a.HINH_THUC_TT =c.MA_HINHTHUCTT " +
                    "WHERE DHOADONID = {0}", dHoadonId);
                // Header row joined with invoice type name and payment method name.
                dsHoadon = SqlHelper.ExecuteDataset(connection, CommandType.Text, SQL);
                // Rows[0] throws when no invoice has this id, and the catch then turns that into
                // an empty result. The type code read here chooses many branches below. For
                // example, 05/06 add transport fields and skip the totals block, 01/03 add tax
                // rates, and 02/04 use a single goods total.
                string MaLoaiHoaDon = dsHoadon.Tables[0].Rows[0]["MA_LOAI_HOA_DON"].ToString();
                if (MaLoaiHoaDon == "07") //TNCN
                {
                    // For type "07" the header is re-read with the DHOADON_TNCN columns joined in,
                    // and that replaces the first result. This join matches payment method on
                    // a.MA_HINHTHUCTT.
                    SQL = String.Format("SELECT a.*,b.TEN_LOAI_HOA_DON,c.TEN_HINHTHUCTT,d.* FROM DHOADON a left join SLOAI_HOA_DON b on a.MA_LOAI_HOA_DON=b.MA_LOAI_HOA_DON left join SHINHTHUCTT c on a.MA_HINHTHUCTT =c.MA_HINHTHUCTT left join DHOADON_TNCN d on a.DHOADONID =d.DHOADONID  " +
                        "WHERE a.DHOADONID = {0}", dHoadonId);
                    dsHoadon = SqlHelper.ExecuteDataset(connection, CommandType.Text, SQL);
                }
                // From here on every header value comes from this single row, including the "07"
                // columns when they apply.
                DataRow drHoaDon = dsHoadon.Tables[0].Rows[0];

                //Xuat bang ke
                double isBangKe = Common.CheckNullNumber(dsHoadon.Tables[0].Rows[0]["THONG_BAO_BANG_KE"]);

                // Line items joined with the unit table. TEN_DVT2 is the fallback unit name used
                // per row below.
                SQL = String.Format("SELECT h.*, s.TEN_DVT As TEN_DVT2 FROM DHOADON_HANG h LEFT JOIN SDVT s ON h.MA_DVT=s.MA_DVT WHERE DHOADONID={0}", dHoadonId);
                dsHoadonChiTiet = SqlHelper.ExecuteDataset(connection, CommandType.Text, SQL);

                // Stays empty unless the seller has a TncnDiaDiem parameter and the invoice is
                // type "07". When empty, its TTin element is skipped at the end.
                string TncnDiaDiem = "";
                // Seller parameters are keyed by the seller code BEN_BAN_MA_DV. This SQL uses a
                // parameter rather than inserted text.
                SQL = @"SELECT A.ECUSSTRING,A.CODE FROM SYSPARA  A  WHERE A.MA_DV = @MA_DV AND (A.CODE='URL_WEB_TRA_CUU' OR A.CODE='TncnDiaDiem' )";

                dsCauHinh = SqlHelper.ExecuteDataset(connection, CommandType.Text, SQL,
                    new SqlParameter("@MA_DV", Common.CheckNullString(dsHoadon.Tables[0].Rows[0]["BEN_BAN_MA_DV"])));
                foreach (DataRow dr in dsCauHinh.Tables[0].Rows)
                {
                    // The stored lookup URL is used only when the caller passed none. With
                    // duplicate URL rows, the last one read wins, because the field is no longer
                    // empty after the first match.
                    if (Common.CheckNullString(dr["CODE"]) == "URL_WEB_TRA_CUU" && string.IsNullOrEmpty(glbUrlWebTraCuu))
                    {
                        glbUrlWebTraCuu = Common.CheckNullString(dr["ECUSSTRING"]);
                    }
                    else if (Common.CheckNullString(dr["CODE"]) == "TncnDiaDiem" && MaLoaiHoaDon == "07") //TNCN
                    {
                        TncnDiaDiem = Common.CheckNullString(dr["ECUSSTRING"]);
                    }
                }
                // Falls back to the raw HINH_THUC_TT value, XML-escaped by ConvertXMLData, when
                // the join found no name.
                string tenHinhThucTT = dsHoadon.Tables[0].Rows[0]["TEN_HINHTHUCTT"].ToString();
                if (string.IsNullOrEmpty(tenHinhThucTT))
                    tenHinhThucTT = Common.ConvertXMLData(dsHoadon.Tables[0].Rows[0]["HINH_THUC_TT"].ToString());

                //Xuat extension
                if (glbIsSuDungHoaDonExtension == 1)
                    SQL = "Select * from DCAUHINH_MORONG where   MA_DV = @MA_DV";
                else
                    SQL = String.Format(@"Select * from DCAUHINH_MORONG where 1 =0");
                // When extensions are off, the query "where 1 =0" returns an empty table that
                // still has the DCAUHINH_MORONG columns. The Select calls below then work and
                // return no rows. The @MA_DV parameter is passed in both cases.
                dsCauHinhRieng = SqlHelper.ExecuteDataset(connection, CommandType.Text, SQL,
                    new SqlParameter("@MA_DV", Common.CheckNullString(dsHoadon.Tables[0].Rows[0]["BEN_BAN_MA_DV"])));
                // Configuration rows are split by target table. Only the first row of each split
                // is used below.
                DataRow[] drsHD = dsCauHinhRieng.Tables[0].Select("BANG_DU_LIEU='DHOADON'");
                DataRow[] drsHDHang = dsCauHinhRieng.Tables[0].Select("BANG_DU_LIEU='DHOADON_HANG'");

                // Empty lists are the default when no configuration row exists.
                List<TruongMoRong> lstTruong_HoaDon = new List<TruongMoRong>();
                List<TruongMoRong> lstTruong_HoaDonHang = new List<TruongMoRong>();
                // dsExtension and dsExtension_HangHoa stay null unless their configuration row
                // exists. Later code that reads them checks the matching drsHD/drsHDHang length
                // first.
                if (drsHD.Length > 0)
                {
                    lstTruong_HoaDon = GetColumnActive(drsHD[0]);
                    SQL = String.Format(@"SELECT * FROM DHOADON_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    dsExtension = SqlHelper.ExecuteDataset(connection, CommandType.Text, SQL);
                }
                if (drsHDHang.Length > 0)
                {
                    lstTruong_HoaDonHang = GetColumnActive(drsHDHang[0]);
                    SQL = String.Format(@"SELECT * FROM DHOADON_HANG_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    dsExtension_HangHoa = SqlHelper.ExecuteDataset(connection, CommandType.Text, SQL);
                }

                // Document title written into THDon. The fixed text below is used when the type
                // join found no name.
                string LoaiHoaDon = dsHoadon.Tables[0].Rows[0]["TEN_LOAI_HOA_DON"].ToString();

                if (string.IsNullOrEmpty(LoaiHoaDon))
                    LoaiHoaDon = "Hóa đơn giá trị gia tăng";

                // Filled by GetTableConfigXML. dtConfig goes to the header extension calls and
                // dtConfigRieng to the per-item calls.
                DataTable dtConfig = null;
                DataTable dtConfigRieng = null;
                // Both flags start true and may be changed by GetTableConfigXML. When false, they
                // add the raw extension-table nodes at the end of each item and in the final
                // TTKhac.
                bool isConfigChung = true;
                bool isConfigRieng = true;

                Common.GetTableConfigXML(connection, dsHoadon.Tables[0].Rows[0]["BEN_BAN_MA_DV"].ToString(), ref dtConfig, ref dtConfigRieng, ref isConfigChung, ref isConfigRieng);

                // Root element and the DLHDon container with id "data68". The TTChung general-info
                // section starts here, with version 1.0.0.
                StringBuilder dt = new StringBuilder("");
                dt.Append("<?xml version='1.0' encoding='utf-8'?>");
                dt.Append("<HDon xmlns:ds='http://www.w3.org/2000/09/xmldsig#'>");
                dt.Append("<DLHDon id='data68'>");
                dt.Append("<TTChung>");
                dt.Append("<PBan>1.0.0</PBan>");
                dt.Append("<THDon>" + LoaiHoaDon + "</THDon>");
                dt.Append("<KHMSHDon>" + drHoaDon["MAU_SO"].ToString() + "</KHMSHDon>");
                dt.Append("<KHHDon>" + drHoaDon["KY_HIEU"].ToString() + "</KHHDon>");
                dt.Append("<SHDon>" + drHoaDon["SO_HOA_DON"].ToString() + "</SHDon>");

                DateTime ngayHoaDon;
                // Writes the date as yyyy-MM-dd. An empty TDLap is written when the stored value
                // is null or cannot be parsed.
                if (DateTime.TryParse(Common.CheckNullString(drHoaDon["NGAY_HOA_DON"]), out ngayHoaDon))
                {
                    dt.Append("<TDLap>" + ngayHoaDon.ToString("yyyy-MM-dd") + "</TDLap>");
                }
                else
                {
                    dt.Append("<TDLap></TDLap>");
                }

                // The raw status drives Tchat and the original-invoice reference block. It also
                // controls the IS_DIEU_CHINH multiplier in the tax summaries.
                int TT_THAY_THE_DIEU_CHINH = Common.CheckNullInt(drHoaDon["TRANG_THAI_DIEU_CHINH"]);
                // Tchat copies the status except that 6 is written as 7. For example, status 6
                // gives <Tchat>7</Tchat> and status 3 gives <Tchat>3</Tchat>.
                int Tchat = TT_THAY_THE_DIEU_CHINH;
                if (Tchat == 6)
                    Tchat = 7;
                dt.Append("<Tchat>" + Tchat.ToString() + "</Tchat>");

                // Only statuses 3 and 5 write the reference to the original invoice. That
                // reference covers its date, template, series and number from the *_GOC columns.
                if (TT_THAY_THE_DIEU_CHINH == 3 ||
                    TT_THAY_THE_DIEU_CHINH == 5)
                {
                    dt.Append("<HTHDBTThe>1</HTHDBTThe>");
                    DateTime ngayHoaDonGoc;
                    if (DateTime.TryParse(Common.CheckNullString(drHoaDon["NGAY_HOA_DON_GOC"]), out ngayHoaDonGoc))
                    {
                        dt.Append("<TDLHDBTThe>" + ngayHoaDonGoc.ToString("yyyy-MM-dd") + "</TDLHDBTThe>");
                    }
                    else
                    {
                        dt.Append("<TDLHDBTThe></TDLHDBTThe>");
                    }

                    dt.Append("<KHMSHDBTThe>" + drHoaDon["MAU_SO_GOC"].ToString() + "</KHMSHDBTThe>");
                    dt.Append("<KHHDBTThe>" + drHoaDon["KY_HIEU_GOC"].ToString() + "</KHHDBTThe>");
                    dt.Append("<SHDBTThe>" + drHoaDon["SO_HOA_DON_GOC"].ToString() + "</SHDBTThe>");
                }

                dt.Append("<DVTTe>" + drHoaDon["MA_NT"].ToString() + "</DVTTe>");
                // Exchange rate rounded to 2 places. For example, 23456.789 becomes 23456.79.
                dt.Append("<TGia>" + Math.Round(Common.CheckNullNumber(drHoaDon["TY_GIA"]), 2).ToString() + "</TGia>");

                // Section 1 (general info) extension node from the header configuration. The last
                // argument false marks header rather than item use.
                string xmlExtensionNode = CreateNoteExtension_TT68_HoaDon(
                    1,
                    MaLoaiHoaDon, TT_THAY_THE_DIEU_CHINH.ToString(), drHoaDon, dtConfig, dsExtension, drsHD, lstTruong_HoaDon, false);

                string ErrorParther = "";

                // The partner hook gets the same section number. Its output is appended after the
                // configuration output. Its error is recorded only when it returned nothing, and
                // building the XML continues either way. A later section's error overwrites an
                // earlier one.
                string xmlExtensionNodeParther = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dsHoadon, dsHoadonChiTiet, connection, 1, ref ErrorParther);

                if (!string.IsNullOrEmpty(xmlExtensionNodeParther))
                    xmlExtensionNode += xmlExtensionNodeParther;
                else if (!string.IsNullOrEmpty(ErrorParther))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = ErrorParther;
                }
                // The TTKhac wrapper is written only when either source produced something.
                if (!string.IsNullOrEmpty(xmlExtensionNode))
                    dt.Append("<TTKhac>" + xmlExtensionNode + "</TTKhac>");
                dt.Append("</TTChung>");

                //Noi dung hoa don
                dt.Append("<NDHDon>");

                //Nguoi Ban
                dt.Append("<NBan>");
                // Seller block. Names and addresses pass through ConvertXMLData, while the tax
                // code is written as stored.
                dt.Append("<Ten>" + Common.ConvertXMLData(drHoaDon["BEN_BAN_TEN_DV"].ToString()) + "</Ten>");
                dt.Append("<MST>" + drHoaDon["BEN_BAN_MA_DV"].ToString() + "</MST>");
                //lenh dieu dong cua so hdg,xk nb
                if (MaLoaiHoaDon == "05" || MaLoaiHoaDon == "06")
                    dt.Append("<LDDNBo>" + Common.ConvertXMLData(drHoaDon["LENH_DIEU_DONG_SO"].ToString()) + "</LDDNBo>");
                //dia chi nguoi ban
                dt.Append("<DChi>" + Common.ConvertXMLData(drHoaDon["BEN_BAN_DIA_CHI"].ToString()) + "</DChi>");
                // Types 05 and 06 also carry the transfer order number above and the carrier name
                // and vehicle here.
                if (MaLoaiHoaDon == "05" || MaLoaiHoaDon == "06")
                {
                    dt.Append("<TNVChuyen>" + Common.ConvertXMLData(drHoaDon["HO_TEN_NGUOI_VAN_CHUYEN"].ToString()) + "</TNVChuyen>");
                    dt.Append("<PTVChuyen>" + Common.ConvertXMLData(drHoaDon["MA_PHUONG_TIEN_VAN_CHUYEN"].ToString()) + "</PTVChuyen>");
                }

                // Section 2 extension point, placed inside NBan, with the same merging and error
                // handling as section 1.
                xmlExtensionNode = CreateNoteExtension_TT68_HoaDon(
                    2,
                    MaLoaiHoaDon, TT_THAY_THE_DIEU_CHINH.ToString(), drHoaDon, dtConfig, dsExtension, drsHD, lstTruong_HoaDon, false);

                ErrorParther = "";
                xmlExtensionNodeParther = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dsHoadon, dsHoadonChiTiet, connection, 2, ref ErrorParther);

                if (!string.IsNullOrEmpty(xmlExtensionNodeParther))
                    xmlExtensionNode += xmlExtensionNodeParther;
                else if (!string.IsNullOrEmpty(ErrorParther))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = ErrorParther;
                }
                if (!string.IsNullOrEmpty(xmlExtensionNode))
                    dt.Append("<TTKhac>" + xmlExtensionNode + "</TTKhac>");

                dt.Append("</NBan>");

                //Nguoi Mua
                dt.Append("<NMua>");

                // Uses the company name, and falls back to the individual buyer name when the
                // company name is empty.
                string BenMuaTen = Common.ConvertXMLData(drHoaDon["BEN_MUA_TEN_DV"].ToString());
                if (string.IsNullOrEmpty(BenMuaTen))
                    BenMuaTen = Common.ConvertXMLData(drHoaDon["BEN_MUA_HO_TEN"].ToString());


                dt.Append("<Ten>" + BenMuaTen + "</Ten>");
                // The buyer tax code element is left out entirely when the value is empty.
                if (!string.IsNullOrEmpty(drHoaDon["BEN_MUA_MA_DV"].ToString()))
                    dt.Append("<MST>" + drHoaDon["BEN_MUA_MA_DV"].ToString() + "</MST>");

                dt.Append("<DChi>" + Common.ConvertXMLData(drHoaDon["BEN_MUA_DIA_CHI"].ToString()) + "</DChi>");

                // Section 3 extension point, placed inside NMua.
                xmlExtensionNode = CreateNoteExtension_TT68_HoaDon(
                    3,
                    MaLoaiHoaDon, TT_THAY_THE_DIEU_CHINH.ToString(), drHoaDon, dtConfig, dsExtension, drsHD, lstTruong_HoaDon, false);

                ErrorParther = "";
                xmlExtensionNodeParther = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dsHoadon, dsHoadonChiTiet, connection, 3, ref ErrorParther);

                if (!string.IsNullOrEmpty(xmlExtensionNodeParther))
                    xmlExtensionNode += xmlExtensionNodeParther;
                else if (!string.IsNullOrEmpty(ErrorParther))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = ErrorParther;
                }

                if (!string.IsNullOrEmpty(xmlExtensionNode))
                    dt.Append("<TTKhac>" + xmlExtensionNode + "</TTKhac>");

                dt.Append("</NMua>");

                //Bang ke
                dt.Append("<DSHHDVu>");

                // Summary form, used only when the invoice flag is 1 and the caller allows it. One
                // item line replaces all the detail rows, with empty unit, quantity and price.
                if (isBangKe == 1 & isBangKe_ShowHangChung == true)
                {
                    dt.Append("<HHDVu>");
                    dt.Append("<TChat>1</TChat>");
                    dt.Append("<STT>1</STT>");
                    dt.Append("<Ten>" + Common.ConvertXMLData(drHoaDon["TEN_HANG_CHUNG"].ToString()) + "</Ten>");
                    dt.Append("<DVTinh/>");
                    dt.Append("<SLuong/>");
                    dt.Append("<DGia/>");
                    // Amount is the absolute value of goods total minus total discount, rounded to
                    // 4 places. For example, 1,000,000 - 50,000 gives 950000.
                    dt.Append("<ThTien>" + Math.Abs(Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_HANG"]) - Common.CheckNullNumber(drHoaDon["TONG_CHIET_KHAU"]), 4)).ToString() + "</ThTien>");
                    // Distinct VAT values across the items. A single rate is written as its label.
                    // Zero rows or mixed rates produce an empty TSuat.
                    DataTable dtThuKhac = dsHoadonChiTiet.Tables[0].DefaultView.ToTable(true, "VAT");
                    if (dtThuKhac.Rows.Count == 1)
                    {
                        // Label mapping: a non-negative value n gives "n%", -1 gives "KCT", -2
                        // gives "KKKNT", and any other negative value gives "KHAC".
                        int VAT = Common.CheckNullInt(dtThuKhac.Rows[0]["VAT"]);
                        string TSuat = "KHAC";
                        if (VAT >= 0)
                            TSuat = VAT + "%";
                        else if (VAT == -1)
                            TSuat = "KCT";
                        else if (VAT == -2)
                            TSuat = "KKKNT";

                        dt.Append("<TSuat>" + TSuat + "</TSuat>");
                    }
                    else
                    {
                        dt.AppendLine("<TSuat></TSuat>");
                    }
                    dt.Append("</HHDVu>");
                }
                else
                {
                    // Detail form: one HHDVu per item row, in the order the query returned them.
                    // STT is copied from the row.
                    foreach (DataRow row in dsHoadonChiTiet.Tables[0].Rows)
                    {
                        dt.Append("<HHDVu>");
                        dt.Append("<TChat>1</TChat>");
                        dt.Append("<STT>" + row["STT"].ToString() + "</STT>");

                        //Hang hoa dich vu
                        dt.Append("<Ten>" + Common.ConvertXMLData(row["TEN_HANG"].ToString()) + "</Ten>");
                        // The unit text stored on the item wins. The joined unit-table name is
                        // used only when the stored text is empty.
                        string DonViTinh = row["TEN_DVT"].ToString();
                        string DonViTinh2 = row["TEN_DVT2"].ToString();
                        if (string.IsNullOrEmpty(DonViTinh))
                            DonViTinh = DonViTinh2;
                        dt.Append("<DVTinh>" + Common.ConvertXMLData(DonViTinh) + "</DVTinh>");
                        dt.Append("<SLuong>" + Math.Round(Common.CheckNullNumber(row["SO_LUONG"]), 4).ToString() + "</SLuong>");
                        dt.Append("<DGia>" + Math.Round(Common.CheckNullNumber(row["DON_GIA"]), 4).ToString() + "</DGia>");

                        // Discount rate and amount are written only for types other than 05/06,
                        // and only when the discount amount is positive.
                        if (MaLoaiHoaDon != "05" && MaLoaiHoaDon != "06")
                        {
                            if (Common.CheckNullNumber(row["CHIET_KHAU_TIEN"]) > 0)
                            {
                                dt.Append("<TLCKhau>" + Math.Round(Common.CheckNullNumber(row["CHIET_KHAU_PHAN_TRAM"]), 4).ToString() + "</TLCKhau>");
                                dt.Append("<STCKhau>" + Math.Round(Common.CheckNullNumber(row["CHIET_KHAU_TIEN"]), 4).ToString() + "</STCKhau>");
                            }
                        }

                        // Line amount is THANH_TIEN plus CHIET_KHAU_TIEN, rounded to 4 places. For
                        // example, 900 + 100 gives 1000.
                        dt.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(row["THANH_TIEN"]) + Common.CheckNullNumber(row["CHIET_KHAU_TIEN"]), 4).ToString() + "</ThTien>");

                        // A per-line rate is written only for types 01 and 03.
                        if (MaLoaiHoaDon == "01" || MaLoaiHoaDon == "03")
                        {
                            string TSuat = "KHAC";
                            int VAT = Common.CheckNullInt(row["VAT"]);
                            int IS_GIAM_TRU_30 = Common.CheckNullInt(row["IS_GIAM_TRU_30"]);
                            if (VAT >= 0)
                            {
                                TSuat = VAT + "%";
                                // A positive IS_GIAM_TRU_30 scales the rate to (100 -
                                // IS_GIAM_TRU_30) * VAT / 100. For example, VAT 10 with 20 gives
                                // 800 / 100 = 8, written as "8%".
                                if (IS_GIAM_TRU_30 > 0)
                                {
                                    decimal ThueSuat = Convert.ToDecimal((100 - IS_GIAM_TRU_30) * VAT) / 100;
                                    if (ThueSuat == 8)
                                        TSuat = Common.CheckNullInt(ThueSuat) + "%";
                                    else
                                    {
                                        // Any other reduced rate is written as KHAC with a
                                        // two-digit integer part and a two-digit fraction. For
                                        // example, VAT 5 with 30 gives 3.5, which splits into "03"
                                        // and "5", pads to "50", and yields "KHAC:03.50%". VAT 10
                                        // with 30 gives 7, which has no dot and becomes
                                        // "KHAC:07.00%".
                                        int dotIndexNguyen = ThueSuat.ToString().IndexOf(".");
                                        string phanNguyen = "";
                                        string phanTP = "";
                                        if (dotIndexNguyen >= 0)
                                        {
                                            phanNguyen = "0" + ThueSuat.ToString().Substring(0, dotIndexNguyen);
                                            phanTP = ThueSuat.ToString().Substring(dotIndexNguyen + 1, ThueSuat.ToString().Length - dotIndexNguyen - 1);
                                            phanTP += phanTP.Length <= 1 ? "0" : "";
                                        }
                                        else
                                        {
                                            phanNguyen = "0" + ThueSuat.ToString();
                                            phanTP = "00";
                                        }
                                        TSuat = "KHAC:" + phanNguyen + "." + phanTP + "%";
                                    }
                                }
                            }
                            else if (VAT == -1)
                                TSuat = "KCT";
                            else if (VAT == -2)
                                TSuat = "KKKNT";
                            dt.Append("<TSuat>" + TSuat + "</TSuat>");
                        }

                        xmlExtensionNode = "";
                        // Per-item extension from the item configuration (dtConfigRieng), with the
                        // last argument true for item use. It replaces the previous item's text.
                        xmlExtensionNode = CreateNoteExtension_TT68_HoaDon(1,
                            MaLoaiHoaDon, TT_THAY_THE_DIEU_CHINH.ToString(), row, dtConfigRieng, dsExtension_HangHoa, drsHDHang, lstTruong_HoaDonHang, true);

                        // When isConfigRieng is false and item configuration exists, the extension
                        // row whose DHOADON_HANGID matches this item is turned into nodes. Only
                        // the first matching row is used. The length check guarantees
                        // dsExtension_HangHoa was loaded.
                        if (!isConfigRieng && drsHDHang.Length > 0)
                        {
                            DataRow[] drs = dsExtension_HangHoa.Tables[0].Select("DHOADON_HANGID=" + row["DHOADON_HANGID"].ToString());

                            if (drs.Length > 0)
                            {
                                string xmnlNode = CreateNodeExtension(drs.First(), lstTruong_HoaDonHang);
                                if (!string.IsNullOrEmpty(xmnlNode))
                                    xmlExtensionNode += xmnlNode;
                            }
                        }
                        ErrorParther = "";

                        // The partner hook receives the current item row, and its result and error
                        // are merged like the header hooks.
                        xmlExtensionNodeParther = GoodsAddXMLCustomize_TT68(
                            dHoadonId, dsHoadon, dsHoadonChiTiet, row, connection, ref ErrorParther);

                        if (!string.IsNullOrEmpty(xmlExtensionNodeParther))
                            xmlExtensionNode += xmlExtensionNodeParther;
                        else if (!string.IsNullOrEmpty(ErrorParther))
                        {
                            error = MsgLib.LoiXuatHoaDon;
                            error.Description = ErrorParther;
                        }

                        if (!string.IsNullOrEmpty(xmlExtensionNode))
                            dt.Append("<TTKhac>" + xmlExtensionNode + "</TTKhac>");

                        dt.Append("</HHDVu>");
                    }
                }
                dt.Append("</DSHHDVu>");

                // Types 05 and 06 get no totals block. The document goes straight from the item
                // list to the end of NDHDon.
                if (MaLoaiHoaDon != "05" && MaLoaiHoaDon != "06")
                {
                    // Multiplier fixed at 1, so every amount it scales equals the stored or summed
                    // value.
                    int TenGuiApSo = 1;
                    dt.Append("<TToan>");

                    // The per-rate summary is built only for types 01 and 03. Each rate group
                    // appears only if at least one item line has that VAT value.
                    if (MaLoaiHoaDon == "01" || MaLoaiHoaDon == "03")
                    {
                        dt.Append("<THTTLTSuat>");

                        // Special groups -2, -1 and 0 take their amounts from the matching header
                        // total columns and always have tax 0.
                        DataRow[] dataRow = dsHoadonChiTiet.Tables[0].Select("VAT=-2");
                        if (dataRow.Length > 0)
                        {
                            // Hang khong khai thue
                            dt.Append("<LTSuat><TSuat>KKKNT</TSuat>");
                            dt.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE"]), 4).ToString() + "</ThTien>");
                            dt.Append("<TThue>0</TThue>");
                            dt.Append("</LTSuat>");
                        }
                        dataRow = dsHoadonChiTiet.Tables[0].Select("VAT=-1");
                        if (dataRow.Length > 0)
                        {
                            dt.Append("<LTSuat><TSuat>KCT</TSuat>");
                            dt.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_HANG_KHONG_CHIU_THUE"]), 4).ToString() + "</ThTien>");
                            dt.Append("<TThue>0</TThue>");
                            dt.Append("</LTSuat>");
                        }
                        dataRow = dsHoadonChiTiet.Tables[0].Select("VAT=0");
                        if (dataRow.Length > 0)
                        {
                            dt.Append("<LTSuat><TSuat>0%</TSuat>");
                            dt.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_HANG_0"]), 4).ToString() + "</ThTien>");
                            dt.Append("<TThue>0</TThue>");
                            dt.Append("</LTSuat>");
                        }

                        // These are the reduced lines, with IS_GIAM_TRU_30 above 0. With none, 5%
                        // and 10% come straight from the header totals.
                        DataRow[] drGiamThue = dsHoadonChiTiet.Tables[0].Select("IS_GIAM_TRU_30>0");
                        if (drGiamThue.Length == 0)
                        {
                            dataRow = dsHoadonChiTiet.Tables[0].Select("VAT=5");
                            if (dataRow.Length > 0)
                            {
                                dt.Append("<LTSuat><TSuat>5%</TSuat>");
                                dt.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_HANG_5"]) * TenGuiApSo, 6).ToString() + "</ThTien>");
                                dt.Append("<TThue>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_THUE_5"]) * TenGuiApSo, 6).ToString() + "</TThue>");
                                dt.Append("</LTSuat>");
                                //Add item có thuế 5%
                            }

                            dataRow = dsHoadonChiTiet.Tables[0].Select("VAT=10");
                            if (dataRow.Length > 0)
                            {
                                dt.Append("<LTSuat><TSuat>10%</TSuat>");
                                dt.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_HANG_10"]) * TenGuiApSo, 6).ToString() + "</ThTien>");
                                dt.Append("<TThue>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_THUE_10"]) * TenGuiApSo, 6).ToString() + "</TThue>");
                                dt.Append("</LTSuat>");
                                //Add item có thuế 10%
                            }
                        }
                        else
                        {
                            // With reduced lines present, the plain 5% group uses header totals
                            // only if no 5% line is reduced. Otherwise it sums the un-reduced 5%
                            // lines (0 or null) itself, so the reduced lines are not counted
                            // twice.
                            dataRow = dsHoadonChiTiet.Tables[0].Select("VAT=5");
                            if (dataRow.Length > 0)
                            {
                                dataRow = dsHoadonChiTiet.Tables[0].Select("VAT=5 and IS_GIAM_TRU_30>0");
                                if (dataRow.Length == 0)
                                {
                                    dt.Append("<LTSuat><TSuat>5%</TSuat>");
                                    dt.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_HANG_5"]) * TenGuiApSo, 6).ToString() + "</ThTien>");
                                    dt.Append("<TThue>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_THUE_5"]) * TenGuiApSo, 6).ToString() + "</TThue>");
                                    dt.Append("</LTSuat>");
                                }
                                else
                                {
                                    dataRow = dsHoadonChiTiet.Tables[0].Select("VAT=5 and (IS_GIAM_TRU_30=0 or IS_GIAM_TRU_30 is null)");
                                    if (dataRow.Length > 0)
                                    {
                                        decimal ThTien = 0;
                                        decimal TThue = 0;
                                        for (int z = 0; z < dataRow.Length; z++)
                                        {
                                            // For status 5, a non-zero IS_DIEU_CHINH on a line
                                            // multiplies its amounts. For example, -1 turns
                                            // THANH_TIEN 100 and VAT_TIEN 5 into -100 and -5 in
                                            // the sums. Other statuses always use 1.
                                            int dieuChinh = 1;
                                            if (TT_THAY_THE_DIEU_CHINH == 5 && Common.CheckNullInt(dataRow[z]["IS_DIEU_CHINH"]) != 0)
                                                dieuChinh = Common.CheckNullInt(dataRow[z]["IS_DIEU_CHINH"]);
                                            TThue += Common.CheckNullNumberD(dataRow[z]["VAT_TIEN"]) * dieuChinh;
                                            ThTien += Common.CheckNullNumberD(dataRow[z]["THANH_TIEN"]) * dieuChinh;
                                        }
                                        dt.Append("<LTSuat><TSuat>5%</TSuat>");
                                        dt.Append("<ThTien>" + Math.Round(ThTien * TenGuiApSo, 6).ToString() + "</ThTien>");
                                        dt.Append("<TThue>" + Math.Round(TThue * TenGuiApSo, 6).ToString() + "</TThue>");
                                        dt.Append("</LTSuat>");
                                    }
                                }
                            }
                            // The same split is applied to the 10% lines.
                            dataRow = dsHoadonChiTiet.Tables[0].Select("VAT=10");
                            if (dataRow.Length > 0)
                            {
                                dataRow = dsHoadonChiTiet.Tables[0].Select("VAT=10 and IS_GIAM_TRU_30>0");
                                if (dataRow.Length == 0)
                                {
                                    dt.Append("<LTSuat><TSuat>10%</TSuat>");
                                    dt.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_HANG_10"]) * TenGuiApSo, 6).ToString() + "</ThTien>");
                                    dt.Append("<TThue>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_THUE_10"]) * TenGuiApSo, 6).ToString() + "</TThue>");
                                    dt.Append("</LTSuat>");
                                }
                                else
                                {
                                    dataRow = dsHoadonChiTiet.Tables[0].Select("VAT=10 and (IS_GIAM_TRU_30=0 or IS_GIAM_TRU_30 is null)");
                                    if (dataRow.Length > 0)
                                    {
                                        decimal ThTien = 0;
                                        decimal TThue = 0;
                                        for (int z = 0; z < dataRow.Length; z++)
                                        {
                                            int dieuChinh = 1;
                                            if (TT_THAY_THE_DIEU_CHINH == 5 && Common.CheckNullInt(dataRow[z]["IS_DIEU_CHINH"]) != 0)
                                                dieuChinh = Common.CheckNullInt(dataRow[z]["IS_DIEU_CHINH"]);
                                            TThue += Common.CheckNullNumberD(dataRow[z]["VAT_TIEN"]) * dieuChinh;
                                            ThTien += Common.CheckNullNumberD(dataRow[z]["THANH_TIEN"]) * dieuChinh;

                                        }
                                        dt.Append("<LTSuat><TSuat>10%</TSuat>");
                                        dt.Append("<ThTien>" + Math.Round(ThTien * TenGuiApSo, 6).ToString() + "</ThTien>");
                                        dt.Append("<TThue>" + Math.Round(TThue * TenGuiApSo, 6).ToString() + "</TThue>");
                                        dt.Append("</LTSuat>");
                                    }
                                }
                            }

                            // Giam thue - Trinh bay 1 block
                            int ThueSuatGiamTru = Common.CheckNullInt(drGiamThue[0]["IS_GIAM_TRU_30"]);
                            // When every line is reduced, one group is written using the first
                            // reduced line's VAT. Its amounts come from the 10% header totals if
                            // the reduced rate is above 5, and from the 5% totals otherwise. For
                            // example, VAT 10 with 20 gives 8, which uses the _10 columns.
                            if (drGiamThue.Length == dsHoadonChiTiet.Tables[0].Rows.Count)
                            {
                                decimal ThueSuatGoc = Common.CheckNullInt(drGiamThue[0]["VAT"]);
                                decimal ThueSuat = Convert.ToDecimal((decimal)(100 - ThueSuatGiamTru) * ThueSuatGoc) / 100;
                                string TSuat = "";
                                // Here the "%" is added later when the element is written, so the
                                // labels come out as "8%" or "KHAC:0x.yy%".
                                if (ThueSuat == 8)
                                    TSuat = Common.CheckNullInt(ThueSuat) + "";
                                else
                                {
                                    int dotIndexNguyen = ThueSuat.ToString().IndexOf(".");
                                    string phanNguyen = "";
                                    string phanTP = "";
                                    if (dotIndexNguyen >= 0)
                                    {
                                        phanNguyen = "0" + ThueSuat.ToString().Substring(0, dotIndexNguyen);
                                        phanTP = ThueSuat.ToString().Substring(dotIndexNguyen + 1, ThueSuat.ToString().Length - dotIndexNguyen - 1);
                                        phanTP += phanTP.Length <= 1 ? "0" : "";
                                    }
                                    else
                                    {
                                        phanNguyen = "0" + ThueSuat.ToString();
                                        phanTP = "00";
                                    }
                                    TSuat = "KHAC:" + phanNguyen + "." + phanTP;
                                }
                                dt.Append("<LTSuat><TSuat>" + TSuat + "%</TSuat>");


                                if (ThueSuat > 5)
                                {
                                    dt.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_HANG_10"]) * TenGuiApSo, 6).ToString() + "</ThTien>");
                                    dt.Append("<TThue>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_THUE_10"]) * TenGuiApSo, 6).ToString() + "</TThue>");
                                }
                                else
                                {
                                    dt.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_HANG_5"]) * TenGuiApSo, 6).ToString() + "</ThTien>");
                                    dt.Append("<TThue>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_THUE_5"]) * TenGuiApSo, 6).ToString() + "</TThue>");
                                }

                                dt.Append("</LTSuat>");
                            }
                            else
                            {
                                // Otherwise, each distinct VAT value is checked for lines carrying
                                // that same reduction. Matching lines are summed with the
                                // IS_DIEU_CHINH rule and labelled with the reduced rate, formatted
                                // as in the per-line code.
                                DataTable dt1 = dsHoadonChiTiet.Tables[0].DefaultView.ToTable(true, "VAT");

                                for (int y = 0; y < dt1.Rows.Count; y++)
                                {
                                    int ThueSuat = Common.CheckNullInt(dt1.Rows[y]["VAT"]);
                                    DataRow[] drVAT = dsHoadonChiTiet.Tables[0].Select("VAT=" + ThueSuat + " AND IS_GIAM_TRU_30=" + ThueSuatGiamTru);

                                    if (drVAT.Length > 0)
                                    {
                                        string TSuat = "";
                                        decimal TThue = 0;
                                        decimal ThTien = 0;

                                        for (int z = 0; z < drVAT.Length; z++)
                                        {
                                            int dieuChinh = 1;
                                            if (TT_THAY_THE_DIEU_CHINH == 5 && Common.CheckNullInt(drVAT[z]["IS_DIEU_CHINH"]) != 0)
                                                dieuChinh = Common.CheckNullInt(drVAT[z]["IS_DIEU_CHINH"]);
                                            TThue += Common.CheckNullNumberD(drVAT[z]["VAT_TIEN"]) * dieuChinh;
                                            ThTien += Common.CheckNullNumberD(drVAT[z]["THANH_TIEN"]) * dieuChinh;
                                        }

                                        decimal ThueSuatGiam1 = Convert.ToDecimal((100 - ThueSuatGiamTru) * ThueSuat) / 100;
                                        if (ThueSuatGiam1 == 8)
                                            TSuat = Common.CheckNullInt(ThueSuatGiam1).ToString();
                                        else
                                        {
                                            int dotIndexNguyen = ThueSuatGiam1.ToString().IndexOf(".");
                                            string phanNguyen = "";
                                            string phanTP = "";
                                            if (dotIndexNguyen >= 0)
                                            {
                                                phanNguyen = "0" + ThueSuatGiam1.ToString().Substring(0, dotIndexNguyen);
                                                phanTP = ThueSuatGiam1.ToString().Substring(dotIndexNguyen + 1, ThueSuatGiam1.ToString().Length - dotIndexNguyen - 1);
                                                phanTP += phanTP.Length <= 1 ? "0" : "";
                                            }
                                            else
                                            {
                                                phanNguyen = "0" + ThueSuatGiam1.ToString();
                                                phanTP = "00";
                                            }
                                            TSuat = "KHAC:" + phanNguyen + "." + phanTP;
                                        }

                                        dt.Append("<LTSuat><TSuat>" + TSuat + "%</TSuat>");
                                        dt.Append("<ThTien>" + Math.Round(ThTien * TenGuiApSo, 6).ToString() + "</ThTien>");
                                        dt.Append("<TThue>" + Math.Round(TThue * TenGuiApSo, 6).ToString() + "</TThue>");
                                        dt.Append("</LTSuat>");
                                    }
                                }
                            }
                        }
                        dt.Append("</THTTLTSuat>");

                        // Pre-tax and tax totals come from the header, rounded to 4 places.
                        dt.Append("<TgTCThue>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_HANG"]), 4).ToString() + "</TgTCThue>");
                        dt.Append("<TgTThue>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_THUE"]), 4).ToString() + "</TgTThue>");
                    }
                    else if (MaLoaiHoaDon == "02" || MaLoaiHoaDon == "04")
                        dt.Append("<TgTHHDVu>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_TIEN_HANG"]), 4).ToString() + "</TgTHHDVu>");

                    // A fee list with one "Phí khác" entry is written only when the other-fee
                    // total is positive.
                    if (Common.CheckNullNumber(drHoaDon["TONG_PHI_KHAC"]) > 0)
                    {
                        dt.Append("<DSLPhi>");
                        dt.Append("<LPhi>");
                        dt.Append("<TLPhi>Phí khác</TLPhi>");
                        dt.Append("<TPhi>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_PHI_KHAC"]), 4).ToString() + "</TPhi>");
                        dt.Append("</LPhi>");
                        dt.Append("</DSLPhi>");
                    }

                    // Total discount is written only when positive.
                    if (Common.CheckNullNumber(drHoaDon["TONG_CHIET_KHAU"]) > 0)
                        dt.Append("<TTCKTMai>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_CHIET_KHAU"]), 4).ToString() + "</TTCKTMai>");

                    // Payment total in figures, and the stored amount in words copied as text.
                    dt.Append("<TgTTTBSo>" + Math.Round(Common.CheckNullNumber(drHoaDon["TONG_THANH_TOAN"]), 4).ToString() + "</TgTTTBSo>");
                    dt.Append("<TgTTTBChu>" + drHoaDon["TONG_THANH_TOAN_BANG_CHU"].ToString() + "</TgTTTBChu>");

                    // Thong tin khac: Hinh thuc TT
                    dt.Append("<TTKhac>");
                    dt.Append("<TTin><TTruong>Hình thức TT</TTruong><KDLieu>string</KDLieu><DLieu>" + tenHinhThucTT + "</DLieu></TTin>");

                    string ValuesBangChuNT = Common.CheckNullString(drHoaDon["TONG_THANH_TOAN_BANG_CHU_NT"].ToString());

                    if (!string.IsNullOrEmpty(ValuesBangChuNT))
                    {
                        dt.Append("<TTin><TTruong>Tong TT bang chu NT</TTruong><KDLieu>string</KDLieu><DLieu>" + ValuesBangChuNT + "</DLieu></TTin>");
                    }

                    dt.Append("<TTin><TTruong>Hình thức TT</TTruong><KDLieu>string</KDLieu><DLieu>" + tenHinhThucTT + "</DLieu></TTin>");

                    // Section 4 output is appended directly, without its own TTKhac, because it
                    // already sits inside the TTKhac opened above.
                    xmlExtensionNode = CreateNoteExtension_TT68_HoaDon(
                        4,
                        MaLoaiHoaDon, TT_THAY_THE_DIEU_CHINH.ToString(), drHoaDon, dtConfig, dsExtension, drsHD, lstTruong_HoaDon, false);
                    if (!string.IsNullOrEmpty(xmlExtensionNode))
                        dt.Append(xmlExtensionNode);

                    ErrorParther = "";

                    xmlExtensionNodeParther = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dsHoadon, dsHoadonChiTiet, connection, 4, ref ErrorParther);

                    if (!string.IsNullOrEmpty(xmlExtensionNodeParther))
                        dt.Append(xmlExtensionNodeParther);
                    else if (!string.IsNullOrEmpty(ErrorParther))
                    {
                        error = MsgLib.LoiXuatHoaDon;
                        error.Description = ErrorParther;
                    }

                    dt.Append("</TTKhac>");
                    dt.Append("</TToan>");
                }
                dt.Append("</NDHDon>");

                // The QR element is written only when the invoice has a QR value.
                if (!string.IsNullOrEmpty(drHoaDon["MA_QR_CODE"].ToString()))
                {
                    dt.Append("<DLQRCode>" + drHoaDon["MA_QR_CODE"].ToString() + "</DLQRCode>");
                }
                //End noi dung hoa don
                string RepresentationType = "HD";
                // "BK" follows the invoice flag alone, so it is set even when the caller disabled
                // the summary line and detail rows were written.
                if (isBangKe == 1)
                    RepresentationType = "BK";
                // Final other-info block after NDHDon, holding the TNCN place, the lookup link,
                // the display type and the section 5 extensions.
                dt.Append("<TTKhac>");

                // Vi tri xuat thong bao TNCN
                if (!string.IsNullOrEmpty(TncnDiaDiem))
                {
                    dt.Append("<TTin><TTruong>Dia diem xuat CTTNCN</TTruong><KDLieu>string</KDLieu><DLieu>" + TncnDiaDiem + "</DLieu></TTin>");
                }

                //Link tra cuu
                if (!string.IsNullOrEmpty(glbUrlWebTraCuu))
                {
                    dt.Append("<TTin><TTruong>Link tra cứu</TTruong><KDLieu>string</KDLieu><DLieu>" + glbUrlWebTraCuu + "</DLieu></TTin>");
                }

                // LoaiHienThi trên CTS
                dt.Append("<TTin><TTruong>Loại hiển thị</TTruong><KDLieu>string</KDLieu><DLieu>" + RepresentationType + "</DLieu></TTin>");

                // Section 5 header configuration output, appended directly inside this TTKhac.
                xmlExtensionNode = CreateNoteExtension_TT68_HoaDon(5, MaLoaiHoaDon, TT_THAY_THE_DIEU_CHINH.ToString(), drHoaDon, dtConfig, dsExtension, drsHD, lstTruong_HoaDon, false);

                if (!string.IsNullOrEmpty(xmlExtensionNode)) dt.Append(xmlExtensionNode);
                // When isConfigChung is false and header configuration exists, nodes are built
                // from the invoice's extension table. The length check guarantees dsExtension was
                // loaded.
                if (!isConfigChung && drsHD.Length > 0)
                {
                    string xmlnode = CreateNodeExtension_TT68(dsExtension, lstTruong_HoaDon);
                    if (!string.IsNullOrEmpty(xmlnode)) dt.Append(xmlnode);
                }

                ErrorParther = "";

                // Last partner hook, section 5, merged the same way as section 4.
                xmlExtensionNodeParther = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dsHoadon, dsHoadonChiTiet, connection, 5, ref ErrorParther);

                if (!string.IsNullOrEmpty(xmlExtensionNodeParther))
                    dt.Append(xmlExtensionNodeParther);
                else if (!string.IsNullOrEmpty(ErrorParther))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = ErrorParther;
                }

                dt.Append("</TTKhac>");
                dt.Append("</DLHDon>");
                dt.Append("</HDon>");
                // Closes DLHDon and HDon and returns the text. Partner errors recorded above do
                // not stop the XML from being returned.
                return dt.ToString();
            }
            catch (Exception ex)
            { // Neu xay ra loi
                // Any exception sets the export error with the exception message. The partly built
                // XML is discarded.
                error = MsgLib.LoiXuatHoaDon;
                error.Description = ex.Message;
                return "";
            }
            finally
            {
                // Runs on success and on failure alike. It closes the caller's connection and puts
                // the saved culture back on the thread.
                connection.Close();
                Thread.CurrentThread.CurrentCulture = oldculture;
            }
        }
    }
}
