/*
 * Builds the XML text of one electronic invoice from its database rows: it reads the invoice
 * header, its goods lines, the seller's SYSPARA settings and, when enabled, the seller's
 * extension-field setup and values. It then appends the HDon/DLHDon tree in a fixed order: general
 * info, seller, buyer, goods list, totals and a closing invoice-level TTKhac block. Each block's
 * TTKhac is filled from configured notes and from customization hooks. The thread culture is
 * switched to en-US for the whole run and restored afterwards. The connection is closed on every
 * exit. Failures are reported through the ref error, and any exception returns an empty string.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.Globalization;
using System.Threading;
namespace HoaDonBangKeToXML_V2
{
    public static partial class HoadonExtensionBusiness
    {
        /// <summary>
        /// Returns the invoice XML, or "" when an exception occurs. Failures in a customization
        /// hook only set error; the XML is still built and returned. Each later failing hook
        /// replaces the error set by an earlier one, so only the last description survives.
        /// isBangKe_ShowHangChung lets a bang-ke invoice list its real lines instead of one summary
        /// line. glbIsSuDungHoaDonExtension must be 1 for extension fields to be loaded. A
        /// non-empty glbUrlWebTraCuu takes precedence over the lookup URL stored in SYSPARA.
        /// </summary>
        public static string CreateHDDTXML_TT32_KhuyenNghi(decimal dHoadonId, ref MsgError error, SqlConnection connection, string glbUrlWebTraCuu, bool isBangKe_ShowHangChung = true, int glbIsSuDungHoaDonExtension = 0)
        {
            // Saved so the finally block can restore the caller's culture even when an exception
            // is thrown.
            CultureInfo cInfoOld = Thread.CurrentThread.CurrentCulture;
            // Under en-US, every rounded number appended below prints with "." as the decimal
            // separator, whatever the thread's culture was. For example, 1234.5 is written as
            // "1234.5" and not "1234,5".
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            DataSet dsHoadon = null;
            DataSet dsHangHoa = null;
            DataSet dsTEReference = null;
            DataSet dsTruongMoRong_HDON = null;
            DataSet dsTruongMoRong_HDON_Hang = null;
            DataSet dsSysPara = null;
            string error_Extension = string.Empty;
            try
            {
                // A caller may pass either an open or a closed connection. The finally block
                // closes it in both cases, so the caller must not expect it to stay open.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                string sql = "";
                // lay thong tin hoa don
                sql = string.Format("SELECT a.*,b.TEN_LOAI_HOA_DON,c.TEN_HINHTHUCTT,dv.EMAIL FROM DHOADON a "
                    + "left join SDONVI dv on a.BEN_BAN_MA_DV = dv.MA_DV "
                    + " left join SLOAI_HOA_DON b on a.MA_LOAI_HOA_DON=b.MA_LOAI_HOA_DON "
                    + " left join SHINHTHUCTT c on a.HINH_THUC_TT =c.MA_HINHTHUCTT WHERE DHOADONID = {0}", dHoadonId);
                // If no DHOADON row has this id, the Rows[0] access below throws. The catch block
                // then turns that into an empty result with error set.
                dsHoadon = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                // The invoice type code chooses almost every branch below: "07" adds extra data,
                // "05"/"06" swap in transport fields, "01"/"03" emit tax rates, and "02"/"04" put
                // the goods total into a note.
                string MA_LOAI_HOA_DON = dsHoadon.Tables[0].Rows[0]["MA_LOAI_HOA_DON"].ToString();
                // Type "07" re-reads the header with DHOADON_TNCN columns joined in. This query
                // joins the payment-method name on a.MA_HINHTHUCTT, whereas the first query uses
                // HINH_THUC_TT.
                if (MA_LOAI_HOA_DON == "07")
                {
                    sql = string.Format("SELECT a.*,b.TEN_LOAI_HOA_DON,c.TEN_HINHTHUCTT,d.*,dv.EMAIL FROM DHOADON a "
                        + "left join SDONVI dv on a.BEN_BAN_MA_DV = dv.MA_DV "
                        +" left join SLOAI_HOA_DON b on a.MA_LOAI_HOA_DON=b.MA_LOAI_HOA_DON "
                        + " left join SHINHTHUCTT c on a.MA_HINHTHUCTT =c.MA_HINHTHUCTT "
                        +" left join DHOADON_TNCN d on a.DHOADONID =d.DHOADONID "
                        + " WHERE a.DHOADONID = {0}", dHoadonId);
                    dsHoadon = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                }
                // Header row used for every value written below; after a type "07" re-query it
                // comes from the replacement dataset.
                DataRow drDsHoadon = dsHoadon.Tables[0].Rows[0];
                // A value of 1 marks a bang-ke invoice. It decides both the summary-line branch of
                // the goods list and the "BK"/"HD" display-type note at the end.
                double isBangKe = Common.CheckNullNumber(dsHoadon.Tables[0].Rows[0]["THONG_BAO_BANG_KE"]);
                // lay thong tin hang chung
                sql = string.Format("SELECT h.*, s.TEN_DVT As TEN_DVT2 FROM DHOADON_HANG h "
                    + " LEFT JOIN SDVT s ON h.MA_DVT=s.MA_DVT"
                    + " WHERE DHOADONID={0}", dHoadonId);
                // All goods lines of the invoice. TEN_DVT2 is the unit name from SDVT, used as the
                // fallback when the line's own TEN_DVT is empty.
                dsHangHoa = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                //Lấy Tham Chiếu cấu hình
                string glbDiaDiemXuatHD = "";
                // Reads at most two kinds of settings for the selling unit: the lookup URL and the
                // place used for type "07" invoices.
                sql = "SELECT A.ECUSSTRING,A.CODE FROM SYSPARA "
                           + " A  WHERE A.MA_DV = @MA_DV"
                           + " AND (A.CODE='URL_WEB_TRA_CUU' OR A.CODE='TncnDiaDiem' )";
                dsSysPara = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql,
                    new SqlParameter("@MA_DV", Common.CheckNullString(dsHoadon.Tables[0].Rows[0]["BEN_BAN_MA_DV"])));
                // When several rows share a CODE, the last matching row wins for the place
                // setting. The URL is overwritten on each matching row, because glbUrlWebTraCuu is
                // checked before every assignment.
                foreach (DataRow rowSysPara in dsSysPara.Tables[0].Rows)
                {
                    // The SYSPARA URL is used only when the caller passed none.
                    if (Common.CheckNullString(rowSysPara["CODE"]) == "URL_WEB_TRA_CUU" && string.IsNullOrEmpty(glbUrlWebTraCuu))
                    {
                        glbUrlWebTraCuu = Common.CheckNullString(rowSysPara["ECUSSTRING"]);
                    }
                    else if (Common.CheckNullString(rowSysPara["CODE"]) == "TncnDiaDiem" && MA_LOAI_HOA_DON=="07")
                    {
                        // Written near the end of the document as the "Dia diem xuat CTTNCN" note,
                        // and only when it is non-empty.
                        glbDiaDiemXuatHD = Common.CheckNullString(rowSysPara["ECUSSTRING"]);
                    }
                }
                // Payment-method text: the joined name if present, otherwise the raw HINH_THUC_TT
                // code. It becomes the THTTTKhac free text and the "HH TT" note.
                string gia_tri_chon = dsHoadon.Tables[0].Rows[0]["TEN_HINHTHUCTT"].ToString();
                if (string.IsNullOrEmpty(gia_tri_chon))
                    gia_tri_chon = dsHoadon.Tables[0].Rows[0]["HINH_THUC_TT"].ToString();
                // Stays empty when extensions are off, because the fallback query below takes no
                // parameters.
                SqlParameter[] morongParams = new SqlParameter[0];
                if (glbIsSuDungHoaDonExtension == 1)
                {// khi khach hang su dung he thong mo rong

                    sql = "Select * from DCAUHINH_MORONG where   MA_DV = @MA_DV";
                    morongParams = new SqlParameter[] { new SqlParameter("@MA_DV", Common.CheckNullString(dsHoadon.Tables[0].Rows[0]["BEN_BAN_MA_DV"])) };

                }
                else
                {
                    // The always-false predicate returns an empty table with the DCAUHINH_MORONG
                    // columns. The Select filters below can then still run and simply yield no
                    // rows, which leaves every extension branch switched off.
                    sql = string.Format("Select * from DCAUHINH_MORONG where 1 =0");
                }
                dsTEReference = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql, morongParams);
                // Extension setup rows for header fields (DHOADON) and line fields (DHOADON_HANG).
                // Only the first row of each kind is used.
                DataRow[] drTruongMoRong_HDON = dsTEReference.Tables[0].Select("BANG_DU_LIEU='DHOADON'");
                DataRow[] drTruongMoRong_HDON_Hang = dsTEReference.Tables[0].Select("BANG_DU_LIEU='DHOADON_HANG'");
                List<TruongMoRong> drColListActive_HDON = new List<TruongMoRong>();
                List<TruongMoRong> drColListActive_Hang = new List<TruongMoRong>();
                // Extension values are fetched only when setup exists. Otherwise the dataset stays
                // null, and the later uses are guarded by the same Length check.
                if (drTruongMoRong_HDON.Length > 0)
                {
                    // Turns the setup row into the list of active extension columns, which is
                    // later passed to the note and node builders.
                    drColListActive_HDON = GetColumnActive(drTruongMoRong_HDON[0]);
                    sql = string.Format("SELECT * FROM DHOADON_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    dsTruongMoRong_HDON = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);

                }

                // Same lookup for line-level extension values, which are matched to lines later by
                // DHOADON_HANGID.
                if (drTruongMoRong_HDON_Hang.Length > 0)
                {
                    drColListActive_Hang = GetColumnActive(drTruongMoRong_HDON_Hang[0]);
                    sql = string.Format("SELECT * FROM DHOADON_HANG_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    dsTruongMoRong_HDON_Hang = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                }

                // When the invoice type has no name, the VAT invoice title is used as the default
                // THDon text.
                string ten_loai_hoadon = drDsHoadon["TEN_LOAI_HOA_DON"].ToString();
                if (string.IsNullOrEmpty(ten_loai_hoadon))
                    ten_loai_hoadon = "Hóa đơn giá trị gia tăng";
                DataTable dt_GetTableConfigXML = null;
                DataTable dt_GetTableConfigXML_Hang = null;
                bool is_GetTableConfigXML_HD = true;
                bool is_GetTableConfigXML_Hang = true;
                // Fills the header and line config tables and the two flags by reference for this
                // selling unit. When a flag comes back false, the matching extension values are
                // also written directly as XML nodes further down.
                Common.GetTableConfigXML_32KhuyenNghi(connection, drDsHoadon["BEN_BAN_MA_DV"].ToString()
                    , ref dt_GetTableConfigXML, ref dt_GetTableConfigXML_Hang, ref is_GetTableConfigXML_HD
                    , ref is_GetTableConfigXML_Hang);
                // Every element is built by string concatenation. Text values go through
                // ConvertXMLData, while numbers, dates and fixed codes are appended as they are.
                var objXmlHDon = new System.Text.StringBuilder("");
                objXmlHDon.Append("<?xml version='1.0' encoding='utf-8'?>");
                objXmlHDon.Append("<HDon xmlns:ds='http://www.w3.org/2000/09/xmldsig#'>");
                objXmlHDon.Append("<DLHDon id='data92'>");
                objXmlHDon.Append("<TTChung>");
                objXmlHDon.Append("<PBan>1.1.0</PBan>");
                objXmlHDon.Append("<THDon>" + Common.ConvertXMLData(ten_loai_hoadon) + "</THDon>");
                objXmlHDon.Append("<KHMSHDon>" + Common.ConvertXMLData(drDsHoadon["MAU_SO"].ToString()) + "</KHMSHDon>");
                objXmlHDon.Append("<KHHDon>" + Common.ConvertXMLData(drDsHoadon["KY_HIEU"].ToString()) + "</KHHDon>");
                objXmlHDon.Append("<SHDon>" + Common.ConvertXMLData(drDsHoadon["SO_HOA_DON"].ToString()) + "</SHDon>");
                // A DBNull date converts to "", so a missing date produces an empty NLap element
                // rather than a conversion error.
                if (drDsHoadon["NGAY_HOA_DON"].ToString() != "")
                    objXmlHDon.Append("<NLap>" + Convert.ToDateTime(drDsHoadon["NGAY_HOA_DON"]).ToString("yyyy-MM-dd") + "</NLap>");
                else
                    objXmlHDon.Append("<NLap></NLap>");
                objXmlHDon.Append("<DVTTe>" + drDsHoadon["MA_NT"].ToString() + "</DVTTe>");
                // The exchange rate is rounded to 2 decimals; amounts elsewhere use 4.
                objXmlHDon.Append("<TGia>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TY_GIA"]), 2).ToString() + "</TGia>");
                objXmlHDon.Append("<TTNCC>0101300842</TTNCC>");
                // DDTCuu is omitted entirely when no URL came from either the caller or SYSPARA.
                if (!string.IsNullOrEmpty(glbUrlWebTraCuu))
                {
                    objXmlHDon.Append("<DDTCuu>" + Common.ConvertXMLData(glbUrlWebTraCuu) + "</DDTCuu>");
                }
                objXmlHDon.Append("<MTCuu>" + Common.ConvertXMLData(drDsHoadon["MA_NHAN_HOA_DON"].ToString()) + "</MTCuu>");

                // Invoice types "05" and "06" carry no payment-method element at all.
                if (MA_LOAI_HOA_DON != "05" && MA_LOAI_HOA_DON != "06")
                {
                    // A non-empty code goes into HTTToan. Otherwise the payment method is sent as
                    // free text in THTTTKhac.
                    string glb_HTTT = Common.GetHinhThucThanhToan(drDsHoadon);
                    if (glb_HTTT != "")
                        objXmlHDon.Append("<HTTToan>" + glb_HTTT + "</HTTToan>");
                    else
                        objXmlHDon.Append("<THTTTKhac>" + Common.ConvertXMLData(gia_tri_chon) + "</THTTTKhac>");
                }
                // Adjustment status of the invoice. Values 3 and 5 add the related-invoice block;
                // values 5 and 9 turn on the increase/decrease markers for lines and totals.
                int TRANG_THAI_DIEU_CHINH = Common.CheckNullInt(drDsHoadon["TRANG_THAI_DIEU_CHINH"]);
                string noteExtension="";
                // thong bao KHAC : hoa don goc , ... truyen tong quan cua hoa don dieu chinh
                if (TRANG_THAI_DIEU_CHINH == 3 || TRANG_THAI_DIEU_CHINH == 5)
                {
                    // Related-invoice block. Status 3 writes TCHDon 1 and status 5 writes TCHDon
                    // 2, followed by the original invoice's form, series and number.
                    objXmlHDon.Append("<TTHDLQuan>");
                    objXmlHDon.Append("<TCHDon>"+ (TRANG_THAI_DIEU_CHINH == 3 ? "1" :"2") +"</TCHDon>");
                    objXmlHDon.Append("<LHDCLQuan>3</LHDCLQuan>");
                    objXmlHDon.Append("<KHMSHDCLQuan>" + Common.ConvertXMLData(drDsHoadon["MAU_SO_GOC"].ToString()) + "</KHMSHDCLQuan>");
                    objXmlHDon.Append("<KHHDCLQuan>" + Common.ConvertXMLData(drDsHoadon["KY_HIEU_GOC"].ToString()) + "</KHHDCLQuan>");
                    objXmlHDon.Append("<SHDCLQuan>" + Common.ConvertXMLData(drDsHoadon["SO_HOA_DON_GOC"].ToString()) + "</SHDCLQuan>");
                    // The original invoice date goes into the general-info notes instead of this
                    // block. It uses plain assignment because noteExtension is still empty at this
                    // point.
                    if (drDsHoadon["NGAY_HOA_DON_GOC"].ToString() != "")
                        noteExtension = "<TTin><TTruong>Ngày HD gốc</TTruong><KDLieu>date</KDLieu><DLieu>" + Convert.ToDateTime(drDsHoadon["NGAY_HOA_DON_GOC"]).ToString("yyyy-MM-dd") + "</DLieu></TTin>";
                    objXmlHDon.Append("</TTHDLQuan>");
                }
                // The status and payment text are always added as notes, even when no
                // related-invoice block was written.
                noteExtension += "<TTin><TTruong>Trang thái DC</TTruong><KDLieu>string</KDLieu><DLieu>" + TRANG_THAI_DIEU_CHINH.ToString() + "</DLieu></TTin>";
                noteExtension += "<TTin><TTruong>HH TT</TTruong><KDLieu>string</KDLieu><DLieu>" + Common.ConvertXMLData(gia_tri_chon) + "</DLieu></TTin>";
                // Section 1 adds the configured header notes for the general-info block. Sections
                // 2 to 5 below cover the seller, buyer, totals and the closing TTKhac, in the same
                // order as the XML.
                noteExtension += CreateNoteExtension_TT68_HoaDon(1, MA_LOAI_HOA_DON, TRANG_THAI_DIEU_CHINH.ToString(), drDsHoadon, dt_GetTableConfigXML, dsTruongMoRong_HDON, drTruongMoRong_HDON
                 , drColListActive_HDON, false, 1);
                string result = "";
                string error_extension = "";
                // Hook output for section 1. A non-empty result is appended; otherwise a non-empty
                // error_extension is recorded in error, and building continues either way.
                result = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dsHoadon, dsHangHoa, connection, 1, ref error_extension, null, 0);
                if (!string.IsNullOrEmpty(result))
                    noteExtension += result;
                else if (!string.IsNullOrEmpty(error_extension))
                {
                    error = MsgLib.LoiXuatHoaDon; error.Description = error_extension;
                }
                // TTKhac is written only when at least one note or hook result exists for this
                // block.
                if (!string.IsNullOrEmpty(noteExtension))
                    objXmlHDon.Append("<TTKhac>" + noteExtension + "</TTKhac>");


                // Cleared because the seller block builds a new set of notes.
                noteExtension = "";
                objXmlHDon.Append("</TTChung>");
                objXmlHDon.Append("<NDHDon>");
                objXmlHDon.Append("<NBan>");
                objXmlHDon.Append("<Ten>" + Common.ConvertXMLData(drDsHoadon["BEN_BAN_TEN_DV"].ToString()) + "</Ten>");
                objXmlHDon.Append("<MST>" + Common.ConvertXMLData(drDsHoadon["BEN_BAN_MA_DV"].ToString()) + "</MST>");
                // Types "05"/"06" replace the seller's contact and bank details with order,
                // warehouse and transport fields.
                if (MA_LOAI_HOA_DON != "05" && MA_LOAI_HOA_DON != "06")
                {
                    objXmlHDon.Append("<DChi>" + Common.ConvertXMLData(drDsHoadon["BEN_BAN_DIA_CHI"].ToString()) + "</DChi>");
                    objXmlHDon.Append("<SDThoai>" + Common.ConvertXMLData(drDsHoadon["BEN_BAN_DIEN_THOAI"].ToString()) + "</SDThoai>");
                    objXmlHDon.Append("<DCTDTu>" + Common.ConvertXMLData(drDsHoadon["EMAIL"].ToString()) + "</DCTDTu>");
                    objXmlHDon.Append("<STKNHang>" + Common.ConvertXMLData(drDsHoadon["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString()) + "</STKNHang>");
                    objXmlHDon.Append("<TNHang>" + Common.ConvertXMLData(drDsHoadon["BEN_BAN_NGAN_HANG_TEN"].ToString()) + "</TNHang>");
                    objXmlHDon.Append("<Fax>" + Common.ConvertXMLData(drDsHoadon["BEN_BAN_FAX"].ToString()) + "</Fax>");
                }
                else
                {
                    // Both "05" and "06" read LENH_DIEU_DONG_SO, but write it into LDDNBo and
                    // HDKTSo respectively. Only "06" adds the contract date.
                    if (MA_LOAI_HOA_DON == "05")
                        objXmlHDon.Append("<LDDNBo>" + Common.ConvertXMLData(drDsHoadon["LENH_DIEU_DONG_SO"].ToString()) + "</LDDNBo>");
                    else
                    {
                        objXmlHDon.Append("<HDKTSo>" + Common.ConvertXMLData(drDsHoadon["LENH_DIEU_DONG_SO"].ToString()) + "</HDKTSo>");
                        if (drDsHoadon["NGAY_HOP_DONG"].ToString() != "")
                            objXmlHDon.Append("<HDKTNgay>" + Convert.ToDateTime(drDsHoadon["NGAY_HOP_DONG"]).ToString("yyyy-MM-dd") + "</HDKTNgay>");
                    }
                    // For these types DChi carries the issuing warehouse code (MA_KHO_XUAT)
                    // instead of a street address.
                    objXmlHDon.Append("<DChi>" + Common.ConvertXMLData(drDsHoadon["MA_KHO_XUAT"].ToString()) + "</DChi>");
                    objXmlHDon.Append("<HDSo>" + Common.ConvertXMLData(drDsHoadon["SO_HOP_DONG_VAN_CHUYEN"].ToString()) + "</HDSo>");
                    objXmlHDon.Append("<TNVChuyen>" + Common.ConvertXMLData(drDsHoadon["HO_TEN_NGUOI_VAN_CHUYEN"].ToString()) + "</TNVChuyen>");
                    objXmlHDon.Append("<PTVChuyen>" + Common.ConvertXMLData(drDsHoadon["MA_PHUONG_TIEN_VAN_CHUYEN"].ToString()) + "</PTVChuyen>");
                }
                // Plain assignment is enough here because noteExtension was cleared after the
                // general-info block.
                noteExtension = CreateNoteExtension_TT68_HoaDon(2, MA_LOAI_HOA_DON, TRANG_THAI_DIEU_CHINH.ToString(), drDsHoadon, dt_GetTableConfigXML, dsTruongMoRong_HDON, drTruongMoRong_HDON
                  , drColListActive_HDON, false, 1);
                result = "";
                error_extension = "";
                // Hook output for section 2, the seller block, handled the same way as section 1.
                result = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dsHoadon, dsHangHoa, connection, 2, ref error_extension, null, 0);
                if (!string.IsNullOrEmpty(result))
                    noteExtension += result;
                else if (!string.IsNullOrEmpty(error_extension))
                {
                    error = MsgLib.LoiXuatHoaDon; error.Description = error_extension;
                }
                if (!string.IsNullOrEmpty(noteExtension))
                    objXmlHDon.Append("<TTKhac>" + noteExtension + "</TTKhac>");
                noteExtension = "";
                objXmlHDon.Append("</NBan>");
                objXmlHDon.Append("<NMua>");
                // The company name is preferred; the buyer's personal name is the fallback, so at
                // least one of the two fills Ten.
                string ten_kh = Common.ConvertXMLData(drDsHoadon["BEN_MUA_TEN_DV"].ToString());
                if (string.IsNullOrEmpty(ten_kh))
                    ten_kh = Common.ConvertXMLData(drDsHoadon["BEN_MUA_HO_TEN"].ToString());
                objXmlHDon.Append("<Ten>" + ten_kh + "</Ten>");
                // Buyer tax code and the optional contact fields below are omitted when empty,
                // unlike the seller fields, which are always written.
                if (!string.IsNullOrEmpty(drDsHoadon["BEN_MUA_MA_DV"].ToString()))
                    objXmlHDon.Append("<MST>" + Common.ConvertXMLData(drDsHoadon["BEN_MUA_MA_DV"].ToString()) + "</MST>");

                // For "05"/"06" the buyer carries only the receiving warehouse code in DChi.
                if (MA_LOAI_HOA_DON != "05" && MA_LOAI_HOA_DON != "06")
                {
                    objXmlHDon.Append("<DChi>" + Common.ConvertXMLData(drDsHoadon["BEN_MUA_DIA_CHI"].ToString()) + "</DChi>");
                    if (!string.IsNullOrEmpty(drDsHoadon["BEN_MUA_MA"].ToString()))
                        objXmlHDon.Append("<MKHang>" + Common.ConvertXMLData(drDsHoadon["BEN_MUA_MA"].ToString()) + "</MKHang>");
                    if (!string.IsNullOrEmpty(drDsHoadon["BEN_MUA_DIEN_THOAI"].ToString()))
                        objXmlHDon.Append("<SDThoai>" + Common.ConvertXMLData(drDsHoadon["BEN_MUA_DIEN_THOAI"].ToString()) + "</SDThoai>");
                    if (!string.IsNullOrEmpty(drDsHoadon["BEN_MUA_EMAIL"].ToString()))
                        objXmlHDon.Append("<DCTDTu>" + Common.ConvertXMLData(drDsHoadon["BEN_MUA_EMAIL"].ToString()) + "</DCTDTu>");
                    if (!string.IsNullOrEmpty(drDsHoadon["BEN_MUA_HO_TEN"].ToString()))
                        objXmlHDon.Append("<HVTNMHang>" + Common.ConvertXMLData(drDsHoadon["BEN_MUA_HO_TEN"].ToString()) + "</HVTNMHang>");
                    if (!string.IsNullOrEmpty(drDsHoadon["BEN_MUA_NGAN_HANG_TAI_KHOAN"].ToString()))
                        objXmlHDon.Append("<STKNHang>" + Common.ConvertXMLData(drDsHoadon["BEN_MUA_NGAN_HANG_TAI_KHOAN"].ToString()) + "</STKNHang>");
                    if (!string.IsNullOrEmpty(drDsHoadon["BEN_MUA_NGAN_HANG_TEN"].ToString()))
                        objXmlHDon.Append("<TNHang>" + Common.ConvertXMLData(drDsHoadon["BEN_MUA_NGAN_HANG_TEN"].ToString()) + "</TNHang>");
                }
                else
                {
                    objXmlHDon.Append("<DChi>" + Common.ConvertXMLData(drDsHoadon["MA_KHO_NHAP"].ToString()) + "</DChi>");
                }
                // Section 3 notes for the buyer block.
                noteExtension = CreateNoteExtension_TT68_HoaDon(3, MA_LOAI_HOA_DON, TRANG_THAI_DIEU_CHINH.ToString(), drDsHoadon, dt_GetTableConfigXML, dsTruongMoRong_HDON, drTruongMoRong_HDON
                 , drColListActive_HDON, false, 1);
                result = "";
                error_extension = "";
                result = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dsHoadon, dsHangHoa, connection, 3, ref error_extension, null, 0);
                if (!string.IsNullOrEmpty(result))
                    noteExtension += result;
                else if (!string.IsNullOrEmpty(error_extension))
                {
                    error = MsgLib.LoiXuatHoaDon; error.Description = error_extension;
                }
                if (!string.IsNullOrEmpty(noteExtension))
                    objXmlHDon.Append("<TTKhac>" + noteExtension + "</TTKhac>");

                noteExtension = "";
                objXmlHDon.Append("</NMua>");
                objXmlHDon.Append("<DSHHDVu>");
                // A bang-ke invoice collapses its lines into one summary line, unless the caller
                // asked to show the real lines. The bitwise & evaluates both sides, which gives
                // the same truth result as && here.
                if (isBangKe == 1 & isBangKe_ShowHangChung == true)
                {
                    // Hàng hóa dịch vụ chung
                    objXmlHDon.Append("<HHDVu>");
                    objXmlHDon.Append("<TChat>1</TChat>");
                    objXmlHDon.Append("<TCDChinh/>");
                    objXmlHDon.Append("<STT>1</STT>");
                    objXmlHDon.Append("<MHHDVu/>");
                    objXmlHDon.Append("<THHDVu>" + Common.ConvertXMLData(drDsHoadon["TEN_HANG_CHUNG"].ToString()) + "</THHDVu>");
                    objXmlHDon.Append("<DVTinh/>");
                    objXmlHDon.Append("<SLuong/>");
                    objXmlHDon.Append("<DGia/>");
                    // Summary amount is |TONG_TIEN_HANG - TONG_CHIET_KHAU|, rounded to 4 decimals.
                    // For example, 1000 - 50 gives 950, and a negative result such as -950 is also
                    // written as 950.
                    objXmlHDon.Append("<ThTien>" + Math.Abs(Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_TIEN_HANG"])
                        - Common.CheckNullNumber(drDsHoadon["TONG_CHIET_KHAU"]), 4)).ToString() + "</ThTien>");
                    // Distinct VAT values across all lines. A rate is written only when exactly
                    // one distinct value exists; mixed rates, or no lines at all, give an empty
                    // TSuat.
                    DataTable tbVAT = dsHangHoa.Tables[0].DefaultView.ToTable(true, "VAT");
                    // Rate mapping: a value of 0 or more becomes "N%" (for example 10 becomes
                    // "10%"), -1 becomes "KCT", -2 becomes "KKKNT", and any other negative becomes
                    // "KHAC".
                    if (tbVAT.Rows.Count == 1)
                    {
                        int viTri = Common.CheckNullInt(tbVAT.Rows[0]["VAT"]);
                        string tsuat = "KHAC";
                        if (viTri >= 0)
                            tsuat = viTri.ToString() + "%";
                        else if (viTri == -1)
                            tsuat = "KCT";// khong chiu thue
                        else if (viTri == -2)
                            tsuat = "KKKNT";// khong ke khai thue
                        objXmlHDon.Append("<TSuat>" + tsuat + "</TSuat>");
                    }
                    else
                    {
                        objXmlHDon.AppendLine("<TSuat></TSuat>");
                    }
                    objXmlHDon.Append("</HHDVu>");
                }
                else
                {
                    // One HHDVu element per goods line, in the row order returned by the query.
                    foreach (DataRow _row in dsHangHoa.Tables[0].Rows)
                    {
                        objXmlHDon.Append("<HHDVu>");
                        // Line nature: 1 by default, 2 for promotion lines, and 3 for
                        // IS_DIEU_CHINH -1 outside statuses 5/9. A positive TINH_CHAT column value
                        // overrides all of these.
                        string tinh_chat = "1";
                        if (_row["IS_KHUYEN_MAI"].ToString() == "1")
                            tinh_chat = "2";
                        // Compared as text, so only the exact string "-1" matches. Under status 5
                        // or 9 such a line keeps nature 1 or 2 and is marked through TCDChinh
                        // instead.
                        if (_row["IS_DIEU_CHINH"].ToString() == "-1" && TRANG_THAI_DIEU_CHINH != 5 && TRANG_THAI_DIEU_CHINH != 9)
                            tinh_chat = "3";
                        // The column check keeps this working for line tables that have no
                        // TINH_CHAT column.
                        if (dsHangHoa.Tables[0].Columns.Contains("TINH_CHAT") && Common.CheckNullInt(_row["TINH_CHAT"]) > 0)
                            tinh_chat = _row["TINH_CHAT"].ToString();
                        objXmlHDon.Append("<TChat>" + tinh_chat + "</TChat>");
                        // Increase/decrease marker for the line. It is empty unless the invoice
                        // status is 5 or 9; then 1 writes 1 and -1 writes 2, and any other
                        // non-zero value writes no TCDChinh element.
                        int is_dieu_chinh = Common.CheckNullInt(_row["IS_DIEU_CHINH"]);
                        if (is_dieu_chinh == 0 || (TRANG_THAI_DIEU_CHINH != 5 && TRANG_THAI_DIEU_CHINH != 9))
                            objXmlHDon.Append("<TCDChinh/>");
                        else if (is_dieu_chinh == -1)
                            objXmlHDon.Append("<TCDChinh>2</TCDChinh>");
                        else if (is_dieu_chinh == 1)
                            objXmlHDon.Append("<TCDChinh>1</TCDChinh>");
                        objXmlHDon.Append("<STT>" + _row["STT"].ToString() + "</STT>");
                        objXmlHDon.Append("<MHHDVu>" + Common.ConvertXMLData(_row["MA_HANG"].ToString()) + "</MHHDVu>");
                        objXmlHDon.Append("<THHDVu>" + Common.ConvertXMLData(_row["TEN_HANG"].ToString()) + "</THHDVu>");
                        // Unit name: the line's own TEN_DVT, otherwise the unit name joined from
                        // SDVT.
                        string dvt = _row["TEN_DVT"].ToString();
                        string dvt2 = _row["TEN_DVT2"].ToString();
                        if (string.IsNullOrEmpty(dvt))
                            dvt = dvt2;
                        objXmlHDon.Append("<DVTinh>" + Common.ConvertXMLData(dvt) + "</DVTinh>");
                        objXmlHDon.Append("<SLuong>" + Math.Round(Common.CheckNullNumber(_row["SO_LUONG"]), 4).ToString() + "</SLuong>");
                        objXmlHDon.Append("<DGia>" + Math.Round(Common.CheckNullNumber(_row["DON_GIA"]), 4).ToString() + "</DGia>");
                        // Discount elements are written only for types other than "05"/"06", and
                        // only when the discount amount is positive.
                        if (MA_LOAI_HOA_DON != "05" && MA_LOAI_HOA_DON != "06")
                        {
                            if (Common.CheckNullNumber(_row["CHIET_KHAU_TIEN"]) > 0)
                            {
                                objXmlHDon.Append("<TLCKhau>" + Math.Round(Common.CheckNullNumber(_row["CHIET_KHAU_PHAN_TRAM"]), 4).ToString() + "</TLCKhau>");
                                objXmlHDon.Append("<STCKhau>" + Math.Round(Common.CheckNullNumber(_row["CHIET_KHAU_TIEN"]), 4).ToString() + "</STCKhau>");
                            }
                        }

                        // Line amount is written before discount. For example, THANH_TIEN 900 plus
                        // CHIET_KHAU_TIEN 100 gives ThTien 1000.
                        objXmlHDon.Append("<ThTien>" + Math.Round((Common.CheckNullNumber(_row["THANH_TIEN"])
                            + Common.CheckNullNumber(_row["CHIET_KHAU_TIEN"])), 4).ToString() + "</ThTien>");
                        // Per-line tax rate only for types "01"/"03", using the same mapping as
                        // the summary line.
                        if (MA_LOAI_HOA_DON == "01" || MA_LOAI_HOA_DON == "03")
                        {
                            string tsuat = "KHAC";
                            int viTri = Common.CheckNullInt(_row["VAT"]);
                            if (viTri >= 0)
                                tsuat = viTri.ToString() + "%";
                            else if (viTri == -1)
                                tsuat = "KCT";// khong chiu thue
                            else if (viTri == -2)
                                tsuat = "KKKNT";// khong ke khai thue
                            objXmlHDon.Append("<TSuat>" + tsuat + "</TSuat>");
                        }

                        noteExtension = "";
                        // Section 1 line notes, built from the line row with the line config
                        // table, extension values and active columns. The true argument
                        // distinguishes this call from the header calls.
                        noteExtension = CreateNoteExtension_TT68_HoaDon(1, MA_LOAI_HOA_DON, TRANG_THAI_DIEU_CHINH.ToString(), _row, dt_GetTableConfigXML_Hang, dsTruongMoRong_HDON_Hang, drTruongMoRong_HDON_Hang
                         , drColListActive_Hang, true, 1);
                        // Raw line extension values are added directly only when the line config
                        // flag is false and line extension setup exists. In that case
                        // dsTruongMoRong_HDON_Hang has already been loaded.
                        if ((!is_GetTableConfigXML_Hang && drTruongMoRong_HDON_Hang.Length > 0))
                        {
                            // Matches the line's extension row by id. When several rows match,
                            // only the first is turned into nodes.
                            DataRow[] columnsMore = dsTruongMoRong_HDON_Hang.Tables[0].Select("DHOADON_HANGID=" + _row["DHOADON_HANGID"].ToString());
                            if (columnsMore.Length > 0)
                            {
                                string str_hangMoRong = CreateNodeExtension(columnsMore.First(), drColListActive_Hang);
                                if (!string.IsNullOrEmpty(str_hangMoRong))
                                    noteExtension += str_hangMoRong;
                            }
                        }
                        result = "";
                        error_extension = "";
                        // Line-level hook; its result or error is handled like the header hooks.
                        result = GoodsAddXMLCustomize_TT68(dHoadonId, dsHoadon, dsHangHoa, _row, connection, ref error_extension, null, 0);
                        if (!string.IsNullOrEmpty(result))
                            noteExtension += result;
                        else if (!string.IsNullOrEmpty(error_extension))
                        {
                            error = MsgLib.LoiXuatHoaDon; error.Description = error_extension;
                        }
                        // The line's TTKhac is written only when notes exist.
                        if (!string.IsNullOrEmpty(noteExtension))
                            objXmlHDon.Append("<TTKhac>" + noteExtension + "</TTKhac>");
                        objXmlHDon.Append("</HHDVu>");
                    }
                }
                // Cleared so the totals block starts with no notes from the last goods line.
                objXmlHDon.Append("</DSHHDVu>");
                noteExtension = "";
                // Types "05"/"06" have no totals block.
                if (MA_LOAI_HOA_DON != "05" && MA_LOAI_HOA_DON != "06")
                {
                    objXmlHDon.Append("<TToan>");
                    // Tax-rate groups for "01"/"03" are decided by whether any line carries that
                    // VAT value, but their amounts come from the header's per-rate totals, not
                    // from summing lines. Only the rates -2, -1, 0, 5 and 10 get a group.
                    if (MA_LOAI_HOA_DON == "01" || MA_LOAI_HOA_DON == "03")
                    {
                        objXmlHDon.Append("<THTTLTSuat>");
                        bool isTongTien = false;
                        // DataTable.Select filter expression; it matches lines whose VAT column
                        // equals -2.
                        DataRow[] rowArr = dsHangHoa.Tables[0].Select("VAT=-2");
                        if (rowArr.Length > 0)
                        {
                            isTongTien = true;
                            objXmlHDon.Append("<LTSuat><TSuat>KKKNT</TSuat>");
                            objXmlHDon.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE"]), 4).ToString() + "</ThTien>");
                            objXmlHDon.Append("<TThue>0</TThue>");
                            objXmlHDon.Append("</LTSuat>");
                        }
                        rowArr = dsHangHoa.Tables[0].Select("VAT=-1");
                        if (rowArr.Length > 0)
                        {
                            isTongTien = true;
                            objXmlHDon.Append("<LTSuat><TSuat>KCT</TSuat>");
                            objXmlHDon.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_TIEN_HANG_KHONG_CHIU_THUE"]), 4).ToString() + "</ThTien>");
                            objXmlHDon.Append("<TThue>0</TThue>");
                            objXmlHDon.Append("</LTSuat>");
                        }
                        rowArr = dsHangHoa.Tables[0].Select("VAT=0");
                        if (rowArr.Length > 0)
                        {
                            isTongTien = true;
                            objXmlHDon.Append("<LTSuat><TSuat>0%</TSuat>");
                            objXmlHDon.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_TIEN_HANG_0"]), 4).ToString() + "</ThTien>");
                            objXmlHDon.Append("<TThue>0</TThue>");
                            objXmlHDon.Append("</LTSuat>");
                        }
                        rowArr = dsHangHoa.Tables[0].Select("VAT=5");
                        if (rowArr.Length > 0)
                        {
                            isTongTien = true;
                            objXmlHDon.Append("<LTSuat><TSuat>5%</TSuat>");
                            objXmlHDon.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_TIEN_HANG_5"]), 4).ToString() + "</ThTien>");
                            objXmlHDon.Append("<TThue>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_TIEN_THUE_5"]), 4).ToString() + "</TThue>");
                            objXmlHDon.Append("</LTSuat>");
                        }
                        rowArr = dsHangHoa.Tables[0].Select("VAT=10");
                        if (rowArr.Length > 0)
                        {
                            isTongTien = true;
                            objXmlHDon.Append("<LTSuat><TSuat>10%</TSuat>");
                            objXmlHDon.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_TIEN_HANG_10"]), 4).ToString() + "</ThTien>");
                            objXmlHDon.Append("<TThue>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_TIEN_THUE_10"]), 4).ToString() + "</TThue>");
                            objXmlHDon.Append("</LTSuat>");
                        }
                        // When no line matched any of the five rates, THTTLTSuat holds a single
                        // zero ThTien instead of being empty.
                        if (!isTongTien)
                            objXmlHDon.Append("<ThTien>0</ThTien>");
                        objXmlHDon.Append("</THTTLTSuat>");
                        // Under status 5 or 9, a goods total of 0 or more is marked as an increase
                        // (1) and a negative total as a decrease (2).
                        if (TRANG_THAI_DIEU_CHINH == 5 || TRANG_THAI_DIEU_CHINH == 9)
                        {
                            if (Common.CheckNullNumber(drDsHoadon["TONG_TIEN_HANG"]) >= 0)
                                objXmlHDon.Append("<TCDChinh>1</TCDChinh>");
                            else
                                objXmlHDon.Append("<TCDChinh>2</TCDChinh>");
                        }
                        objXmlHDon.Append("<TgTCThue>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_TIEN_HANG"]), 4).ToString() + "</TgTCThue>");
                        objXmlHDon.Append("<TgTThue>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_TIEN_THUE"]), 4).ToString() + "</TgTThue>");
                    }
                    else if (MA_LOAI_HOA_DON == "02" || MA_LOAI_HOA_DON == "04")
                        noteExtension = "<TTin><TTruong>Tổng tiền hàng</TTruong><KDLieu>numeric</KDLieu><DLieu>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_TIEN_HANG"]), 4).ToString() + "</DLieu></TTin>";
                    // The fee list is written only for a positive TONG_PHI_KHAC, as one fixed "Phí
                    // khác" entry.
                    if (Common.CheckNullNumber(drDsHoadon["TONG_PHI_KHAC"]) > 0)
                    {
                        objXmlHDon.Append("<DSLPhi>");
                        objXmlHDon.Append("<LPhi>");
                        objXmlHDon.Append("<TLPhi>Phí khác</TLPhi>");
                        objXmlHDon.Append("<TPhi>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_PHI_KHAC"]), 4).ToString() + "</TPhi>");
                        objXmlHDon.Append("</LPhi>");
                        objXmlHDon.Append("</DSLPhi>");
                    }
                    // Total trade discount is omitted when it is 0 or negative.
                    if (Common.CheckNullNumber(drDsHoadon["TONG_CHIET_KHAU"]) > 0)
                        objXmlHDon.Append("<TTCKTMai>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_CHIET_KHAU"]), 4).ToString() + "</TTCKTMai>");
                    // Same sign rule as for the goods total, applied to the payment total.
                    if (TRANG_THAI_DIEU_CHINH == 5 || TRANG_THAI_DIEU_CHINH == 9)
                    {
                        if (Common.CheckNullNumber(drDsHoadon["TONG_THANH_TOAN"]) >= 0)
                            objXmlHDon.Append("<TCDCTTTToan>1</TCDCTTTToan>");
                        else
                            objXmlHDon.Append("<TCDCTTTToan>2</TCDCTTTToan>");
                    }
                    // Payment total in figures, followed by the amount in words stored on the
                    // header.
                    objXmlHDon.Append("<TgTTTBSo>" + Math.Round(Common.CheckNullNumber(drDsHoadon["TONG_THANH_TOAN"]), 4).ToString() + "</TgTTTBSo>");
                    objXmlHDon.Append("<TgTTTBChu>" + Common.ConvertXMLData(drDsHoadon["TONG_THANH_TOAN_BANG_CHU"].ToString()) + "</TgTTTBChu>");

                    // Uses += because types "02"/"04" may already hold the goods-total note at
                    // this point.
                    noteExtension += CreateNoteExtension_TT68_HoaDon(4, MA_LOAI_HOA_DON, TRANG_THAI_DIEU_CHINH.ToString(), drDsHoadon, dt_GetTableConfigXML, dsTruongMoRong_HDON, drTruongMoRong_HDON
                        , drColListActive_HDON, false, 1);
                    result = "";
                    error_extension = "";
                    result = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dsHoadon, dsHangHoa, connection, 4, ref error_extension, null, 0);
                    if (!string.IsNullOrEmpty(result))
                        noteExtension += result;
                    else if (!string.IsNullOrEmpty(error_extension))
                    {
                        error = MsgLib.LoiXuatHoaDon; error.Description = error_extension;
                    }
                    if (!string.IsNullOrEmpty(noteExtension))
                        objXmlHDon.Append("<TTKhac>" + noteExtension + "</TTKhac>");
                    noteExtension = "";
                    objXmlHDon.Append("</TToan>");
                }
                objXmlHDon.Append("</NDHDon>");
                // Display type "BK" follows isBangKe alone, even when the real lines were listed.
                string loai_xuat = "HD";
                if (isBangKe == 1)
                    loai_xuat = "BK";
                // The closing TTKhac is always written, so notes and hook results appended below
                // go in without their own wrapper.
                objXmlHDon.Append("<TTKhac>");
                // Only non-empty for type "07" invoices with a TncnDiaDiem setting.
                if (!string.IsNullOrEmpty(glbDiaDiemXuatHD))
                {
                    objXmlHDon.Append("<TTin><TTruong>Dia diem xuat CTTNCN</TTruong><KDLieu>string</KDLieu><DLieu>" + Common.ConvertXMLData(glbDiaDiemXuatHD) + "</DLieu></TTin>");
                }
                objXmlHDon.Append("<TTin><TTruong>Loại hiển thị</TTruong><KDLieu>string</KDLieu><DLieu>" + loai_xuat + "</DLieu></TTin>");
                // Section 5 notes, appended directly inside the TTKhac opened above.
                noteExtension = CreateNoteExtension_TT68_HoaDon(5, MA_LOAI_HOA_DON, TRANG_THAI_DIEU_CHINH.ToString(), drDsHoadon, dt_GetTableConfigXML, dsTruongMoRong_HDON, drTruongMoRong_HDON
                       , drColListActive_HDON, false, 1);
                if (!string.IsNullOrEmpty(noteExtension))
                    objXmlHDon.Append(noteExtension);
                // When the header config flag is false and header extension setup exists, the
                // extension values are also written as raw nodes. dsTruongMoRong_HDON was loaded
                // under the same Length condition.
                if (!is_GetTableConfigXML_HD && drTruongMoRong_HDON.Length > 0)
                {
                    string strStrucure_HD = CreateNodeExtension_TT68(dsTruongMoRong_HDON, drColListActive_HDON);
                    if (!string.IsNullOrEmpty(strStrucure_HD))
                        objXmlHDon.Append(strStrucure_HD);
                }
                result = "";
                error_extension = "";
                // Section 5 hook; its output is appended inside the already-open TTKhac.
                result = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dsHoadon, dsHangHoa, connection, 5, ref error_extension, null, 0);
                if (!string.IsNullOrEmpty(result))
                    objXmlHDon.Append(result);
                else if (!string.IsNullOrEmpty(error_extension))
                {
                    error = MsgLib.LoiXuatHoaDon; error.Description = error_extension;
                }
                // Closes the invoice-level notes and then DLHDon. The QR element below is
                // therefore a sibling of DLHDon, not part of it.
                objXmlHDon.Append("</TTKhac>");
                objXmlHDon.Append("</DLHDon>");

                // DLQRCode is written only when the header has a QR code value.
                if (!string.IsNullOrEmpty(drDsHoadon["MA_QR_CODE"].ToString()) )
                {
                    objXmlHDon.Append("<DLQRCode>" + Common.ConvertXMLData(drDsHoadon["MA_QR_CODE"]) + "</DLQRCode>");
                }

                objXmlHDon.Append("</HDon>");
                return objXmlHDon.ToString();
            }
            catch (Exception ex1)
            {
                // Any exception, including a missing invoice row or an unparsable date, leaves
                // error set to LoiXuatHoaDon with the exception message, and the method returns
                // "".
                error = MsgLib.LoiXuatHoaDon;
                error.Description = ex1.Message;
                return "";
            }
            finally
            {
                // Closes the connection on success and on failure alike, including when the caller
                // passed it already open.
                connection.Close();
                // Restores the culture saved at entry, so the en-US switch does not leak to the
                // rest of the thread.
                Thread.CurrentThread.CurrentCulture = cInfoOld;
            }
        }

    }

}
