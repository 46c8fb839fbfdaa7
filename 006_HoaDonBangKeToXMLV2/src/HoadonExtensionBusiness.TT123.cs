/*
 * Builds the XML text of one e-invoice, found by its DHOADONID, and returns it as a string. It
 * first reads the invoice header, its goods lines, per-unit SYSPARA settings and optional
 * extension-column data, then appends elements in a fixed order: general info, seller, buyer,
 * goods list, totals and a closing free-form TTKhac block. Every query runs on the given
 * connection, or on the given transaction when isSuDungTran is non-zero, and the same switch
 * decides whether the connection is opened and closed here. Each section can take extra TTin
 * entries from CreateNoteExtension_TT68_HoaDon and InvoiceMasterAddXMLCustomize_TT68, both called
 * with the same section number: 1 general, 2 seller, 3 buyer, 4 totals, 5 whole invoice. An
 * exception gives an empty string with error filled in, while a customization message sets error
 * but the XML is still returned.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Threading;


namespace HoaDonBangKeToXML_V2
{
    public static partial class HoadonExtensionBusiness
    {
        /// <summary>
        /// glbUrlWebTraCuu is used as given when non-empty, otherwise it is read from SYSPARA. A
        /// glbIsSuDungHoaDonExtension of 0 means "look the setting up", and only a final value of 1
        /// loads extension-column config. isBangKe_ShowHangChung only matters when the invoice's
        /// THONG_BAO_BANG_KE flag is 1. With isSuDungTran 0 the connection is used and managed
        /// here; with any other value every query goes through sTransaction instead.
        /// </summary>
        public static string CreateHDDTXML_TT123(decimal dHoadonId, ref MsgError error, SqlConnection connection, string glbUrlWebTraCuu, bool isBangKe_ShowHangChung = true,
                int glbIsSuDungHoaDonExtension = 0, SqlTransaction sTransaction = null, int isSuDungTran = 0)
        {
            // Result sets: myds is the header, myds1 the goods lines, myds2 the header extension
            // rows, myds3 the SYSPARA URL and place rows, myds4 the extension-column config and
            // myds5 the line extension rows. myds2 and myds5 stay null unless a matching config
            // row exists, and that null is what the extension helpers receive.
            DataSet myds = null;
            DataSet myds1 = null;
            DataSet myds2 = null;
            DataSet myds3 = null;
            DataSet myds4 = null;
            DataSet myds5 = null;
            // The caller's culture is saved here and put back in the finally block, so the en-US
            // switch below never leaks out of this method, even on failure.
            var loggedCulture = Thread.CurrentThread.CurrentCulture;
            // Numbers are written with plain ToString, so en-US makes every amount use '.' as the
            // decimal separator. The reduced-tax-rate formatting further down also searches for
            // "." and relies on this setting.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            // Holds the DOC_TIEN_AM_VN setting, which is used only when rewriting the
            // amount-in-words of a negative adjustment total.
            string glbIsDocTienAmBangChu = "";
            try
            {

                //khoi tao connection voi sql
                if(isSuDungTran == 0)
                    if (connection.State != ConnectionState.Open)
                    {
                        // The connection is opened only in connection mode and only when it is not
                        // already open. In transaction mode it is left exactly as the caller
                        // supplied it.
                        connection.Open();
                    }
                //Lay noi dung hoa don
                string sqlscript = "";
                // The left joins keep the header row even when the type, payment method, unit or
                // branch lookups have no match. The branch columns are aliased with a CN_ prefix
                // so they sit beside a.* under their own names.
                sqlscript = string.Format(@"SELECT a.*,b.TEN_LOAI_HOA_DON,c.TEN_HINHTHUCTT,dv.EMAIL,cn.TEN_CN as CN_TEN_CN,cn.DIA_CHI as CN_DIA_CHI,cn.DIEN_THOAI as CN_DIEN_THOAI,cn.FAX as CN_FAX,cn.NGUOI_LIEN_HE as CN_NGUOI_LIEN_HE FROM DHOADON a left join SDONVI dv on a.BEN_BAN_MA_DV = dv.MA_DV  left join SLOAI_HOA_DON b on a.MA_LOAI_HOA_DON=b.MA_LOAI_HOA_DON left join SHINHTHUCTT c on a.MA_HINHTHUCTT  =c.MA_HINHTHUCTT left join SCHI_NHANH cn on a.MA_CN=cn.MA_CN  WHERE DHOADONID = {0}", dHoadonId);
                // This connection-or-transaction switch repeats for every query in the method.
                // Both arms must stay in step, or one mode would read different data.
                if (isSuDungTran == 0)
                    myds= SqlHelper.ExecuteDataset(connection, CommandType.Text, sqlscript);
                else
                    myds = SqlHelper.ExecuteDataset(sTransaction, CommandType.Text, sqlscript);

                // Rows[0] throws when no invoice has this id, and the catch turns that into an
                // empty result. mParent is the invoice type code that picks the branches below: 07
                // re-reads the header, 02/04 and 01/03/08 and 05/06 each change elements.
                string mParent = myds.Tables[0].Rows[0]["MA_LOAI_HOA_DON"].ToString();
                if(mParent == "07"){
                    // For type 07 the header is read again with DHOADON_TNCN joined in. This
                    // replacement result has no CN_ branch columns, so anything reading those
                    // columns gets nothing for type 07.
                    sqlscript = string.Format(@"SELECT a.*,b.TEN_LOAI_HOA_DON,c.TEN_HINHTHUCTT,d.*,dv.EMAIL FROM DHOADON a left join SDONVI dv on a.BEN_BAN_MA_DV = dv.MA_DV left join SLOAI_HOA_DON b on a.MA_LOAI_HOA_DON=b.MA_LOAI_HOA_DON left join SHINHTHUCTT c on a.MA_HINHTHUCTT =c.MA_HINHTHUCTT left join DHOADON_TNCN d on a.DHOADONID =d.DHOADONID  WHERE a.DHOADONID = {0}", dHoadonId);
                    if (isSuDungTran == 0)
                        myds = SqlHelper.ExecuteDataset(connection, CommandType.Text, sqlscript);
                    else
                        myds = SqlHelper.ExecuteDataset(sTransaction, CommandType.Text, sqlscript);


                }
                

                // mTbl is the single header row read by every later step. After a type 07 re-read
                // it comes from the second query.
                var mTbl = myds.Tables[0].Rows[0];
                // A value of exactly 1 switches on the summary-list mode, together with
                // isBangKe_ShowHangChung. That mode changes the TTChung list fields, replaces the
                // goods lines with one line, and sets the closing "Loại hiển thị" entry.
                double glb_isTHONG_BAO_BANG_KE = Common.CheckNullNumber(myds.Tables[0].Rows[0]["THONG_BAO_BANG_KE"]);
                // The seller unit code keys every SYSPARA and DCAUHINH_MORONG lookup that follows.
                string maDvBan = Common.CheckNullString(myds.Tables[0].Rows[0]["BEN_BAN_MA_DV"]);

                //Lay chi tiet hoa don
                sqlscript = string.Format("SELECT h.*, s.TEN_DVT As TEN_DVT2 FROM DHOADON_HANG h LEFT JOIN SDVT s ON h.MA_DVT=s.MA_DVT WHERE DHOADONID={0}",
                       dHoadonId);
                // TEN_DVT2 is the unit name from SDVT. It is used only when the line's own TEN_DVT
                // is empty.
                if (isSuDungTran == 0)
                    myds1 = SqlHelper.ExecuteDataset(connection, CommandType.Text, sqlscript);
                else
                    myds1 = SqlHelper.ExecuteDataset(sTransaction, CommandType.Text, sqlscript);


                //Lay cau hinh url tra cuu
                sqlscript = @"SELECT A.ECUSSTRING,A.CODE FROM SYSPARA  A  WHERE A.MA_DV = @MA_DV AND (A.CODE='URL_WEB_TRA_CUU' OR A.CODE='TncnDiaDiem' " +
                    ")";
                // Fetches the URL_WEB_TRA_CUU and TncnDiaDiem rows for the seller unit. With no
                // rows, both values keep their starting values.
                if(isSuDungTran == 0)
                    myds3 = SqlHelper.ExecuteDataset(connection, CommandType.Text, sqlscript, new SqlParameter("@MA_DV", maDvBan));
                else
                    myds3 = SqlHelper.ExecuteDataset(sTransaction, CommandType.Text, sqlscript, new SqlParameter("@MA_DV", maDvBan));
                string TncnDiaDiem = "";
                // When a caller-supplied URL is present, URL rows are skipped. Otherwise the first
                // URL row with a non-empty value fills it, and later URL rows are then ignored
                // because the parameter is no longer empty.
                foreach (DataRow drr in myds3.Tables[0].Rows)
                {

                    if (Common.CheckNullString(drr["CODE"]) == "URL_WEB_TRA_CUU" && string.IsNullOrEmpty(glbUrlWebTraCuu))
                    {
                       
                        glbUrlWebTraCuu = Common.CheckNullString(drr["ECUSSTRING"]);
                    }
                    else if (Common.CheckNullString(drr["CODE"]) == "TncnDiaDiem" && mParent == "07")
                    {
                        // The place text is kept only for type 07 invoices. It ends up as the "Dia
                        // diem xuat CTTNCN" entry in the closing TTKhac.
                        TncnDiaDiem = Common.CheckNullString(drr["ECUSSTRING"]);
                    }


                }

                //Lay tht thanh toan
                var hdPaymentMethod = myds.Tables[0].Rows[0]["TEN_HINHTHUCTT"].ToString();
                // Falls back to the free-text HINH_THUC_TT column, escaped through ConvertXMLData,
                // when the payment-method join found no name.
                if (string.IsNullOrEmpty(hdPaymentMethod))
                    hdPaymentMethod = Common.ConvertXMLData(myds.Tables[0].Rows[0]["HINH_THUC_TT"].ToString());

                //kiem tra cau hinh su dung xml extension
                if (glbIsSuDungHoaDonExtension == 0)
                {
                    // Only consulted when the caller passed 0. If the unit has no such row, the
                    // flag stays 0 and no extension config is loaded.
                    sqlscript = " SELECT * FROM SYSPARA WHERE MA_DV = @MA_DV and Code ='SU_DUNG_HOA_DON_EXT'";
                    DataSet tdsS;
                    if (isSuDungTran == 0)
                        tdsS = SqlHelper.ExecuteDataset(connection, CommandType.Text, sqlscript, new SqlParameter("@MA_DV", maDvBan));
                    else
                        tdsS = SqlHelper.ExecuteDataset(sTransaction, CommandType.Text, sqlscript, new SqlParameter("@MA_DV", maDvBan));

                    if (tdsS.Tables[0].Rows.Count > 0)
                        glbIsSuDungHoaDonExtension = Common.CheckNullInt(tdsS.Tables[0].Rows[0]["ECUSString"]);
                }
                //lay cau hinh doc tien am bang chu
                sqlscript = " SELECT ECUSString FROM SYSPARA WHERE MA_DV = @MA_DV and Code ='DOC_TIEN_AM_VN'";
                if (isSuDungTran == 0)
                {
                    // The amount-in-words text is only changed later when this setting is
                    // non-empty, so a missing row leaves the words as stored.
                    glbIsDocTienAmBangChu = Common.CheckNullString(SqlHelper.ExecuteScalar(connection, CommandType.Text, sqlscript, new SqlParameter("@MA_DV", maDvBan)));
                }
                else glbIsDocTienAmBangChu = Common.CheckNullString(SqlHelper.ExecuteScalar(sTransaction, CommandType.Text, sqlscript, new SqlParameter("@MA_DV", maDvBan)));

                //Lay config khai bao cot mo rong tren form dcauhinh_morong
                if (glbIsSuDungHoaDonExtension == 1)
                {
                    // Loads every extension-column config row for the seller unit. The DHOADON and
                    // DHOADON_HANG rows are picked out of it just below.
                    sqlscript = @"Select * from DCAUHINH_MORONG where   MA_DV = @MA_DV";

                   

                }else
                {
                    // The always-false filter returns an empty table that still has
                    // DCAUHINH_MORONG's columns. The BANG_DU_LIEU Select calls below therefore run
                    // and find nothing. The @MA_DV parameter is still passed but this text does
                    // not use it.
                    sqlscript = string.Format(@"Select * from DCAUHINH_MORONG where 1 =0");
                    
                }
                if (isSuDungTran == 0)
                    myds4 = SqlHelper.ExecuteDataset(connection, CommandType.Text, sqlscript, new SqlParameter("@MA_DV", maDvBan));
                else
                    myds4 = SqlHelper.ExecuteDataset(sTransaction, CommandType.Text, sqlscript, new SqlParameter("@MA_DV", maDvBan));

                // Header-level and line-level config rows. Only the first row of each is used, and
                // an empty array means that level has no extension columns.
                DataRow[] isShowMaSPTab = myds4.Tables[0].Select("BANG_DU_LIEU='DHOADON'");
                DataRow[] isShowMaSPTab1 = myds4.Tables[0].Select("BANG_DU_LIEU='DHOADON_HANG'");

                // Both lists start empty so the extension helpers always get a list, even when no
                // config row exists.
                List<TruongMoRong> listTruongMR, listHangTruongMR;
                listTruongMR = new List<TruongMoRong>();
                listHangTruongMR = new List<TruongMoRong>();
                if (isShowMaSPTab.Length > 0)
                {
                    // The active columns of the first header config row decide which
                    // DHOADON_EXTENSION fields become XML.
                    listTruongMR = GetColumnActive(isShowMaSPTab[0]);

                    // The header extension rows are loaded only when header config exists. The
                    // whole-invoice node at the end reads myds2 only under that same condition.
                    sqlscript = string.Format("SELECT * FROM DHOADON_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    if (isSuDungTran == 0)
                        myds2 = SqlHelper.ExecuteDataset(connection, CommandType.Text, sqlscript);
                    else
                        myds2 = SqlHelper.ExecuteDataset(sTransaction, CommandType.Text, sqlscript);
                }
                if (isShowMaSPTab1.Length > 0)
                {
                    // Line-level active columns, used for every goods line. myds5 is loaded under
                    // the same condition, so the per-line lookup into it never meets a null here.
                    listHangTruongMR = GetColumnActive(isShowMaSPTab1[0]);
                    sqlscript = string.Format("SELECT * FROM DHOADON_HANG_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    if (isSuDungTran == 0)
                        myds5 = SqlHelper.ExecuteDataset(connection, CommandType.Text, sqlscript);
                    else
                        myds5 = SqlHelper.ExecuteDataset(sTransaction, CommandType.Text, sqlscript);
                }
                var invTypeName = mTbl["TEN_LOAI_HOA_DON"].ToString();
                // An empty or missing type name falls back to a fixed value-added-tax invoice
                // title.
                if (string.IsNullOrEmpty(invTypeName))
                    invTypeName = "Hóa đơn giá trị gia tăng";
                System.Data.DataTable dtECus = null;
                System.Data.DataTable dtECusHang = null;
                // Both flags start true and are set by the config call below. A false flag,
                // together with a config row, adds CreateNodeExtension_TT68 output: per line for
                // bCheckNodeHang, once in the closing TTKhac for bCheckNode.
                bool bCheckNode = true;
                bool bCheckNodeHang = true;

                // Fills the XML-config tables dtECus (header) and dtECusHang (lines) and the two
                // node flags through ref. These tables are handed to every
                // CreateNoteExtension_TT68_HoaDon call. The connection is passed even in
                // transaction mode, alongside the transaction and the mode switch.
                Common.GetTableConfigXML_32KhuyenNghi(connection, mTbl["BEN_BAN_MA_DV"].ToString(), ref dtECus, ref dtECusHang, ref bCheckNode, ref bCheckNodeHang, sTransaction, isSuDungTran);
                StringBuilder invXML = new StringBuilder("");

                // Hóa đơn
                invXML.Append("<?xml version='1.0' encoding='utf-8'?>");
                // Element names and their order follow the national e-invoice schema, so tags must
                // not be renamed or reordered. Only some text values go through
                // Common.ConvertXMLData; the others, such as the invoice type name, the template
                // and symbol, the tax codes and the payment-method name from SHINHTHUCTT, are
                // written as they are.
                invXML.Append("<HDon>");

                //Du lieu hoa don
                invXML.Append("<DLHDon Id='data123'>");

                // Thông tin chung
                invXML.Append("<TTChung>");

                //    Phiên bản QĐ tại miền
                string sPBan = "2.0.0";
                // The version value is a fixed literal, not read from data.
                invXML.Append("<PBan>" + sPBan + "</PBan>");

                //    Loại hóa đơn
                invXML.Append("<THDon>" + invTypeName + "</THDon>");

                //    Kí hiệu mẫu số
                invXML.Append("<KHMSHDon>" + mTbl["MAU_SO"].ToString() + "</KHMSHDon>");

                //    Kí hiệu
                invXML.Append("<KHHDon>" + mTbl["KY_HIEU"].ToString() + "</KHHDon>");

                //    Số hóa đơn
                invXML.Append("<SHDon>" + mTbl["SO_HOA_DON"].ToString() + "</SHDon>");

                //    Ngày lập
                if (mTbl["NGAY_HOA_DON"].ToString() != "")
                    invXML.Append("<NLap>" + Convert.ToDateTime(mTbl["NGAY_HOA_DON"]).ToString("yyyy-MM-dd") + "</NLap>");
                else
                    invXML.Append("<NLap></NLap>");
                //hddccptquan
                if (mParent == "02")
                    invXML.Append("<HDDCKPTQuan>0</HDDCKPTQuan>");
                else if (mParent == "04")
                    invXML.Append("<HDDCKPTQuan>1</HDDCKPTQuan>");

                //Thông báo bảng kê
                if (glb_isTHONG_BAO_BANG_KE == 1d && isBangKe_ShowHangChung)
                {
                    // SBKe and NBKe are written only in summary-list mode. NBKe falls back to the
                    // invoice date when no list print date is stored, and is empty when neither
                    // date exists.
                    invXML.Append("<SBKe>" + mTbl["SO_BANG_KE"].ToString() + "</SBKe>");

                    if (mTbl["NGAY_IN_BANG_KE"].ToString() != "")
                        invXML.Append("<NBKe>" + Convert.ToDateTime(mTbl["NGAY_IN_BANG_KE"]).ToString("yyyy-MM-dd") + "</NBKe>");

                    else if (mTbl["NGAY_HOA_DON"].ToString() != "")
                        invXML.Append("<NBKe>" + Convert.ToDateTime(mTbl["NGAY_HOA_DON"]).ToString("yyyy-MM-dd") + "</NBKe>");
                    else
                        invXML.Append("<NBKe></NBKe>");
                }
                //    Đơn vị tiền tệ
                invXML.Append("<DVTTe>" + mTbl["MA_NT"].ToString() + "</DVTTe>");

                //    Tygiá
                invXML.Append("<TGia>" + Math.Round(Common.CheckNullNumber(mTbl["TY_GIA"]), 2).ToString() + "</TGia>");

                //    Hình thức thanh toán
                if ((mParent != "05" && mParent != "06"))
                {
                    // Types 05 and 06 carry no payment method element at all. All other types
                    // write it even when empty.
                    invXML.Append("<HTTToan>" + hdPaymentMethod + "</HTTToan>");
                }

                // Written as a fixed literal for every invoice rather than taken from any column.
                invXML.Append("<MSTTCGP>0100000000</MSTTCGP>");

                // Adjustment status as stored. Values 3 and 5 add the related-invoice block, 5
                // also signs lines by IS_DIEU_CHINH, and 9 negates line amounts and totals. The
                // number is also echoed as the "Trang thái DC" entry.
                int xlyDieuChinh = Common.CheckNullInt(mTbl["TRANG_THAI_DIEU_CHINH"]);
                // Collects TTin entries for the current section. It is emptied or reassigned
                // between sections, so each section's TTKhac holds only its own entries.
                string sTTTTDC = "";
                if (xlyDieuChinh == 3 || xlyDieuChinh ==5)
                {
                    // The related-invoice type defaults to 3. It becomes 1 only when the original
                    // invoice exists and its IS_TT68 is 3. With no DHOADONID_GOC, or no row found,
                    // it stays 3.
                    int imacdinh= 3;
                    if(Common.CheckNullNumber(mTbl["DHOADONID_GOC"]) > 0)
                    {
                        sqlscript = string.Format("SELECT IS_TT68 from DHOADON where DHOADONID ={0}",mTbl["DHOADONID_GOC"]);
                        System.Data.DataTable tbDC = null;
                        if (isSuDungTran == 0)
                            tbDC = SqlHelper.ExecuteDataset(connection, CommandType.Text, sqlscript).Tables[0];
                        else
                            tbDC = SqlHelper.ExecuteDataset(sTransaction, CommandType.Text, sqlscript).Tables[0];
                        if (tbDC.Rows.Count > 0 && Common.CheckNullInt(tbDC.Rows[0]["IS_TT68"]) == 3)
                           imacdinh = 1;
                    }    
                    invXML.Append("<TTHDLQuan>");
                    // TCHDon is 1 for status 3 and 2 for status 5, the only two statuses that
                    // reach this block.
                    invXML.Append("<TCHDon>" + (xlyDieuChinh == 3 ? "1" : "2") + "</TCHDon>");
                    //    Loại hóa đơn đươc điều chỉnh
                    invXML.Append("<LHDCLQuan>" + imacdinh.ToString() + "</LHDCLQuan>");
                    //    Kí hiệu mẫu số của hóa đơn bị điều chỉnh
                    invXML.Append("<KHMSHDCLQuan>" + mTbl["MAU_SO_GOC"].ToString() + "</KHMSHDCLQuan>");

                    //    Kí hiệu hóa đơn bị điều chỉnh
                    invXML.Append("<KHHDCLQuan>" + mTbl["KY_HIEU_GOC"].ToString() + "</KHHDCLQuan>");

                    //    Số hóa đơn bị điều chỉnh
                    invXML.Append("<SHDCLQuan>" + mTbl["SO_HOA_DON_GOC"].ToString() + "</SHDCLQuan>");
                    //    Ngày lập hóa đon bị điều chỉnh đươc điều chỉnh
                    if (mTbl["NGAY_HOA_DON_GOC"].ToString() != "")
                        invXML.Append("<NLHDCLQuan>" + Convert.ToDateTime(mTbl["NGAY_HOA_DON_GOC"]).ToString("yyyy-MM-dd") + "</NLHDCLQuan>");
                    // NLHDCLQuan is simply left out when the original date is null, and the block
                    // still closes.
                    invXML.Append("</TTHDLQuan>");
                }

                // This entry is added unconditionally, so sTTTTDC is never empty here and TTChung
                // always ends with a TTKhac block.
                sTTTTDC += "<TTin><TTruong>Mã TC</TTruong><KDLieu>string</KDLieu><DLieu>" + mTbl["MA_NHAN_HOA_DON"].ToString() + "</DLieu></TTin>";

                if (!string.IsNullOrEmpty(glbUrlWebTraCuu))
                {
                    // The lookup URL entry appears only when a URL came from the caller or from
                    // SYSPARA.
                    sTTTTDC += "<TTin><TTruong>ĐCTC</TTruong><KDLieu>string</KDLieu><DLieu>" + glbUrlWebTraCuu + "</DLieu></TTin>";
                }


                 sTTTTDC += "<TTin><TTruong>Trang thái DC</TTruong><KDLieu>string</KDLieu><DLieu>" + xlyDieuChinh.ToString() + "</DLieu></TTin>";
                    //Tùy chỉnh danh sách xuất xml tại hóa đơn
                   sTTTTDC += CreateNoteExtension_TT68_HoaDon(1, mParent, xlyDieuChinh.ToString(), mTbl, dtECus, myds2, isShowMaSPTab, listTruongMR, false,1);

                //add từ mapping giao diện tùy chỉnh
                string customize_NoiDung = "";
                string xmlCustomize = "";
                 // Section 1 customization: the returned XML is appended when non-empty.
                 // customize_NoiDung is read only when no XML came back.
                 xmlCustomize = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, myds, myds1, connection, 1, ref customize_NoiDung, sTransaction, isSuDungTran);
                if (!string.IsNullOrEmpty(xmlCustomize))
                    sTTTTDC += xmlCustomize;
                else if (!string.IsNullOrEmpty(customize_NoiDung))
                {
                    // The error is recorded but building continues. A later customization failure
                    // overwrites Description, so only the last message survives, and the caller
                    // gets both a non-empty XML and an error.
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = customize_NoiDung;
                }

                if (!string.IsNullOrEmpty(sTTTTDC))
                    invXML.Append("<TTKhac>" + sTTTTDC + "</TTKhac>");
                // Cleared so the seller section starts with no entries carried over from TTChung.
                sTTTTDC = "";
                invXML.Append("</TTChung>");

                // Nội dung hóa đơn
                invXML.Append("<NDHDon>");

                //Người bán
                invXML.Append("<NBan>");

                // Seller name is escaped with ConvertXMLData, while the seller tax code just below
                // is written unescaped.
                invXML.Append("<Ten>" + Common.ConvertXMLData(mTbl["BEN_BAN_TEN_DV"].ToString()) + "</Ten>");

                invXML.Append("<MST>" + mTbl["BEN_BAN_MA_DV"].ToString() + "</MST>");

                // Types 05 and 06 replace the seller's contact and bank elements with transport
                // and dispatch fields. Those contact details are then packed into a BanMR entry
                // instead.
                if ((mParent != "05" && mParent != "06"))
                {
                    // For ordinary types every contact and bank element is written, even when
                    // empty.
                    invXML.Append("<DChi>" + Common.ConvertXMLData(mTbl["BEN_BAN_DIA_CHI"].ToString()) + "</DChi>");
                    invXML.Append("<SDThoai>" + Common.ConvertXMLData(mTbl["BEN_BAN_DIEN_THOAI"].ToString()) + "</SDThoai>");
                    invXML.Append("<DCTDTu>" + Common.ConvertXMLData(mTbl["EMAIL"].ToString()) + "</DCTDTu>");
                    invXML.Append("<STKNHang>" + Common.ConvertXMLData(mTbl["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString()) + "</STKNHang>");
                    invXML.Append("<TNHang>" + Common.ConvertXMLData(mTbl["BEN_BAN_NGAN_HANG_TEN"].ToString()) + "</TNHang>");
                    invXML.Append("<Fax>" + Common.ConvertXMLData(mTbl["BEN_BAN_FAX"].ToString()) + "</Fax>");

                }
                else
                {
                    
                    if (mParent == "05")
                    {
                        // For type 05, LENH_DIEU_DONG_SO goes into LDDNBo and HDSo comes before
                        // the dispatcher. For type 06 the same column goes into HDKTSo and HDSo
                        // comes after the carrier, so the two branches are not interchangeable.
                        invXML.Append("<LDDNBo>" + Common.ConvertXMLData(mTbl["LENH_DIEU_DONG_SO"].ToString()) + "</LDDNBo>");
                        // For these types DChi carries the dispatching warehouse code, not the
                        // seller address.
                        invXML.Append("<DChi>" + Common.ConvertXMLData(mTbl["MA_KHO_XUAT"].ToString()) + "</DChi>");
                        if (mTbl["SO_HOP_DONG_VAN_CHUYEN"].ToString() != "")
                            invXML.Append("<HDSo>" + Common.ConvertXMLData(mTbl["SO_HOP_DONG_VAN_CHUYEN"].ToString()) + "</HDSo>");
                        if (mTbl["NGUOI_XUAT_HANG"].ToString() != "")
                            invXML.Append("<HVTNXHang>" + Common.ConvertXMLData(mTbl["NGUOI_XUAT_HANG"].ToString()) + "</HVTNXHang>");
                        if (mTbl["HO_TEN_NGUOI_VAN_CHUYEN"].ToString() != "")
                            invXML.Append("<TNVChuyen>" + Common.ConvertXMLData(mTbl["HO_TEN_NGUOI_VAN_CHUYEN"].ToString()) + "</TNVChuyen>");
                        invXML.Append("<PTVChuyen>" + Common.ConvertXMLData(mTbl["MA_PHUONG_TIEN_VAN_CHUYEN"].ToString()) + "</PTVChuyen>");
                    }
                    else
                    {
                        invXML.Append("<HDKTSo>" + Common.ConvertXMLData(mTbl["LENH_DIEU_DONG_SO"].ToString()) + "</HDKTSo>");
                        if (mTbl["NGAY_HOP_DONG"].ToString() != "")
                            invXML.Append("<HDKTNgay>" + Convert.ToDateTime(mTbl["NGAY_HOP_DONG"]).ToString("yyyy-MM-dd") + "</HDKTNgay>");
                        invXML.Append("<DChi>" + Common.ConvertXMLData(mTbl["MA_KHO_XUAT"].ToString()) + "</DChi>");
                        if (mTbl["NGUOI_XUAT_HANG"].ToString() != "")
                            invXML.Append("<HVTNXHang>" + Common.ConvertXMLData(mTbl["NGUOI_XUAT_HANG"].ToString()) + "</HVTNXHang>");

                        // For type 06 the carrier element is always written, while type 05 writes
                        // it only when non-empty.
                        invXML.Append("<TNVChuyen>" + Common.ConvertXMLData(mTbl["HO_TEN_NGUOI_VAN_CHUYEN"].ToString()) + "</TNVChuyen>");
                        if (mTbl["SO_HOP_DONG_VAN_CHUYEN"].ToString() != "")
                            invXML.Append("<HDSo>" + Common.ConvertXMLData(mTbl["SO_HOP_DONG_VAN_CHUYEN"].ToString()) + "</HDSo>");
                        invXML.Append("<PTVChuyen>" + Common.ConvertXMLData(mTbl["MA_PHUONG_TIEN_VAN_CHUYEN"].ToString()) + "</PTVChuyen>");

                    }
                    // Packs the seller address, phone, bank, account, fax and dispatch-order
                    // details into short nested tags inside one BanMR DLieu. DC is always present,
                    // possibly empty, and each other tag only when its column is non-empty.
                    string sXML = "<DC>" + Common.ConvertXMLData(mTbl["BEN_BAN_DIA_CHI"].ToString()) + "</DC>";
                    if (mTbl["BEN_BAN_DIEN_THOAI"].ToString() != "")
                        sXML += "<DT>" + Common.ConvertXMLData(mTbl["BEN_BAN_DIEN_THOAI"].ToString()) + "</DT>";
                    if (mTbl["BEN_BAN_NGAN_HANG_TEN"].ToString() != "")
                        sXML += "<NH>" + Common.ConvertXMLData(mTbl["BEN_BAN_NGAN_HANG_TEN"].ToString()) + "</NH>";

                    if (mTbl["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString() != "")
                        sXML += "<TK>" + Common.ConvertXMLData(mTbl["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString()) + "</TK>";
                    if (mTbl["BEN_BAN_FAX"].ToString() != "")
                        sXML += "<FX>" + Common.ConvertXMLData(mTbl["BEN_BAN_FAX"].ToString()) + "</FX>";
                    if (mTbl["LENH_DIEU_DONG_CUA"].ToString() != "")
                        sXML += "<LDD>" + Common.ConvertXMLData(mTbl["LENH_DIEU_DONG_CUA"].ToString()) + "</LDD>";
                    if (mTbl["LENH_DIEU_DONG_VE_VIEC"].ToString() != "")
                        sXML += "<VV>" + Common.ConvertXMLData(mTbl["LENH_DIEU_DONG_VE_VIEC"].ToString()) + "</VV>";

                    sTTTTDC += "<TTin><TTruong>BanMR</TTruong><KDLieu>string</KDLieu><DLieu>" + sXML + "</DLieu></TTin>";
                }

                // Section 2 extension entries follow BanMR when BanMR exists. For ordinary types
                // they are the only source besides customization.
                sTTTTDC += CreateNoteExtension_TT68_HoaDon(2, mParent, xlyDieuChinh.ToString(), mTbl, dtECus, myds2, isShowMaSPTab, listTruongMR, false,1);



                customize_NoiDung = "";
                xmlCustomize = "";
                xmlCustomize = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, myds, myds1, connection, 2, ref customize_NoiDung, sTransaction, isSuDungTran);
                if (!string.IsNullOrEmpty(xmlCustomize))
                    sTTTTDC += xmlCustomize;
                else if (!string.IsNullOrEmpty(customize_NoiDung))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = customize_NoiDung;
                }

                // The seller TTKhac appears only when something was collected. For ordinary types
                // it is absent unless extensions or customization produced output.
                if (!string.IsNullOrEmpty(sTTTTDC))
                    invXML.Append("<TTKhac>" + sTTTTDC + "</TTKhac>");

                // Cleared before the buyer section.
                sTTTTDC = "";
                invXML.Append("</NBan>");

                //Người mua
                invXML.Append("<NMua>");

                // Company name first, falling back to the personal name when the company name is
                // empty.
                string tenbm = Common.ConvertXMLData(mTbl["BEN_MUA_TEN_DV"].ToString());
                if (string.IsNullOrEmpty(tenbm))
                    tenbm = Common.ConvertXMLData(mTbl["BEN_MUA_HO_TEN"].ToString());

                // For type 05 Ten is left out when the name is blank or only whitespace. Every
                // other type always writes Ten, even empty.
                if (mParent == "05" )
                {
                    if (!string.IsNullOrEmpty(tenbm.Trim()))
                        invXML.Append("<Ten>" + tenbm + "</Ten>");
                }
                else
                    invXML.Append("<Ten>" + tenbm + "</Ten>");

                // Buyer tax code is optional and written unescaped.
                if (!string.IsNullOrEmpty(mTbl["BEN_MUA_MA_DV"].ToString()))
                    invXML.Append("<MST>" + mTbl["BEN_MUA_MA_DV"].ToString() + "</MST>");

                // For ordinary types each optional buyer field is written only when non-empty, in
                // this fixed order.
                if ((mParent != "05" && mParent != "06"))
                {
                    if (!string.IsNullOrEmpty(mTbl["BEN_MUA_DIA_CHI"].ToString()))
                        invXML.Append("<DChi>" + Common.ConvertXMLData(mTbl["BEN_MUA_DIA_CHI"].ToString()) + "</DChi>");
                    
                    if (!string.IsNullOrEmpty(mTbl["BEN_MUA_MA"].ToString()))
                        invXML.Append("<MKHang>" + Common.ConvertXMLData(mTbl["BEN_MUA_MA"].ToString()) + "</MKHang>");
                    if (!string.IsNullOrEmpty(mTbl["BEN_MUA_DIEN_THOAI"].ToString()))
                        invXML.Append("<SDThoai>" + Common.ConvertXMLData(mTbl["BEN_MUA_DIEN_THOAI"].ToString()) + "</SDThoai>");
                    if (!string.IsNullOrEmpty(mTbl["BEN_MUA_HO_TEN"].ToString()))
                        invXML.Append("<HVTNMHang>" + Common.ConvertXMLData(mTbl["BEN_MUA_HO_TEN"].ToString()) + "</HVTNMHang>");
                    if (!string.IsNullOrEmpty(mTbl["BEN_MUA_NGAN_HANG_TAI_KHOAN"].ToString()))
                        invXML.Append("<STKNHang>" + Common.ConvertXMLData(mTbl["BEN_MUA_NGAN_HANG_TAI_KHOAN"].ToString()) + "</STKNHang>");
                    if (!string.IsNullOrEmpty(mTbl["BEN_MUA_NGAN_HANG_TEN"].ToString()))
                        invXML.Append("<TNHang>" + Common.ConvertXMLData(mTbl["BEN_MUA_NGAN_HANG_TEN"].ToString()) + "</TNHang>");
                }
                else
                {
                    
                    if (mParent == "05" )
                    {
                        // Type 05 writes the receiving warehouse as DChi before the receiver name,
                        // and type 06 the other way round.
                        invXML.Append("<DChi>" + Common.ConvertXMLData(mTbl["MA_KHO_NHAP"].ToString()) + "</DChi>");
                        if (!string.IsNullOrEmpty(mTbl["NGUOI_NHAP_HANG"].ToString()))
                            invXML.Append("<HVTNNHang>" + Common.ConvertXMLData(mTbl["NGUOI_NHAP_HANG"].ToString()) + "</HVTNNHang>");
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(mTbl["NGUOI_NHAP_HANG"].ToString()))
                            invXML.Append("<HVTNNHang>" + Common.ConvertXMLData(mTbl["NGUOI_NHAP_HANG"].ToString()) + "</HVTNNHang>");

                        invXML.Append("<DChi>" + Common.ConvertXMLData(mTbl["MA_KHO_NHAP"].ToString()) + "</DChi>");
                    }

                }
                //Tùy chỉnh danh sách xuất xml tại hóa đơn
                
              
               sTTTTDC = CreateNoteExtension_TT68_HoaDon(3, mParent, xlyDieuChinh.ToString(), mTbl, dtECus, myds2, isShowMaSPTab, listTruongMR, false,1);

                // The buyer TTin list was just assigned, not appended, from the section 3
                // extension output. Customization and the MST Khac entry are added on top of it.
                customize_NoiDung = "";
                xmlCustomize = "";
                xmlCustomize = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, myds, myds1, connection, 3, ref customize_NoiDung, sTransaction, isSuDungTran);
                if (!string.IsNullOrEmpty(xmlCustomize))
                    sTTTTDC += xmlCustomize;
                else if (!string.IsNullOrEmpty(customize_NoiDung))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = customize_NoiDung;
                }

                // The alternative tax code is used only when the buyer has no regular tax code.
                if (mTbl["BEN_MUA_MA_DV"].ToString() == "" && mTbl["BEN_MUA_MST_KHAC"].ToString() != "")
                    sTTTTDC += "<TTin><TTruong>MST Khac</TTruong><KDLieu>string</KDLieu><DLieu>" + Common.ConvertXMLData(mTbl["BEN_MUA_MST_KHAC"].ToString()) + "</DLieu></TTin>";
                if (!string.IsNullOrEmpty(sTTTTDC))
                    invXML.Append("<TTKhac>" + sTTTTDC + "</TTKhac>");
                // Cleared so the totals section starts empty, apart from the 02/04 total entry set
                // there.
                sTTTTDC = "";
                invXML.Append("</NMua>");

                //dùng cho check hiển thị DSHHDVu: 1 hoàn toàn bảng kê, 0 hiển thị hàng hóa;
                bool bShowHHDV = false;

                // Summary-list mode emits one generic goods line instead of the real lines.
                // bShowHHDV is forced true so the totals block is written even for status 5.
                if (glb_isTHONG_BAO_BANG_KE == 1d && isBangKe_ShowHangChung)
                {
                    bShowHHDV = true;

                    invXML.Append("<DSHHDVu>");

                    //Add xml tuy chinh phan hang hoa
                    string customize_NoiDungHH = "";
                    // Non-empty customization output replaces the built-in single line entirely.
                    string customize_XmlHH = GoodsAddXMLCustomize_HangChung(dHoadonId, myds, myds1, connection, ref customize_NoiDungHH, sTransaction, isSuDungTran);
                    if (!string.IsNullOrEmpty(customize_XmlHH))
                        invXML.Append(customize_XmlHH);
                    else
                    {
                        invXML.Append("<HHDVu>");


                        invXML.Append("<TChat>1</TChat>");

                        invXML.Append("<STT>1</STT>");

                        if (mTbl["TEN_HANG_CHUNG"].ToString() != "")
                            invXML.Append("<THHDVu>" + Common.ConvertXMLData(mTbl["TEN_HANG_CHUNG"].ToString()) + "</THHDVu>");

                        // Amount = |round(TONG_TIEN_HANG − TONG_CHIET_KHAU, 6)|, for example
                        // 1,000,000 − 50,000 gives 950000. A stored −200 with no discount gives
                        // 200, so the sign is always dropped here.
                        invXML.Append("<ThTien>" + Math.Abs((Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_HANG"]) - Common.CheckNullNumber(mTbl["TONG_CHIET_KHAU"]), 6))).ToString() + "</ThTien>");

                        if (mParent == "01" || mParent == "03" || mParent == "08")
                        {
                            // Distinct VAT values across all lines. A rate is written only when
                            // exactly one exists: lines at 10 and 10 give "10%", while lines at 5
                            // and 10 give no TSuat.
                            DataTable taxGroupBangKe = myds1.Tables[0].DefaultView.ToTable(true, new string[] { "VAT" });
                            if (taxGroupBangKe.Rows.Count == 1)
                            {
                                int MaThue_BangKe = Common.CheckNullInt(taxGroupBangKe.Rows[0]["VAT"]);
                                string sLoaiTSXMLTongThue = "KHAC";
                                // Code mapping: 0 or more gives "n%", −1 gives KCT, −2 gives
                                // KKKNT. Any other negative becomes KHAC with the code, for
                                // example −3 gives "KHAC:-3%".
                                if (MaThue_BangKe >= 0)
                                    sLoaiTSXMLTongThue = MaThue_BangKe.ToString() + "%";
                                else if (MaThue_BangKe == -1)
                                    sLoaiTSXMLTongThue = "KCT";
                                else if (MaThue_BangKe == -2)
                                    sLoaiTSXMLTongThue = "KKKNT";
                                else
                                    sLoaiTSXMLTongThue = sLoaiTSXMLTongThue + ":" + MaThue_BangKe.ToString() + "%";
                                invXML.Append("<TSuat>" + sLoaiTSXMLTongThue + "</TSuat>");
                            }
                        }

                        invXML.Append("</HHDVu>");
                    }
                    invXML.Append("</DSHHDVu>");
                }
                else
                {
                    //Nếu có hàng hóa
                    if (myds1.Tables[0].Rows.Count > 0)
                    {
                        // Without any goods lines DSHHDVu is left out entirely, and bShowHHDV
                        // stays false.
                        invXML.Append("<DSHHDVu>");

                        foreach (DataRow tbl in myds1.Tables[0].Rows)
                        {
                            invXML.Append("<HHDVu>");

                            //5  là truong hop hoa don dieu chinh tang giam
                            int iTang = 1;
                            // Line sign: with status 5 a non-zero IS_DIEU_CHINH is used as the
                            // multiplier, for example −1 makes quantity 3 print as −3. With status
                            // 9 every line is −1, and otherwise it is 1.
                            if (xlyDieuChinh == 5 && Common.CheckNullInt(tbl["IS_DIEU_CHINH"]) != 0)
                                iTang = Common.CheckNullInt(tbl["IS_DIEU_CHINH"]);
                            else if(xlyDieuChinh ==9)
                                iTang = -1;
                            // Nature precedence: 1 by default, 2 for promotions, 3 for
                            // IS_DIEU_CHINH −1 outside status 5. A positive TINH_CHAT, when that
                            // column exists, overrides all of them because it is checked last.
                            string sTChat = "1";
                            if (tbl["IS_KHUYEN_MAI"].ToString() == "1")
                                sTChat = "2";
                            if (tbl["IS_DIEU_CHINH"].ToString() == "-1" && xlyDieuChinh != 5)
                                sTChat = "3";
                            if(myds1.Tables[0].Columns.Contains("TINH_CHAT") && Common.CheckNullInt(tbl["TINH_CHAT"])> 0)
                            {
                                sTChat = tbl["TINH_CHAT"].ToString();
                            }    

                            // Any line with a nature other than 4 allows the totals block for
                            // status 5 invoices.
                            if (sTChat != "4")
                                bShowHHDV = true;
                            invXML.Append("<TChat>" + sTChat + "</TChat>");

                            // STT is left out when the column is null.
                            if (tbl["STT"].ToString() != "")
                                invXML.Append("<STT>" + tbl["STT"].ToString() + "</STT>");

                            if (!string.IsNullOrEmpty(tbl["MA_HANG"].ToString()))
                                invXML.Append("<MHHDVu>" + Common.ConvertXMLData(tbl["MA_HANG"].ToString()) + "</MHHDVu>");
                            

                            string tenhh = tbl["TEN_HANG"].ToString();

                            // The goods name is always written, escaped and possibly empty.
                            invXML.Append("<THHDVu>" + Common.ConvertXMLData(tenhh) + "</THHDVu>");

                            string sTenDVT = tbl["TEN_DVT"].ToString();
                            string sTenDVT2 = tbl["TEN_DVT2"].ToString();
                            if (string.IsNullOrEmpty(sTenDVT))
                                sTenDVT = sTenDVT2;
                            // Unit name is trimmed and written only when something remains.
                            if (!string.IsNullOrEmpty(sTenDVT.Trim()))
                                invXML.Append("<DVTinh>" + Common.ConvertXMLData(sTenDVT.Trim()) + "</DVTinh>");

                            // Quantity and unit price are written only when the stored value is
                            // positive. The sign multiplier is applied after rounding to 6 places,
                            // so stored negatives never appear.
                            if (Common.CheckNullNumber(tbl["SO_LUONG"]) > 0
                                )
                                invXML.Append("<SLuong>" + (Math.Round(Common.CheckNullNumber(tbl["SO_LUONG"]), 6) * iTang).ToString() + "</SLuong>");
                            

                            if (Common.CheckNullNumber(tbl["DON_GIA"]) > 0
                                )
                                invXML.Append("<DGia>" + (Math.Round(Common.CheckNullNumber(tbl["DON_GIA"]), 6) * iTang).ToString() + "</DGia>");

                            if (mParent != "05" && mParent != "06")
                            {
                                // Discount rate and amount are written only when a positive
                                // discount amount exists, and never for types 05 and 06. The rate
                                // is rounded to 4 places and the amount to 6.
                                if (Common.CheckNullNumber(tbl["CHIET_KHAU_TIEN"]) > 0
                                    )
                                {
                                    invXML.Append("<TLCKhau>" + (Math.Round(Common.CheckNullNumber(tbl["CHIET_KHAU_PHAN_TRAM"]), 4) * iTang).ToString() + "</TLCKhau>");

                                    invXML.Append("<STCKhau>" + (Math.Round(Common.CheckNullNumber(tbl["CHIET_KHAU_TIEN"]), 6) * iTang).ToString() + "</STCKhau>");
                                }
                                
                            }
                            //Thue suat
                            if(sTChat != "4")
                            {
                                // Lines of nature 4 get no amount and no tax rate. For others the
                                // amount is THANH_TIEN times the sign, rounded to 6 places.
                                invXML.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(tbl["THANH_TIEN"])  * iTang, 6).ToString() + "</ThTien>");
                                if (mParent == "01" || mParent == "03" || mParent == "08")
                                {
                                    string sLoaiTSXML = "KHAC";
                                    int MaThue = Common.CheckNullInt(tbl["VAT"]);
                                    // IS_GIAM_TRU_30 is a percentage by which the line's VAT code
                                    // is reduced. A value of 0 or less keeps the plain rate.
                                    int giamThue30 = Common.CheckNullInt(tbl["IS_GIAM_TRU_30"]);
                                    if (MaThue >= 0)
                                    {
                                        sLoaiTSXML = MaThue.ToString() + "%";
                                        if (giamThue30 > 0)
                                        {
                                            // Reduced rate = (100 − reduction) × rate / 100. For
                                            // example 10 with 20 gives 8, written as "8%". 5 with
                                            // 30 gives 3.5, which goes through the KHAC formatting
                                            // below.
                                            decimal vatTemp = ((decimal)(100 - giamThue30) * (decimal)MaThue) / 100;
                                            if (vatTemp == 8)
                                                sLoaiTSXML = Common.CheckNullInt(vatTemp).ToString() + "%";
                                            else
                                            {
                                                // Splits the rate at "." (guaranteed by the en-US
                                                // culture). It prefixes the integer part with "0"
                                                // and pads the fraction to two digits, so 3.5
                                                // becomes "KHAC:03.50%" and a whole 7 becomes
                                                // "KHAC:07.00%".
                                                int dauSoThu = vatTemp.ToString().IndexOf(".");
                                                string le = "";
                                                string thapphan = "";
                                                if (dauSoThu >= 0)
                                                {
                                                    le = "0" + vatTemp.ToString().Substring(0, dauSoThu);
                                                    thapphan = vatTemp.ToString().Substring(dauSoThu + 1, vatTemp.ToString().Length - dauSoThu - 1);
                                                    thapphan = thapphan + (thapphan.Length <= 1 ? "0" : "");
                                                }
                                                else
                                                {
                                                    le = "0" + vatTemp.ToString();
                                                    thapphan = "00";
                                                }
                                                sLoaiTSXML = "KHAC:" + le + "." + thapphan + "%";
                                            }

                                        }

                                    }
                                    else if (MaThue == -1)
                                        sLoaiTSXML = "KCT";
                                    else if (MaThue == -2)
                                        sLoaiTSXML = "KKKNT";

                                    // Codes below −2 leave the bare "KHAC" value without a rate or
                                    // percent sign, unlike the summary-line mapping.
                                    invXML.Append("<TSuat>" + sLoaiTSXML + "</TSuat>");
                                }
                            }
                                

                            //Extension in xml
                            string sTenXMLHangHoa = "";
                            int isDieuChinhTang = Common.CheckNullInt(tbl["IS_DIEU_CHINH"]);


                            // TCDChinh is added only for statuses 5 and 9. The value is 2 for
                            // lines with IS_DIEU_CHINH −1 and 1 for +1, and any other value adds
                            // nothing.
                            if (isDieuChinhTang == 0 || (xlyDieuChinh != 5 && xlyDieuChinh != 9))
                                sTenXMLHangHoa = "";
                            else if (isDieuChinhTang == -1)
                                sTenXMLHangHoa = "<TTin><TTruong>TCDChinh</TTruong><KDLieu>numeric</KDLieu><DLieu>2</DLieu></TTin>";
                            else if (isDieuChinhTang == 1)
                                sTenXMLHangHoa = "<TTin><TTruong>TCDChinh</TTruong><KDLieu>numeric</KDLieu><DLieu>1</DLieu></TTin>";
                          
                            //Tùy chỉnh danh sách xuất xml tại hàng hóa
                            sTenXMLHangHoa += CreateNoteExtension_TT68_HoaDon(1, mParent, xlyDieuChinh.ToString(), tbl, dtECusHang, myds5, isShowMaSPTab1, listHangTruongMR, true, iTang);
                            // When the line config says to use extension nodes, the line's
                            // DHOADON_HANG_EXTENSION row is found by DHOADON_HANGID. Only the
                            // first match is turned into XML.
                            if (!bCheckNodeHang && isShowMaSPTab1.Length > 0)
                            {
                                DataRow[] drTyBy = myds5.Tables[0].Select("DHOADON_HANGID=" + tbl["DHOADON_HANGID"].ToString());

                                if (drTyBy.Length > 0)
                                {
                                    string _sTenXMLHangHoa = CreateNodeExtension_TT68(drTyBy.First(), listHangTruongMR);
                                    if (!string.IsNullOrEmpty(_sTenXMLHangHoa))
                                        sTenXMLHangHoa += _sTenXMLHangHoa;

                                }
                            }
                            string customize_NoiDungHH = "";
                            string customize_XmlHH = "";
                            // Per-line customization, appended after the extension entries. A
                            // message without XML sets the error but the line is still written.
                            customize_XmlHH = GoodsAddXMLCustomize_TT68(dHoadonId, myds, myds1, tbl, connection, ref customize_NoiDungHH, sTransaction, isSuDungTran);
                            if (!string.IsNullOrEmpty(customize_XmlHH))
                                sTenXMLHangHoa +=  customize_XmlHH;
                            else if (!string.IsNullOrEmpty(customize_NoiDungHH))
                            {
                                error = MsgLib.LoiXuatHoaDon;
                                error.Description = customize_NoiDungHH;
                            }

                            // The line TTKhac is written only when at least one entry was
                            // collected.
                            if (!string.IsNullOrEmpty(sTenXMLHangHoa))
                                invXML.Append("<TTKhac>" + sTenXMLHangHoa + "</TTKhac>");
                            invXML.Append("</HHDVu>");
                        }

                        invXML.Append("</DSHHDVu>");
                    }
                }

                //Tong hop thanh tien , tien thue
                if ((mParent != "05" && mParent != "06"))
                {
                    // Status 9 negates every total in this block.
                    int tangGiam = 1;
                    if (xlyDieuChinh == 9)
                        tangGiam = -1;
                    // The totals block is skipped only for status 5 invoices that have no lines,
                    // or whose lines are all of nature 4. Types 05 and 06 never get it.
                    if (xlyDieuChinh != 5 || ((xlyDieuChinh == 5 && myds1.Tables[0].Rows.Count > 0 && bShowHHDV)))
                    {
                        //ko phai hoa don dieu chinh dien tich bo sung
                        invXML.Append("<TToan>");

                        // The per-rate summary exists only for types 01, 03 and 08.
                        if (mParent == "01" || mParent == "03" || mParent == "08")
                        {
                            invXML.Append("<THTTLTSuat>");

                            DataRow[] foundAuthors;
                            //Truyền dữ liệu tổng tiền theo từng loại thuế
                            //Hóa đơn không tính thuế
                            foundAuthors = myds1.Tables[0].Select("VAT=-2");
                            // A rate group appears when at least one line has that VAT code. Its
                            // amounts come from the header's stored totals, not from the lines.
                            if (foundAuthors.Length > 0)
                            {
                                invXML.Append("<LTSuat><TSuat>KKKNT</TSuat>");
                                invXML.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE"]) * tangGiam, 6).ToString() + "</ThTien>");
                                invXML.Append("<TThue>0</TThue>");
                                invXML.Append("</LTSuat>");
                            }

                            foundAuthors = myds1.Tables[0].Select("VAT=-1");
                            if (foundAuthors.Length > 0)
                            {
                                invXML.Append("<LTSuat><TSuat>KCT</TSuat>");
                                invXML.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_HANG_KHONG_CHIU_THUE"]) * tangGiam, 6).ToString() + "</ThTien>");
                                invXML.Append("<TThue>0</TThue>");
                                invXML.Append("</LTSuat>");
                            }

                            foundAuthors = myds1.Tables[0].Select("VAT=0");
                            if (foundAuthors.Length > 0)
                            {
                                invXML.Append("<LTSuat><TSuat>0%</TSuat>");
                                invXML.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_HANG_0"]) * tangGiam, 6).ToString() + "</ThTien>");
                                invXML.Append("<TThue>0</TThue>");
                                invXML.Append("</LTSuat>");
                            }

                            // Lines with a tax reduction force totals for that rate to be rebuilt
                            // from line amounts, because the header totals for 5% and 10% would
                            // mix reduced and unreduced lines.
                            DataRow[] groupVAT30 = myds1.Tables[0].Select("IS_GIAM_TRU_30>0");

                            if (groupVAT30.Length == 0)
                            {
                                // No reduced lines: the 5% and 10% groups come straight from
                                // header totals. Other positive rates get no group in either
                                // branch.
                                foundAuthors = myds1.Tables[0].Select("VAT=5");
                                if (foundAuthors.Length > 0)
                                {
                                    invXML.Append("<LTSuat><TSuat>5%</TSuat>");
                                    invXML.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_HANG_5"]) * tangGiam, 6).ToString() + "</ThTien>");
                                    invXML.Append("<TThue>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_THUE_5"]) * tangGiam, 6).ToString() + "</TThue>");
                                    invXML.Append("</LTSuat>");
                                }

                                foundAuthors = myds1.Tables[0].Select("VAT=10");
                                if (foundAuthors.Length > 0)
                                {
                                    invXML.Append("<LTSuat><TSuat>10%</TSuat>");
                                    invXML.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_HANG_10"]) * tangGiam, 6).ToString() + "</ThTien>");
                                    invXML.Append("<TThue>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_THUE_10"]) * tangGiam, 6).ToString() + "</TThue>");
                                    invXML.Append("</LTSuat>");
                                }
                            }
                            else
                            {
                                foundAuthors = myds1.Tables[0].Select("VAT=5");
                                if (foundAuthors.Length > 0)
                                {
                                    DataRow[] temp5Auth = myds1.Tables[0].Select("VAT=5 and IS_GIAM_TRU_30>0");
                                    // With no reduced 5% lines, the header totals are still valid
                                    // for the 5% group.
                                    if (temp5Auth.Length == 0)
                                    {
                                        invXML.Append("<LTSuat><TSuat>5%</TSuat>");
                                        invXML.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_HANG_5"]) * tangGiam, 6).ToString() + "</ThTien>");
                                        invXML.Append("<TThue>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_THUE_5"]) * tangGiam, 6).ToString() + "</TThue>");
                                        invXML.Append("</LTSuat>");
                                    }
                                    else
                                    {
                                        // Some 5% lines are reduced: the 5% group sums only the
                                        // unreduced lines, and reduced ones appear in their own
                                        // group further down. If every 5% line is reduced, no 5%
                                        // group is written here.
                                        DataRow[] table5Auths = myds1.Tables[0].Select("VAT=5 and (IS_GIAM_TRU_30=0 or IS_GIAM_TRU_30 is null)");
                                        if (table5Auths.Length > 0)
                                        {
                                            decimal vatTien5 = 0, thanhTien5 = 0;
                                            for (int i = 0; i < table5Auths.Length; i++)
                                            {
                                                int iTang = 1;
                                                if (xlyDieuChinh == 5 && Common.CheckNullInt(table5Auths[i]["IS_DIEU_CHINH"]) != 0)
                                                    iTang = Common.CheckNullInt(table5Auths[i]["IS_DIEU_CHINH"]);
                                                // Each row's amounts take its IS_DIEU_CHINH sign
                                                // under status 5 before the block-wide sign. For
                                                // example +1000 and −300 sum to 700, and status 9
                                                // would then give −700.
                                                vatTien5 += (Common.CheckNullNumberD(table5Auths[i]["VAT_TIEN"]) * iTang);
                                                thanhTien5 += (Common.CheckNullNumberD(table5Auths[i]["THANH_TIEN"]) * iTang);
                                            }
                                            invXML.Append("<LTSuat><TSuat>5%</TSuat>");
                                            invXML.Append("<ThTien>" + Math.Round(thanhTien5 * tangGiam, 6).ToString() + "</ThTien>");
                                            invXML.Append("<TThue>" + Math.Round(vatTien5 * tangGiam, 6).ToString() + "</TThue>");
                                            invXML.Append("</LTSuat>");
                                        }
                                    }
                                }
                                foundAuthors = myds1.Tables[0].Select("VAT=10");
                                if (foundAuthors.Length > 0)
                                {
                                    DataRow[] temp10Auth = myds1.Tables[0].Select("VAT=10 and IS_GIAM_TRU_30>0");
                                    if (temp10Auth.Length == 0)
                                    {
                                        invXML.Append("<LTSuat><TSuat>10%</TSuat>");
                                        invXML.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_HANG_10"]) * tangGiam, 6).ToString() + "</ThTien>");
                                        invXML.Append("<TThue>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_THUE_10"]) * tangGiam, 6).ToString() + "</TThue>");
                                        invXML.Append("</LTSuat>");
                                    }
                                    else
                                    {
                                        // Same split as for 5%: only unreduced 10% lines are
                                        // summed here.
                                        DataRow[] table10Auths = myds1.Tables[0].Select("VAT=10 and (IS_GIAM_TRU_30=0 or IS_GIAM_TRU_30 is null)");
                                        if (table10Auths.Length > 0)
                                        {
                                            decimal vatTien10 = 0, thanhTien10 = 0;
                                            for (int i = 0; i < table10Auths.Length; i++)
                                            {
                                                int iTang = 1;
                                                if (xlyDieuChinh == 5 && Common.CheckNullInt(table10Auths[i]["IS_DIEU_CHINH"]) != 0)
                                                    iTang = Common.CheckNullInt(table10Auths[i]["IS_DIEU_CHINH"]);
                                                vatTien10 += (Common.CheckNullNumberD(table10Auths[i]["VAT_TIEN"]) * iTang);
                                                thanhTien10 += (Common.CheckNullNumberD(table10Auths[i]["THANH_TIEN"]) * iTang);
                                            }
                                            invXML.Append("<LTSuat><TSuat>10%</TSuat>");
                                            invXML.Append("<ThTien>" + Math.Round(thanhTien10 * tangGiam, 6).ToString() + "</ThTien>");
                                            invXML.Append("<TThue>" + Math.Round(vatTien10 * tangGiam, 6).ToString() + "</TThue>");
                                            invXML.Append("</LTSuat>");
                                        }
                                    }
                                }
                                // The reduction percentage comes from the first reduced line only.
                                // Later reduced groups select lines with exactly this percentage.
                                int isGiamLuong30 = Common.CheckNullInt(groupVAT30[0]["IS_GIAM_TRU_30"]);
                                // Every line is reduced: one group is written with the first
                                // reduced line's rate, and its amounts come from header totals.
                                if (groupVAT30.Length == myds1.Tables[0].Rows.Count)
                                {
                                    decimal VATtemp = Common.CheckNullInt(groupVAT30[0]["VAT"]);
                                    decimal vatTemp = ((decimal)(100 - isGiamLuong30) * VATtemp) / 100;
                                    string sTSuat = "";
                                    if (vatTemp == 8)
                                        sTSuat = Common.CheckNullInt(vatTemp).ToString();
                                    else
                                    {
                                        int dauSoThu = vatTemp.ToString().IndexOf(".");
                                        string le = "";
                                        string thapphan = "";
                                        if (dauSoThu >= 0)
                                        {
                                            le = "0" + vatTemp.ToString().Substring(0, dauSoThu);
                                            thapphan = vatTemp.ToString().Substring(dauSoThu + 1, vatTemp.ToString().Length - dauSoThu - 1);
                                            thapphan = thapphan + (thapphan.Length <= 1 ? "0" : "");
                                        }
                                        else
                                        {
                                            le = "0" + vatTemp.ToString();
                                            thapphan = "00";
                                        }
                                        sTSuat = "KHAC:" + le + "." + thapphan;
                                    }
                                    invXML.Append("<LTSuat><TSuat>" + sTSuat + "%</TSuat>");
                                    // A reduced rate above 5 takes the 10% header totals,
                                    // otherwise the 5% ones. For example 10 with 20 gives 8, so
                                    // TONG_TIEN_HANG_10 and TONG_TIEN_THUE_10 are used.
                                    if(vatTemp > 5)
                                    {
                                        invXML.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_HANG_10"]) * tangGiam, 6).ToString() + "</ThTien>");
                                        invXML.Append("<TThue>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_THUE_10"]) * tangGiam, 6).ToString() + "</TThue>");
                                    }
                                    else
                                    {
                                        invXML.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_HANG_5"]) * tangGiam, 6).ToString() + "</ThTien>");
                                        invXML.Append("<TThue>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_THUE_5"]) * tangGiam, 6).ToString() + "</TThue>");
                                    }
                                   
                                    invXML.Append("</LTSuat>");
                                }
                                else
                                {
                                    // Mixed case: one reduced group per distinct VAT code. Each
                                    // group sums only the lines carrying both that code and the
                                    // first line's reduction. Example: A at 10% reduced 20
                                    // (1000/80) and B at 10% unreduced (500/50) give a 10% group
                                    // 500/50 and an "8%" group 1000/80.
                                    var taxGroup = myds1.Tables[0].DefaultView.ToTable(true, new string[] { "VAT" });
                                    for (int i = 0; i < taxGroup.Rows.Count; i++)
                                    {
                                        int VATtemp = Common.CheckNullInt(taxGroup.Rows[i]["VAT"]);
                                        DataRow[] groupAuths = myds1.Tables[0].Select("VAT=" + VATtemp.ToString() + " AND IS_GIAM_TRU_30=" + isGiamLuong30.ToString());
                                        if (groupAuths.Length > 0)
                                        {
                                            string sTSuat = "";
                                            decimal vatTien = 0, thanhTien = 0;
                                            for (int i1 = 0; i1 < groupAuths.Length; i1++)
                                            {
                                                int iTang = 1;
                                                if (xlyDieuChinh == 5 && Common.CheckNullInt(groupAuths[i1]["IS_DIEU_CHINH"]) != 0)
                                                    iTang = Common.CheckNullInt(groupAuths[i1]["IS_DIEU_CHINH"]);
                                                vatTien += (Common.CheckNullNumberD(groupAuths[i1]["VAT_TIEN"]) * iTang);
                                                thanhTien += (Common.CheckNullNumberD(groupAuths[i1]["THANH_TIEN"]) * iTang);
                                            }

                                            // Same rate formatting as the line level. The percent
                                            // sign is appended when the group is written rather
                                            // than stored in sTSuat.
                                            decimal vatTemp = ((decimal)(100 - isGiamLuong30) * VATtemp) / 100;
                                            if (vatTemp == 8)
                                                sTSuat = Common.CheckNullInt(vatTemp).ToString();
                                            else
                                            {
                                                int dauSoThu = vatTemp.ToString().IndexOf(".");
                                                string le = "";
                                                string thapphan = "";
                                                if (dauSoThu >= 0)
                                                {
                                                    le = "0" + vatTemp.ToString().Substring(0, dauSoThu);
                                                    thapphan = vatTemp.ToString().Substring(dauSoThu + 1, vatTemp.ToString().Length - dauSoThu - 1);
                                                    thapphan = thapphan + (thapphan.Length <= 1 ? "0" : "");
                                                }
                                                else
                                                {
                                                    le = "0" + vatTemp.ToString();
                                                    thapphan = "00";
                                                }
                                                sTSuat = "KHAC:" + le + "." + thapphan;
                                            }

                                            invXML.Append("<LTSuat><TSuat>" + sTSuat + "%</TSuat>");
                                            invXML.Append("<ThTien>" + Math.Round(thanhTien * tangGiam, 6).ToString() + "</ThTien>");
                                            invXML.Append("<TThue>" + Math.Round(vatTien * tangGiam, 6).ToString() + "</TThue>");
                                            invXML.Append("</LTSuat>");
                                        }
                                    }
                                }
                            }
                            invXML.Append("</THTTLTSuat>");

                            // Grand totals before and of tax come from header columns, signed by
                            // the block-wide multiplier.
                            invXML.Append("<TgTCThue>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_HANG"]) * tangGiam, 6).ToString() + "</TgTCThue>");
                            invXML.Append("<TgTThue>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_THUE"]) * tangGiam, 6).ToString() + "</TgTThue>");

                            
                        }
                        else if (mParent == "02" || mParent == "04")
                             sTTTTDC = "<TTin><TTruong>Tổng tiền hàng</TTruong><KDLieu>numeric</KDLieu><DLieu>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_TIEN_HANG"]) * tangGiam, 6).ToString() + "</DLieu></TTin>";

                        // The other-fees list is written only for a positive fee total, and always
                        // under a single fixed fee name.
                        if (Common.CheckNullNumber(mTbl["TONG_PHI_KHAC"]) > 0d)
                        {
                            invXML.Append("<DSLPhi>");
                            invXML.Append("<LPhi>");
                            invXML.Append("<TLPhi>Phí khác</TLPhi>");
                            invXML.Append("<TPhi>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_PHI_KHAC"]) * tangGiam, 6).ToString() + "</TPhi>");
                            invXML.Append("</LPhi>");
                            invXML.Append("</DSLPhi>");
                        }
                        // The total discount is written only when positive.
                        if (Common.CheckNullNumber(mTbl["TONG_CHIET_KHAU"]) > 0d)
                            invXML.Append("<TTCKTMai>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_CHIET_KHAU"]) * tangGiam, 6).ToString() + "</TTCKTMai>");

                        invXML.Append("<TgTTTBSo>" + Math.Round(Common.CheckNullNumber(mTbl["TONG_THANH_TOAN"]) *tangGiam,6).ToString() + "</TgTTTBSo>");

                        var sumbychart = Common.CheckNullString(mTbl["TONG_THANH_TOAN_BANG_CHU"].ToString());
                        // The words are rewritten by DocTienAm only for status 5 with a negative
                        // payable total, a non-empty setting and non-empty stored words. Otherwise
                        // the stored text is written unescaped.
                        if (mTbl["TRANG_THAI_DIEU_CHINH"].ToString() == "5" && Common.CheckNullNumber(mTbl["TONG_THANH_TOAN"]) < 0 && !string.IsNullOrEmpty(glbIsDocTienAmBangChu) && sumbychart != "")
                        {
                            sumbychart = DocTienAm(glbIsDocTienAmBangChu, sumbychart);
                        }
                        invXML.Append("<TgTTTBChu>" + sumbychart + "</TgTTTBChu>");

                        //Tùy chỉnh danh sách xuất xml tại tổng hợp
                        sTTTTDC += CreateNoteExtension_TT68_HoaDon(4, mParent, xlyDieuChinh.ToString(), mTbl, dtECus,
                            myds2, isShowMaSPTab, listTruongMR, false,tangGiam);

                        // For types 02 and 04, sTTTTDC already holds the "Tổng tiền hàng" entry,
                        // so it leads this TTKhac ahead of the section 4 extension and
                        // customization output.
                        customize_NoiDung = "";
                        xmlCustomize = "";
                        xmlCustomize = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, myds, myds1, connection, 4, ref customize_NoiDung, sTransaction, isSuDungTran);
                        if (!string.IsNullOrEmpty(xmlCustomize))
                            sTTTTDC += xmlCustomize;
                        else if (!string.IsNullOrEmpty(customize_NoiDung))
                        {
                            error = MsgLib.LoiXuatHoaDon;
                            error.Description = customize_NoiDung;
                        }

                        if (!string.IsNullOrEmpty(sTTTTDC))
                            invXML.Append("<TTKhac>" + sTTTTDC + "</TTKhac>");
                        sTTTTDC = "";


                        // TToan closes inside the status guard, so skipped invoices have no TToan
                        // element at all.
                        invXML.Append("</TToan>");
                    }
                }

                invXML.Append("</NDHDon>");

                #region Thông tin khác
                // "BK" marks an invoice flagged for the summary list but built with its real lines
                // (isBangKe_ShowHangChung false). Everything else is "HD".
                string loaiHienThi = "HD";
                if ((glb_isTHONG_BAO_BANG_KE == 1d) && !isBangKe_ShowHangChung)
                    loaiHienThi = "BK";
                // This closing TTKhac is always written and always contains at least the
                // display-type entry.
                invXML.Append("<TTKhac>");
                if (!string.IsNullOrEmpty(TncnDiaDiem))
                {
                    invXML.Append("<TTin><TTruong>Dia diem xuat CTTNCN</TTruong><KDLieu>string</KDLieu><DLieu>" + TncnDiaDiem + "</DLieu></TTin>");

                }
                invXML.Append("<TTin><TTruong>Loại hiển thị</TTruong><KDLieu>string</KDLieu><DLieu>" + loaiHienThi + "</DLieu></TTin>");
                // Section 5 extension output is appended directly here because this block already
                // has its own TTKhac wrapper.
                sTTTTDC = CreateNoteExtension_TT68_HoaDon(5, mParent, xlyDieuChinh.ToString(), mTbl, dtECus, myds2, isShowMaSPTab, listTruongMR, false,1);
                if (!string.IsNullOrEmpty(sTTTTDC))
                    invXML.Append(sTTTTDC);

                // When header config asks for extension nodes, the whole header extension data set
                // is converted and appended.
                if (!bCheckNode && isShowMaSPTab.Length > 0)
                {
                    string _sTenXMLHangHoa = CreateNodeExtension_TT68(myds2, listTruongMR);
                    if (!string.IsNullOrEmpty(_sTenXMLHangHoa))
                        invXML.Append(_sTenXMLHangHoa);

                }
                string customize_NoiDung5 = "";
                string xmlCustomize5 = "";
                //add từ mapping giao diện tùy chỉnh
                xmlCustomize5 = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, myds, myds1, connection, 5, ref customize_NoiDung5, sTransaction, isSuDungTran);
                if (!string.IsNullOrEmpty(xmlCustomize5))
                    invXML.Append(xmlCustomize5);
                else if (!string.IsNullOrEmpty(customize_NoiDung5))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = customize_NoiDung5;
                }
                invXML.Append("</TTKhac>");
                #endregion

                invXML.Append("</DLHDon>");

                // MCCQT sits after DLHDon closes but still inside HDon, and only when SO_XAC_THUC
                // is non-empty.
                if (!string.IsNullOrEmpty(mTbl["SO_XAC_THUC"].ToString()))
                {
                    invXML.Append("<MCCQT>"+ mTbl["SO_XAC_THUC"].ToString() +"</MCCQT>");
                }

                invXML.Append("</HDon>");

                return invXML.ToString();
            }
            catch (Exception ex)
            {
                // Any failure, such as a missing header row or a column absent from a result set,
                // discards the partial XML. The exception message is kept as the error
                // description.
                error = MsgLib.LoiXuatHoaDon;
                error.Description = ex.Message;
                return "";
            }
            finally
            {
                // In connection mode the connection is closed even if it was already open when
                // passed in. In transaction mode it is never touched.
                if(isSuDungTran == 0)
                    connection.Close();
                // Restores the culture captured at entry, on both the success and the failure
                // path.
                Thread.CurrentThread.CurrentCulture = loggedCulture;
            }
        }
    }
}
