/*
 * Builds an invoice XML document as one string from a single invoice header, its goods lines,
 * seller parameters and optional extension-field data, all read over the given SqlConnection.
 * Sections are appended in a fixed order: TTChung, seller NBan, buyer NMua, goods list DSHHDVu,
 * totals TToan (not for types "05" and "06"), a trailing TTKhac and an optional DLQRCode. At each
 * numbered position from 1 to 5, extra TTin fields come from CreateNoteExtension_TT68_HoaDon and
 * InvoiceMasterAddXMLCustomize_TT68; each goods line gets them from GoodsAddXMLCustomize_TT68. A
 * customization failure only sets the ref MsgError, and building continues. An exception returns
 * an empty string instead. The thread culture is forced to en-US while the method runs and
 * restored afterwards, and the connection is closed on exit.
 */
namespace HoaDonBangKeToXML
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Text;
    using System.Threading;
    using HoaDonBangKeToXML_V2;

    public static partial class HoadonExtensionBusiness
    {
        #region Hoadon_Extension Business
        /// <summary>
        /// Tạo XML hóa đơn
        /// </summary>
        public static string CreateHDDTXML_TT123(decimal dHoadonId, ref MsgError error, SqlConnection connection, string glbUrlWebTraCuu, bool isBangKe_ShowHangChung = true, int glbIsSuDungHoaDonExtension = 0)
        {
            // Tạm đặt culture en-US trước khi tạo chuỗi XML
            System.Globalization.CultureInfo CurrentCulture = System.Threading.Thread.CurrentThread.CurrentCulture;
            // Numbers below are written with Math.Round(...).ToString(), which uses the thread
            // culture. Under en-US a decimal prints as 1234.5 rather than 1234,5. The culture
            // saved just above is put back in finally, including when an exception occurs.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");
            DataSet dst = null;
            DataSet dstHang = null;
            // The two extension DataSets stay null unless a matching configuration row exists.
            // Later reads of dstHangHoaDonMoRong are guarded by the same
            // drCauHinhMoRongHangs.Length check that loads it.
            DataSet dstHoaDonMoRong = null;
            DataSet dstHangHoaDonMoRong = null;
            DataSet dstCauHinhMoRong = null;
            DataSet dstSysPara = null;
            string chuoiXMl = string.Empty;
            try
            {
                // The connection is opened only when needed, but finally always closes it. A
                // caller that passed an already open connection gets it back closed.
                if (connection.State != ConnectionState.Open) connection.Open();
                string sql = "";

                // The header query adds the invoice type name, the payment form name and the
                // seller unit's EMAIL. That EMAIL is later written as the seller's DCTDTu.
                sql = string.Format(@"SELECT a.*,b.TEN_LOAI_HOA_DON,c.TEN_HINHTHUCTT,dv.EMAIL FROM DHOADON a left join SDONVI dv on a.BEN_BAN_MA_DV = dv.MA_DV " +
                    " left join SLOAI_HOA_DON b on a.MA_LOAI_HOA_DON=b.MA_LOAI_HOA_DON left join SHINHTHUCTT c on a.HINH_THUC_TT =c.MA_HINHTHUCTT "
                     + "WHERE DHOADONID = {0}", dHoadonId);
                // The SqlHelper call returns the whole result as a DataSet.
                dst = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                // Rows[0] assumes the invoice exists. If no row comes back, the index exception is
                // caught below, the error is set and "" is returned.
                string maLoaiHoaDon = dst.Tables[0].Rows[0]["MA_LOAI_HOA_DON"].ToString();

                // Xử lý Hóa đơn thu nhập cá nhân
                if (maLoaiHoaDon == "07")
                {
                    // For type "07" the header is read again with the DHOADON_TNCN columns joined
                    // in. dst is replaced, so drH and every later header read use this wider row.
                    sql = string.Format("SELECT a.*,b.TEN_LOAI_HOA_DON,c.TEN_HINHTHUCTT,d.*,dv.EMAIL FROM DHOADON a left join SDONVI dv on a.BEN_BAN_MA_DV = dv.MA_DV "
                    + "left join SLOAI_HOA_DON b on a.MA_LOAI_HOA_DON=b.MA_LOAI_HOA_DON left join SHINHTHUCTT c on a.MA_HINHTHUCTT =c.MA_HINHTHUCTT "
                    + "left join DHOADON_TNCN d on a.DHOADONID =d.DHOADONID  WHERE a.DHOADONID = {0}"
                     , dHoadonId);
                    // This second query runs only for type "07", and its result replaces dst.
                    dst = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                }
                // Lấy ra hàng
                DataRow drH = dst.Tables[0].Rows[0];
                // A value of exactly 1 switches to list mode. In list mode the invoice gets one
                // summary goods line and SBKe/NBKe, provided isBangKe_ShowHangChung is also true.
                // The display type becomes "BK" whatever that flag is.
                double thongBaoBangKe = Common.CheckNullNumber(dst.Tables[0].Rows[0]["THONG_BAO_BANG_KE"]);

                // Lấy dữ liệu Hóa đơn hàng
                sql = string.Format("SELECT h.*, s.TEN_DVT As TEN_DVT2 FROM DHOADON_HANG h LEFT JOIN SDVT s ON h.MA_DVT=s.MA_DVT WHERE DHOADONID={0}", dHoadonId);

                // TEN_DVT2 is the unit name from SDVT. It serves as the fallback when a line's own
                // TEN_DVT is empty.
                dstHang = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);

                string diaDiemXuatHDonTNCN = "";

                // This query fetches at most the two named parameter codes for the seller unit,
                // using a bound parameter.
                sql = @"SELECT A.ECUSSTRING,A.CODE FROM SYSPARA  A  WHERE A.MA_DV = @MaDv AND (A.CODE='URL_WEB_TRA_CUU' OR A.CODE='TncnDiaDiem' )";
                dstSysPara = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql,
                    new SqlParameter("@MaDv", Common.CheckNullString(dst.Tables[0].Rows[0]["BEN_BAN_MA_DV"])));
                // If a code appears in more than one row, each row is processed in order. For
                // TncnDiaDiem the last row wins.
                foreach (DataRow dr in dstSysPara.Tables[0].Rows)
                {
                    // A lookup URL passed in by the caller takes precedence. The SYSPARA value
                    // fills it only when the argument is null or empty.
                    if (Common.CheckNullString(dr["CODE"]) == "URL_WEB_TRA_CUU" && string.IsNullOrEmpty(glbUrlWebTraCuu))
                    {
                        glbUrlWebTraCuu = Common.CheckNullString(dr["ECUSSTRING"]);
                    }
                    else if (Common.CheckNullString(dr["CODE"]) == "TncnDiaDiem" && maLoaiHoaDon == "07")
                    {
                        // The place is captured only for type "07". It is written later as the
                        // first TTin of the trailing TTKhac.
                        diaDiemXuatHDonTNCN = Common.CheckNullString(dr["ECUSSTRING"]);
                    }
                }
                // The payment form name comes from the joined SHINHTHUCTT row.
                string tenHinhThucTT = dst.Tables[0].Rows[0]["TEN_HINHTHUCTT"].ToString();
                // When the join finds no name, the raw HINH_THUC_TT value is used. It is written
                // as THTTTKhac when no payment code is resolved.
                if (string.IsNullOrEmpty(tenHinhThucTT)) tenHinhThucTT = dst.Tables[0].Rows[0]["HINH_THUC_TT"].ToString();

                // Lấy cấu hình Hóa đơn để lấy các trường mở rộng
                if (glbIsSuDungHoaDonExtension == 1)
                {
                    // With the extension flag set to 1, the seller's extension configuration rows
                    // are loaded.
                    sql = @"Select * from DCAUHINH_MORONG where   MA_DV = @MaDv";
                    // The seller unit code is passed as a bound parameter.
                    dstCauHinhMoRong = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql,
                        new SqlParameter("@MaDv", Common.CheckNullString(dst.Tables[0].Rows[0]["BEN_BAN_MA_DV"])));
                }
                else
                {
                    // "where 1 =0" returns the table's columns but no rows. The Select calls below
                    // then run against an empty table, both configuration arrays come out empty,
                    // and every extension branch is skipped.
                    sql = string.Format(@"Select * from DCAUHINH_MORONG where 1 =0");
                    // The empty result still carries the column schema needed by the Select
                    // filters below.
                    dstCauHinhMoRong = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                }
                // Configuration rows are split by the table they target. Only the first row of
                // each group is used.
                DataRow[] drCauHinhMoRongHoaDons = dstCauHinhMoRong.Tables[0].Select("BANG_DU_LIEU='DHOADON'");
                // This group holds the configuration for goods-line extension fields.
                DataRow[] drCauHinhMoRongHangs = dstCauHinhMoRong.Tables[0].Select("BANG_DU_LIEU='DHOADON_HANG'");
                // The lists stay empty when no configuration exists. They are still passed to the
                // extension helpers.
                List<TruongMoRong> listTruongMoRongHoaDons = new List<TruongMoRong>();
                List<TruongMoRong> listTruongMoRongHangs = new List<TruongMoRong>();
                // The header extension columns and values are loaded only when header
                // configuration exists.
                if (drCauHinhMoRongHoaDons.Length > 0)
                {
                    // GetColumnActive turns the first configuration row into the list of extension
                    // fields.
                    listTruongMoRongHoaDons = GetColumnActive(drCauHinhMoRongHoaDons[0]);
                    // Lấy dữ liệu trường mở rộng Hóa đơn
                    sql = string.Format(@"SELECT * FROM DHOADON_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    // Extension values for the header are keyed by DHOADONID.
                    dstHoaDonMoRong = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                }
                // The goods-line extension columns and values are loaded only when line
                // configuration exists.
                if (drCauHinhMoRongHangs.Length > 0)
                {
                    // The first goods-line configuration row gives the list of line extension
                    // fields.
                    listTruongMoRongHangs = GetColumnActive(drCauHinhMoRongHangs[0]);
                    // Lấy dữ liệu trường mở rộng hàng hóa
                    sql = string.Format(@"SELECT * FROM DHOADON_HANG_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    // All line extension rows for the invoice are loaded at once. Each goods line
                    // later picks its own row by DHOADON_HANGID.
                    dstHangHoaDonMoRong = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql);
                }

                string tenLoaiHD = drH["TEN_LOAI_HOA_DON"].ToString();
                // A missing type name falls back to a fixed label, so THDon is never empty.
                if (string.IsNullOrEmpty(tenLoaiHD)) tenLoaiHD = "Hóa đơn giá trị gia tăng";

                DataTable dtVersionXml_Ntao_TT123 = null;
                DataTable dtPositionNode_TT123 = null;
                
                bool isShowTagAsMoThuc2 = true;
                bool isShowMoRongTrongTag = true;
                // The seller's XML configuration is loaded through ref arguments.
                // dtVersionXml_Ntao_TT123 goes to the header extension calls and
                // dtPositionNode_TT123 to the per-line call. Both flags start as true. When set to
                // false, they enable the extra extension blocks for goods lines and for the
                // trailing TTKhac.
                Common.GetTableConfigXML_32KhuyenNghi(connection, drH["BEN_BAN_MA_DV"].ToString(), ref dtVersionXml_Ntao_TT123, ref dtPositionNode_TT123, ref isShowTagAsMoThuc2, ref isShowMoRongTrongTag);

                StringBuilder str = new StringBuilder("");
                // The XML is built by string concatenation. Free-text values go through
                // Common.ConvertXMLData before insertion. Numbers, dates and fixed codes are
                // inserted as they are.
                str.Append("<?xml version='1.0' encoding='utf-8'?>");
                // The root declares the XML-DSig "ds" prefix, but this method writes no signature
                // elements.
                str.Append("<HDon xmlns:ds='http://www.w3.org/2000/09/xmldsig#'>");
                str.Append("<DLHDon id='data123'>");
                str.Append("<TTChung>");
                str.Append("<PBan>2.0.0</PBan>");
                str.Append("<THDon>" + Common.ConvertXMLData(tenLoaiHD) + "</THDon>");
                str.Append("<KHMSHDon>" + Common.ConvertXMLData(drH["MAU_SO"].ToString()) + "</KHMSHDon>");
                str.Append("<KHHDon>" + Common.ConvertXMLData(drH["KY_HIEU"].ToString()) + "</KHHDon>");
                str.Append("<SHDon>" + Common.ConvertXMLData(drH["SO_HOA_DON"].ToString()) + "</SHDon>");
                // An empty invoice date gives an empty NLap. Any other value is written as
                // yyyy-MM-dd, for example 2024-03-05.
                if (drH["NGAY_HOA_DON"].ToString() != "") 
                    str.Append("<NLap>" + Convert.ToDateTime(drH["NGAY_HOA_DON"]).ToString("yyyy-MM-dd") + "</NLap>");
                else 
                    str.Append("<NLap></NLap>");

                // Types "05" and "06" leave out the export flags here, as well as the payment
                // form, the seller contact and bank fields, and the TToan section.
                if (maLoaiHoaDon != "05" && maLoaiHoaDon != "06")
                {
                    str.Append("<HDXKhau>0</HDXKhau>");
                    str.Append("<HDXKPTQuan>0</HDXKPTQuan>");
                }

                // The NBKe date falls back from NGAY_IN_BANG_KE to NGAY_HOA_DON, and to an empty
                // element when both are empty.
                if (thongBaoBangKe == 1 & isBangKe_ShowHangChung)
                {
                    str.Append("<SBKe>" + Common.ConvertXMLData(drH["SO_BANG_KE"].ToString()) + "</SBKe>");
                    // The list print date is preferred when it is present.
                    if (drH["NGAY_IN_BANG_KE"].ToString() != "") str.Append("<NBKe>" + Convert.ToDateTime(drH["NGAY_IN_BANG_KE"]).ToString("yyyy-MM-dd") + "</NBKe>");
                    else if (drH["NGAY_HOA_DON"].ToString() != "") str.Append("<NBKe>" + Convert.ToDateTime(drH["NGAY_HOA_DON"]).ToString("yyyy-MM-dd") + "</NBKe>");
                    else str.Append("<NBKe></NBKe>");
                }
                // The currency code is written as stored.
                str.Append("<DVTTe>" + Common.ConvertXMLData(drH["MA_NT"].ToString()) + "</DVTTe>");
                // The exchange rate is rounded to 2 decimals, so 23150.456 becomes 23150.46.
                str.Append("<TGia>" + Math.Round(Common.CheckNullNumber(drH["TY_GIA"]), 2).ToString() + "</TGia>");
                if (maLoaiHoaDon != "05" && maLoaiHoaDon != "06")
                {
                    // A payment code from the helper gives HTTToan. An empty code writes the
                    // payment form name in THTTTKhac instead.
                    string maHinhThucThanhToan = Common.GetHinhThucThanhToan(drH);
                    if (maHinhThucThanhToan != "") str.Append("<HTTToan>" + Common.ConvertXMLData(maHinhThucThanhToan) + "</HTTToan>");
                    else str.Append("<THTTTKhac>" + Common.ConvertXMLData(tenHinhThucTT) + "</THTTTKhac>");
                }
                // This value is a constant and does not depend on the invoice row.
                str.Append("<MSTDVCCHDDTu>0101300842</MSTDVCCHDDTu>");

                // The adjustment status controls several things. Values 3 and 5 add TTHDLQuan, and
                // values 5 and 9 change how lines set TChat and TCDChinh.
                int trangThaiDieuChinh = Common.CheckNullInt(drH["TRANG_THAI_DIEU_CHINH"]);
                string strCreateTruongMoRongHoaDon = "";

                // Only statuses 3 and 5 reference an original invoice.
                if (trangThaiDieuChinh == 3 || trangThaiDieuChinh == 5)
                {
                    // The original invoice type stays 3 unless the original invoice row is found
                    // and its IS_TT68 is exactly 3, which makes it 1.
                    int loaiHoaDonGoc = 3;// 3 Hóa đơn giá trị tăng, 1 Hóa đơn bán hàng
                    // The lookup runs only when DHOADONID_GOC is positive.
                    if (Common.CheckNullNumber(drH["DHOADONID_GOC"]) > 0)
                    {
                        sql = string.Format(@"SELECT IS_TT68 from DHOADON where DHOADONID ={0}", drH["DHOADONID_GOC"]);
                        DataTable dtHoaDonGoc = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql).Tables[0];
                        // If the original invoice row is missing, the default type is kept.
                        if (dtHoaDonGoc.Rows.Count > 0)
                        {
                            if (Common.CheckNullInt(dtHoaDonGoc.Rows[0]["IS_TT68"]) == 3) loaiHoaDonGoc = 1;
                        }
                    }
                    str.Append("<TTHDLQuan>");
                    // Status 3 writes TCHDon 1, and status 5 writes TCHDon 2.
                    str.Append("<TCHDon>" + (trangThaiDieuChinh == 3 ? "1" : "2") + "</TCHDon>");
                    str.Append("<LHDCLQuan>" + loaiHoaDonGoc.ToString() + "</LHDCLQuan>");
                    str.Append("<KHMSHDCLQuan>" + Common.ConvertXMLData(drH["MAU_SO_GOC"].ToString()) + "</KHMSHDCLQuan>");
                    str.Append("<KHHDCLQuan>" + Common.ConvertXMLData(drH["KY_HIEU_GOC"].ToString()) + "</KHHDCLQuan>");
                    str.Append("<SHDCLQuan>" + Common.ConvertXMLData(drH["SO_HOA_DON_GOC"].ToString()) + "</SHDCLQuan>");
                    // The original invoice date is not placed in TTHDLQuan. It starts the TTChung
                    // extension string, so it becomes the first TTin in that TTKhac.
                    if (drH["NGAY_HOA_DON_GOC"].ToString() != "")
                        strCreateTruongMoRongHoaDon = "<TTin><TTruong>Ngày HD gốc</TTruong><KDLieu>date</KDLieu><DLieu>" + Convert.ToDateTime(drH["NGAY_HOA_DON_GOC"]).ToString("yyyy-MM-dd") + "</DLieu></TTin>";
                    str.Append("</TTHDLQuan>");
                }

                // Truong mo rong o Thong tin chung
                strCreateTruongMoRongHoaDon += "<TTin><TTruong>Mã TC</TTruong><KDLieu>string</KDLieu><DLieu>" + Common.ConvertXMLData(drH["MA_NHAN_HOA_DON"].ToString()) + "</DLieu></TTin>";
                strCreateTruongMoRongHoaDon += "<TTin><TTruong>Trang thái DC</TTruong><KDLieu>string</KDLieu><DLieu>" + trangThaiDieuChinh.ToString() + "</DLieu></TTin>";

                // Position 1 extension fields for the header come from the configured field list.
                strCreateTruongMoRongHoaDon += CreateNoteExtension_TT68_HoaDon(1, maLoaiHoaDon, trangThaiDieuChinh.ToString(), drH, dtVersionXml_Ntao_TT123, dstHoaDonMoRong, drCauHinhMoRongHoaDons, listTruongMoRongHoaDons, false);

                // thêm trường mở rộng
                string strCreateTag = "";
                string strRowXml = "";
                // The position 1 custom fields are added when returned. An empty result with a
                // non-empty message sets the error, but output goes on. A later failure overwrites
                // the Description of an earlier one.
                strRowXml = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dst, dstHang, connection, 1, ref strCreateTag);
                if (!string.IsNullOrEmpty(strRowXml)) strCreateTruongMoRongHoaDon += strRowXml;
                else if (!string.IsNullOrEmpty(strCreateTag))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = strCreateTag;
                }
                // Extension fields are wrapped in TTKhac only when at least one exists.
                if (!string.IsNullOrEmpty(strCreateTruongMoRongHoaDon))
                    str.Append("<TTKhac>" + strCreateTruongMoRongHoaDon + "</TTKhac>");
                // The string is reset so the seller section starts empty.
                strCreateTruongMoRongHoaDon = "";
                str.Append("</TTChung>");
                str.Append("<NDHDon>");

                #region Người bán
                str.Append("<NBan>");
                str.Append("<Ten>" + Common.ConvertXMLData(drH["BEN_BAN_TEN_DV"].ToString()) + "</Ten>");
                str.Append("<MST>" + Common.ConvertXMLData(drH["BEN_BAN_MA_DV"].ToString()) + "</MST>");
                // Types other than "05" and "06" get full seller contact and bank fields.
                if (maLoaiHoaDon != "05" && maLoaiHoaDon != "06")
                {
                    str.Append("<DChi>" + Common.ConvertXMLData(drH["BEN_BAN_DIA_CHI"].ToString()) + "</DChi>");
                    str.Append("<SDThoai>" + Common.ConvertXMLData(drH["BEN_BAN_DIEN_THOAI"].ToString()) + "</SDThoai>");
                    str.Append("<DCTDTu>" + Common.ConvertXMLData(drH["EMAIL"].ToString()) + "</DCTDTu>");
                    str.Append("<STKNHang>" + Common.ConvertXMLData(drH["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString()) + "</STKNHang>");
                    str.Append("<TNHang>" + Common.ConvertXMLData(drH["BEN_BAN_NGAN_HANG_TEN"].ToString()) + "</TNHang>");
                    str.Append("<Fax>" + Common.ConvertXMLData(drH["BEN_BAN_FAX"].ToString()) + "</Fax>");
                }
                else
                {
                    // Type "05" writes LDDNBo. Type "06" writes HDKTSo plus HDKTNgay when a
                    // contract date exists. Both read LENH_DIEU_DONG_SO, and for both the seller
                    // DChi comes from MA_KHO_XUAT.
                    if (maLoaiHoaDon == "05")
                        str.Append("<LDDNBo>" + Common.ConvertXMLData(drH["LENH_DIEU_DONG_SO"].ToString()) + "</LDDNBo>");
                    else
                    {
                        str.Append("<HDKTSo>" + Common.ConvertXMLData(drH["LENH_DIEU_DONG_SO"].ToString()) + "</HDKTSo>");
                        if (drH["NGAY_HOP_DONG"].ToString() != "")
                            str.Append("<HDKTNgay>" + Convert.ToDateTime(drH["NGAY_HOP_DONG"]).ToString("yyyy-MM-dd") + "</HDKTNgay>");
                    }
                    str.Append("<DChi>" + Common.ConvertXMLData(drH["MA_KHO_XUAT"].ToString()) + "</DChi>");
                    str.Append("<HDSo>" + Common.ConvertXMLData(drH["SO_HOP_DONG_VAN_CHUYEN"].ToString()) + "</HDSo>");
                    str.Append("<TNVChuyen>" + Common.ConvertXMLData(drH["HO_TEN_NGUOI_VAN_CHUYEN"].ToString()) + "</TNVChuyen>");
                    str.Append("<PTVChuyen>" + Common.ConvertXMLData(drH["MA_PHUONG_TIEN_VAN_CHUYEN"].ToString()) + "</PTVChuyen>");
                }
                // Position 2 is assigned rather than appended, so nothing from TTChung carries
                // over into the seller's TTKhac.
                strCreateTruongMoRongHoaDon = CreateNoteExtension_TT68_HoaDon(2, maLoaiHoaDon, trangThaiDieuChinh.ToString()
                        , drH, dtVersionXml_Ntao_TT123, dstHoaDonMoRong, drCauHinhMoRongHoaDons, listTruongMoRongHoaDons, false);
                strCreateTag = "";
                strRowXml = "";
                // The position 2 custom fields use the same error handling as position 1.
                strRowXml = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dst, dstHang, connection, 2, ref strCreateTag);
                if (!string.IsNullOrEmpty(strRowXml)) strCreateTruongMoRongHoaDon += strRowXml;
                else if (!string.IsNullOrEmpty(strCreateTag))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = strCreateTag;
                }
                // The seller TTKhac is written only when position 2 produced fields.
                if (!string.IsNullOrEmpty(strCreateTruongMoRongHoaDon))
                    str.Append("<TTKhac>" + strCreateTruongMoRongHoaDon + "</TTKhac>");
                strCreateTruongMoRongHoaDon = "";
                str.Append("</NBan>");
                #endregion

                #region Người mua
                str.Append("<NMua>");
                // The buyer name falls back to the personal name when the unit name is empty after
                // ConvertXMLData.
                string HONMHANG = Common.ConvertXMLData(drH["BEN_MUA_TEN_DV"].ToString());
                if (string.IsNullOrEmpty(HONMHANG))
                {
                    HONMHANG = Common.ConvertXMLData(drH["BEN_MUA_HO_TEN"].ToString());
                }
                str.Append("<Ten>" + HONMHANG + "</Ten>");
                // The buyer MST is written only when present.
                if (!string.IsNullOrEmpty(drH["BEN_MUA_MA_DV"].ToString()))
                    str.Append("<MST>" + Common.ConvertXMLData(drH["BEN_MUA_MA_DV"].ToString()) + "</MST>");
                if (maLoaiHoaDon != "05" && maLoaiHoaDon != "06")
                {
                    str.Append("<DChi>" + Common.ConvertXMLData(drH["BEN_MUA_DIA_CHI"].ToString()) + "</DChi>");
                    // Each optional buyer element is written only when its source value is
                    // non-empty. An absent value produces no element, not an empty one.
                    if (!string.IsNullOrEmpty(drH["BEN_MUA_MA"].ToString())) str.Append("<MKHang>" + Common.ConvertXMLData(drH["BEN_MUA_MA"].ToString()) + "</MKHang>");
                    if (!string.IsNullOrEmpty(drH["BEN_MUA_DIEN_THOAI"].ToString())) str.Append("<SDThoai>" + Common.ConvertXMLData(drH["BEN_MUA_DIEN_THOAI"].ToString()) + "</SDThoai>");
                    if (!string.IsNullOrEmpty(drH["BEN_MUA_EMAIL"].ToString())) str.Append("<DCTDTu>" + Common.ConvertXMLData(drH["BEN_MUA_EMAIL"].ToString()) + "</DCTDTu>");
                    if (!string.IsNullOrEmpty(drH["BEN_MUA_HO_TEN"].ToString())) str.Append("<HVTNMHang>" + Common.ConvertXMLData(drH["BEN_MUA_HO_TEN"].ToString()) + "</HVTNMHang>");
                    if (!string.IsNullOrEmpty(drH["BEN_MUA_NGAN_HANG_TAI_KHOAN"].ToString())) str.Append("<STKNHang>" + Common.ConvertXMLData(drH["BEN_MUA_NGAN_HANG_TAI_KHOAN"].ToString()) + "</STKNHang>");
                    if (!string.IsNullOrEmpty(drH["BEN_MUA_NGAN_HANG_TEN"].ToString())) str.Append("<TNHang>" + Common.ConvertXMLData(drH["BEN_MUA_NGAN_HANG_TEN"].ToString()) + "</TNHang>");
                }
                else
                {
                    // For types "05" and "06", the buyer DChi comes from MA_KHO_NHAP.
                    str.Append("<DChi>" + Common.ConvertXMLData(drH["MA_KHO_NHAP"].ToString()) + "</DChi>");
                }
                // Position 3 supplies the buyer's extension fields, assigned fresh as for the
                // seller.
                strCreateTruongMoRongHoaDon = CreateNoteExtension_TT68_HoaDon(3, maLoaiHoaDon, trangThaiDieuChinh.ToString()
                        , drH, dtVersionXml_Ntao_TT123, dstHoaDonMoRong, drCauHinhMoRongHoaDons, listTruongMoRongHoaDons, false);


                strCreateTag = "";
                strRowXml = "";
                // The position 3 custom fields use the same error handling.
                strRowXml = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dst, dstHang, connection, 3, ref strCreateTag);
                if (!string.IsNullOrEmpty(strRowXml)) strCreateTruongMoRongHoaDon += strRowXml;
                else if (!string.IsNullOrEmpty(strCreateTag))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = strCreateTag;
                }

                // The buyer TTKhac is written only when non-empty.
                if (!string.IsNullOrEmpty(strCreateTruongMoRongHoaDon))
                    str.Append("<TTKhac>" + strCreateTruongMoRongHoaDon + "</TTKhac>");
                strCreateTruongMoRongHoaDon = "";
                str.Append("</NMua>");
                #endregion

                #region Hàng hóa dịch vụ
                str.Append("<DSHHDVu>");
                // In list mode a single HHDVu stands for every line. Its ThTien is the absolute
                // value of TONG_TIEN_HANG minus TONG_CHIET_KHAU, rounded to 4 decimals. For
                // example, 1000 - 150 gives 850.
                if (thongBaoBangKe == 1 & isBangKe_ShowHangChung)
                {
                    str.Append("<HHDVu>");
                    str.Append("<TChat>1</TChat>");
                    str.Append("<TCDChinh/>");
                    str.Append("<STT>1</STT>");
                    str.Append("<MHHDVu/>");
                    str.Append("<THHDVu>" + Common.ConvertXMLData(drH["TEN_HANG_CHUNG"].ToString()) + "</THHDVu>");
                    str.Append("<DVTinh/>");
                    str.Append("<SLuong/>");
                    str.Append("<DGia/>");
                    str.Append("<ThTien>" + Math.Abs(Math.Round(Common.CheckNullNumber(drH["TONG_TIEN_HANG"]) - Common.CheckNullNumber(drH["TONG_CHIET_KHAU"]), 4)).ToString() + "</ThTien>");
                    // Distinct VAT values across the lines. TSuat is filled only when every line
                    // shares one rate. Mixed rates, or no lines at all, give an empty TSuat.
                    DataTable dtVAT = dstHang.Tables[0].DefaultView.ToTable(true, new string[] { "VAT" });
                    if (dtVAT.Rows.Count == 1)
                    {
                        int VAT = Common.CheckNullInt(dtVAT.Rows[0]["VAT"]);
                        string TSuat = "KHAC";
                        // Tracing the mapping: 10 becomes "10%", 0 becomes "0%", -1 becomes "KCT",
                        // -2 becomes "KKKNT", and any other negative value becomes "KHAC".
                        if (VAT > -1) TSuat = VAT.ToString() + "%";
                        else if (VAT == -1) TSuat = "KCT";
                        else if (VAT == -2) TSuat = "KKKNT";
                        str.Append("<TSuat>" + TSuat + "</TSuat>");
                    }
                    else
                    {
                        str.AppendLine("<TSuat></TSuat>");
                    }
                    str.Append("</HHDVu>");
                }
                else
                {
                    // In detail mode there is one HHDVu per goods line, in the order the query
                    // returned them.
                    foreach (DataRow dr in dstHang.Tables[0].Rows)
                    {
                        str.Append("<HHDVu>");

                        // Tính chất của hàng hóa dịch vụ
                        // 1.Hàng hóa, dịch vụ
                        // 2.Khuyến mại
                        // 3.Chiết khấu thương mại (trong trường hợp muốn thể hiện thông tin chiết khấu theo dòng)
                        // 4.Ghi chú, diễn giải

                        string TChat = "1";

                        // TChat starts at "1" and promotion sets "2". IS_DIEU_CHINH of -1 outside
                        // statuses 5 and 9 sets "3", overriding promotion. A positive TINH_CHAT,
                        // when that column exists, overrides all of these.
                        if (dr["IS_KHUYEN_MAI"].ToString() == "1") TChat = "2";
                        if (dr["IS_DIEU_CHINH"].ToString() == "-1" && trangThaiDieuChinh != 5 && trangThaiDieuChinh != 9) TChat = "3";
                        // Format From 'Ghi chú, diễn giải' uu tien hơn
                        if (dstHang.Tables[0].Columns.Contains("TINH_CHAT"))
                        {
                            if (Common.CheckNullInt(dr["TINH_CHAT"]) > 0)
                                TChat = dr["TINH_CHAT"].ToString();
                        }
                        str.Append("<TChat>" + TChat + "</TChat>");
                        // STT is copied from the line, not renumbered.
                        str.Append("<STT>" + Common.ConvertXMLData(dr["STT"].ToString()) + "</STT>");
                        // Mã hàng hóa dịch vụ
                        str.Append("<MHHDVu>" + Common.ConvertXMLData(dr["MA_HANG"].ToString()) + "</MHHDVu>");
                        // Tên hàng hóa dịch vụ
                        str.Append("<THHDVu>" + Common.ConvertXMLData(dr["TEN_HANG"].ToString()) + "</THHDVu>");
                        // Đơn vị tính
                        string TEN_DVT = dr["TEN_DVT"].ToString();
                        // The unit table name is read as a fallback.
                        string TEN_DVT2 = dr["TEN_DVT2"].ToString();
                        // The line's own unit name wins when it is present.
                        if (string.IsNullOrEmpty(TEN_DVT)) TEN_DVT = TEN_DVT2;
                        str.Append("<DVTinh>" + Common.ConvertXMLData(TEN_DVT) + "</DVTinh>");
                        // Số lượng
                        str.Append("<SLuong>" + Math.Round(Common.CheckNullNumber(dr["SO_LUONG"]), 4).ToString() + "</SLuong>");
                        // Đơn giá
                        str.Append("<DGia>" + Math.Round(Common.CheckNullNumber(dr["DON_GIA"]), 4).ToString() + "</DGia>");

                        // Thể hiện các giá trị trước khi CKTM, chỉ dành cho HD
                        if (maLoaiHoaDon != "05" && maLoaiHoaDon != "06")
                        {
                            // Discount rate and amount are written only when the line discount is
                            // positive. The ThTien below adds CHIET_KHAU_TIEN back to THANH_TIEN,
                            // so 900 + 100 gives 1000, the value before discount.
                            if (Common.CheckNullNumber(dr["CHIET_KHAU_TIEN"]) > 0)
                            {
                                str.Append("<TLCKhau>" + Math.Round(Common.CheckNullNumber(dr["CHIET_KHAU_PHAN_TRAM"]), 4).ToString() + "</TLCKhau>");
                                str.Append("<STCKhau>" + Math.Round(Common.CheckNullNumber(dr["CHIET_KHAU_TIEN"]), 4).ToString() + "</STCKhau>");
                            }
                        }
                        // Thành tiền
                        str.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(dr["THANH_TIEN"]) + Common.CheckNullNumber(dr["CHIET_KHAU_TIEN"]), 4).ToString() + "</ThTien>");
                        // Thuế suất
                        if (maLoaiHoaDon == "01" || maLoaiHoaDon == "03")
                        {
                            // Per-line TSuat is written only for types "01" and "03", using the
                            // same mapping as in list mode.
                            string TSuat = "KHAC";
                            int VAT = Common.CheckNullInt(dr["VAT"]);
                            if (VAT > -1) TSuat = VAT.ToString() + "%";
                            else if (VAT == -1) TSuat = "KCT";
                            else if (VAT == -2) TSuat = "KKKNT";
                            str.Append("<TSuat>" + TSuat + "</TSuat>");
                        }
                        // Reset for each line, so fields from the previous line never carry over.
                        strCreateTruongMoRongHoaDon = "";
                        // Thông tin điều chỉnh
                        int hsdcInt = Common.CheckNullInt(dr["IS_DIEU_CHINH"]);
                        // TCDChinh is added only under status 5 or 9 with a non-zero
                        // IS_DIEU_CHINH. -1 writes 2, 1 writes 1, and any other value adds
                        // nothing.
                        if (hsdcInt == 0 || (trangThaiDieuChinh != 5 && trangThaiDieuChinh != 9)) strCreateTruongMoRongHoaDon = "";
                        else if (hsdcInt == -1) strCreateTruongMoRongHoaDon = "<TTin><TTruong>TCDChinh</TTruong><KDLieu>numeric</KDLieu><DLieu>2</DLieu></TTin>";
                        else if (hsdcInt == 1) strCreateTruongMoRongHoaDon = "<TTin><TTruong>TCDChinh</TTruong><KDLieu>numeric</KDLieu><DLieu>1</DLieu></TTin>";
                        // format Thong tin mo rong module
                        strCreateTruongMoRongHoaDon += CreateNoteExtension_TT68_HoaDon(1, maLoaiHoaDon, trangThaiDieuChinh.ToString()
                            , dr, dtPositionNode_TT123, dstHangHoaDonMoRong, drCauHinhMoRongHangs, listTruongMoRongHangs, true);
                        // format Thong tin mo rong module
                        if (isShowMoRongTrongTag == false && drCauHinhMoRongHangs.Length > 0)
                        {
                            // When isShowMoRongTrongTag is false and line configuration exists,
                            // the line's extension row is matched by DHOADON_HANGID. Only the
                            // first match is used.
                            DataRow[] ndrtruongMoRong = dstHangHoaDonMoRong.Tables[0].Select("DHOADON_HANGID=" + dr["DHOADON_HANGID"].ToString());
                            if (ndrtruongMoRong.Length > 0)
                            {
                                string getNoteExtenson = CreateNodeExtension(ndrtruongMoRong.First(), listTruongMoRongHangs);
                                if (!string.IsNullOrEmpty(getNoteExtenson))
                                    strCreateTruongMoRongHoaDon += getNoteExtenson;
                            }
                        }
                        //thêm trường mở rộng                        
                        strCreateTag = "";
                        strRowXml = "";
                        // The per-line custom fields use the same error handling as the header
                        // positions.
                        strRowXml = GoodsAddXMLCustomize_TT68(dHoadonId, dst, dstHang, dr, connection, ref strCreateTag);
                        if (!string.IsNullOrEmpty(strRowXml)) strCreateTruongMoRongHoaDon += strRowXml;
                        else if (!string.IsNullOrEmpty(strCreateTag))
                        {
                            error = MsgLib.LoiXuatHoaDon;
                            error.Description = strCreateTag;
                        }
                        // A line gets TTKhac only when it has at least one extra field.
                        if (!string.IsNullOrEmpty(strCreateTruongMoRongHoaDon))
                            str.Append("<TTKhac>" + strCreateTruongMoRongHoaDon + "</TTKhac>");
                        str.Append("</HHDVu>");
                    }
                }
                // Reset after the goods list, so the totals section starts clean.
                str.Append("</DSHHDVu>");
                strCreateTruongMoRongHoaDon = "";
                #endregion

                // The totals section is omitted for types "05" and "06".
                if (maLoaiHoaDon != "05" && maLoaiHoaDon != "06")
                {
                    #region Tổng hợp thanh toán
                    str.Append("<TToan>");
                    // For "01" and "03", one LTSuat is written for each of the rates -2, -1, 0, 5
                    // and 10 that appears on some line. Its amounts come from the header total
                    // columns, not from summing the lines, and any other rate gets no group. For
                    // "02" and "04", the goods total becomes a TTin field instead.
                    if (maLoaiHoaDon == "01" || maLoaiHoaDon == "03")
                    {
                        str.Append("<THTTLTSuat>");
                        // The KKKNT group uses TONG_TIEN_HANG_KHONG_KE_KHAI_THUE with tax fixed at
                        // 0.
                        DataRow[] drs = dstHang.Tables[0].Select("VAT=-2");
                        if (drs.Length > 0)
                        {
                            str.Append("<LTSuat><TSuat>KKKNT</TSuat>");
                            str.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drH["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE"]), 4).ToString() + "</ThTien>");
                            str.Append("<TThue>0</TThue>");
                            str.Append("</LTSuat>");
                        }

                        // The KCT group uses TONG_TIEN_HANG_KHONG_CHIU_THUE with tax fixed at 0.
                        drs = dstHang.Tables[0].Select("VAT=-1");
                        if (drs.Length > 0)
                        {
                            str.Append("<LTSuat><TSuat>KCT</TSuat>");
                            str.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drH["TONG_TIEN_HANG_KHONG_CHIU_THUE"]), 4).ToString() + "</ThTien>");
                            str.Append("<TThue>0</TThue>");
                            str.Append("</LTSuat>");
                        }

                        // The 0% group writes tax as 0.
                        drs = dstHang.Tables[0].Select("VAT=0");
                        if (drs.Length > 0)
                        {
                            str.Append("<LTSuat><TSuat>0%</TSuat>");
                            str.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drH["TONG_TIEN_HANG_0"]), 4).ToString() + "</ThTien>");
                            str.Append("<TThue>0</TThue>");
                            str.Append("</LTSuat>");
                        }

                        // The 5% group takes its amount and tax from the header columns for 5.
                        drs = dstHang.Tables[0].Select("VAT=5");
                        if (drs.Length > 0)
                        {
                            str.Append("<LTSuat><TSuat>5%</TSuat>");
                            str.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drH["TONG_TIEN_HANG_5"]), 4).ToString() + "</ThTien>");
                            str.Append("<TThue>" + Math.Round(Common.CheckNullNumber(drH["TONG_TIEN_THUE_5"]), 4).ToString() + "</TThue>");
                            str.Append("</LTSuat>");
                        }

                        // The 10% group takes its amount and tax from the header columns for 10.
                        drs = dstHang.Tables[0].Select("VAT=10");
                        if (drs.Length > 0)
                        {
                            str.Append("<LTSuat><TSuat>10%</TSuat>");
                            str.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drH["TONG_TIEN_HANG_10"]), 4).ToString() + "</ThTien>");
                            str.Append("<TThue>" + Math.Round(Common.CheckNullNumber(drH["TONG_TIEN_THUE_10"]), 4).ToString() + "</TThue>");
                            str.Append("</LTSuat>");
                        }

                        str.Append("</THTTLTSuat>");
                        // Cộng tiền hàng theo thuế
                        str.Append("<TgTCThue>" + Math.Round(Common.CheckNullNumber(drH["TONG_TIEN_HANG"]), 4).ToString() + "</TgTCThue>");
                        str.Append("<TgTThue>" + Math.Round(Common.CheckNullNumber(drH["TONG_TIEN_THUE"]), 4).ToString() + "</TgTThue>");
                    }
                    else if (maLoaiHoaDon == "02" || maLoaiHoaDon == "04")
                        strCreateTruongMoRongHoaDon = "<TTin><TTruong>Tổng tiền hàng</TTruong><KDLieu>numeric</KDLieu><DLieu>" + Math.Round(Common.CheckNullNumber(drH["TONG_TIEN_HANG"]), 4).ToString() + "</DLieu></TTin>";
                    // The fee list is written only when the total of other fees is positive.
                    if (Common.CheckNullNumber(drH["TONG_PHI_KHAC"]) > 0)
                    {
                        str.Append("<DSLPhi>");
                        str.Append("<LPhi>");
                        str.Append("<TLPhi>Phí khác</TLPhi>");
                        str.Append("<TPhi>" + Math.Round(Common.CheckNullNumber(drH["TONG_PHI_KHAC"]), 4).ToString() + "</TPhi>");
                        str.Append("</LPhi>");
                        str.Append("</DSLPhi>");
                    }
                    // The total discount element appears only when positive. The grand total and
                    // its amount in words are always written.
                    if (Common.CheckNullNumber(drH["TONG_CHIET_KHAU"]) > 0) str.Append("<TTCKTMai>" + Math.Round(Common.CheckNullNumber(drH["TONG_CHIET_KHAU"]), 4).ToString() + "</TTCKTMai>");
                    str.Append("<TgTTTBSo>" + Math.Round(Common.CheckNullNumber(drH["TONG_THANH_TOAN"]), 4).ToString() + "</TgTTTBSo>");
                    str.Append("<TgTTTBChu>" + Common.ConvertXMLData(drH["TONG_THANH_TOAN_BANG_CHU"].ToString()) + "</TgTTTBChu>");

                    // Position 4 is appended, so it follows the "02"/"04" goods-total field when
                    // that field exists.
                    strCreateTruongMoRongHoaDon += CreateNoteExtension_TT68_HoaDon(4, maLoaiHoaDon, trangThaiDieuChinh.ToString(), drH
                        , dtVersionXml_Ntao_TT123, dstHoaDonMoRong, drCauHinhMoRongHoaDons, listTruongMoRongHoaDons, false);
                    // thêm trường mở rộng
                    strCreateTag = "";
                    strRowXml = "";
                    // The position 4 custom fields use the same error handling.
                    strRowXml = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dst, dstHang, connection, 4, ref strCreateTag);
                    if (!string.IsNullOrEmpty(strRowXml)) strCreateTruongMoRongHoaDon += strRowXml;
                    else if (!string.IsNullOrEmpty(strCreateTag))
                    {
                        error = MsgLib.LoiXuatHoaDon;
                        error.Description = strCreateTag;
                    }

                    // Totals TTKhac is written only when non-empty.
                    if (!string.IsNullOrEmpty(strCreateTruongMoRongHoaDon))
                        str.Append("<TTKhac>" + strCreateTruongMoRongHoaDon + "</TTKhac>");
                    strCreateTruongMoRongHoaDon = "";
                    str.Append("</TToan>");
                    #endregion
                }

                str.Append("</NDHDon>");

                // The display type depends only on THONG_BAO_BANG_KE being 1, not on
                // isBangKe_ShowHangChung.
                string loaiHienThi = "HD";
                if (thongBaoBangKe == 1) loaiHienThi = "BK";
                #region Thông tin khác
                // The trailing TTKhac is always written and always contains at least the display
                // type field.
                str.Append("<TTKhac>");

                // Thêm tag mới vào TTKhac
                if (!string.IsNullOrEmpty(diaDiemXuatHDonTNCN))
                {
                    // The place is present only for type "07" with a TncnDiaDiem parameter.
                    str.Append("<TTin><TTruong>Dia diem xuat CTTNCN</TTruong><KDLieu>string</KDLieu><DLieu>" + Common.ConvertXMLData(diaDiemXuatHDonTNCN) + "</DLieu></TTin>");
                }

                str.Append("<TTin><TTruong>Loại hiển thị</TTruong><KDLieu>string</KDLieu><DLieu>" + loaiHienThi + "</DLieu></TTin>");
                // The position 5 fields are appended directly, with no extra wrapper, since this
                // block is already inside TTKhac.
                strCreateTruongMoRongHoaDon = CreateNoteExtension_TT68_HoaDon(5, maLoaiHoaDon, trangThaiDieuChinh.ToString()
                    , drH, dtVersionXml_Ntao_TT123, dstHoaDonMoRong, drCauHinhMoRongHoaDons, listTruongMoRongHoaDons, false);
                if (!string.IsNullOrEmpty(strCreateTruongMoRongHoaDon))
                    str.Append(strCreateTruongMoRongHoaDon);

                // format Thong tin mo rong module
                if (isShowTagAsMoThuc2 == false && drCauHinhMoRongHoaDons.Length > 0)
                {
                    // When isShowTagAsMoThuc2 is false and header configuration exists, the header
                    // extension values are added here as well.
                    string getNoteExtenson = CreateNodeExtension_TT68(dstHoaDonMoRong, listTruongMoRongHoaDons);
                    if (!string.IsNullOrEmpty(getNoteExtenson))
                        str.Append(getNoteExtenson);
                }

                // Truong thong tin mo rong rieng
                strCreateTag = "";
                strRowXml = "";
                // Position 5 custom fields are appended directly. A failure only sets the error.
                strRowXml = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, dst, dstHang, connection, 5, ref strCreateTag);
                if (!string.IsNullOrEmpty(strRowXml)) str.Append(strRowXml);
                else if (!string.IsNullOrEmpty(strCreateTag))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = strCreateTag;
                }
                str.Append("</TTKhac>");
                #endregion
                str.Append("</DLHDon>");
                // DLQRCode sits after DLHDon, as a sibling under HDon, and appears only when a QR
                // value exists.
                if (!string.IsNullOrEmpty(drH["MA_QR_CODE"].ToString()))
                {
                    str.Append("<DLQRCode>" + Common.ConvertXMLData(drH["MA_QR_CODE"].ToString()) + "</DLQRCode>");
                }
                str.Append("</HDon>");
                // The XML is returned even when a customization step has set the error. Callers
                // must check error as well as the result.
                return str.ToString();


            }
            catch (Exception ex)
            {
                // Any exception, including a missing invoice row, sets the export error with the
                // exception message and returns an empty string.
                error = MsgLib.LoiXuatHoaDon;
                error.Description = ex.Message;
                return "";
            }
            finally
            {
                // The connection is closed and the saved culture restored on every path.
                connection.Close();
                System.Threading.Thread.CurrentThread.CurrentCulture = CurrentCulture;
            }
        }
        #endregion
    }
}
