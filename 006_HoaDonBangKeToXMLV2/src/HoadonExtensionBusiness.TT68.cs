/*
 * Builds the XML text of one electronic invoice in the TT68 layout for the invoice whose DHOADONID
 * is given. It reads the header, detail lines, lookup parameters and optional extension fields
 * from SQL Server through one connection. CreateHDDTXML_TT68 fills a StringBuilder section by
 * section: general info, seller, buyer, goods lines, totals and a trailing TTKhac. At each section
 * it asks CreateNoteExtension_TT68_HoaDon and InvoiceMasterAddXMLCustomize_TT68 (or
 * GoodsAddXMLCustomize_TT68 per line) for extra content, chosen by a position number from 1 to 5.
 * The thread culture is en-US for the whole build and is restored afterwards, and the connection
 * is closed on exit; failures are reported through the ref MsgError, and an exception yields an
 * empty string.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Text;
using System.Threading;
using System.Data.SqlClient;
using System.Linq;

namespace HoaDonBangKeToXML_V2
{
    public static partial class HoadonExtensionBusiness
    {

        #region tt68
        /// <summary>
        /// Xuat HDDT Theo mau Tt68
        /// </summary>
        /// <param name="dHoadonId"></param>
        /// <param name="error"></param>
        /// <param name="connection"></param>
        /// <param name="glbUrlWebTraCuu"></param>
        /// <param name="isBangKe_ShowHangChung"></param>
        /// <param name="glbIsSuDungHoaDonExtension"></param>
        /// <returns></returns>
        public static string CreateHDDTXML_TT68(decimal dHoadonId, ref MsgError error, SqlConnection connection, string glbUrlWebTraCuu, bool isBangKe_ShowHangChung = true, int glbIsSuDungHoaDonExtension = 0)
        {
            // Saves the caller's culture so the finally block can restore it. en-US is set so that
            // doubles concatenated into the XML use a dot as the decimal separator (1234.5 rather
            // than 1234,5), and so that DateTime.TryParse below reads dates with en-US rules.
            CultureInfo current = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");

            // These datasets stay null unless their query runs. The two extension sets are only
            // loaded when matching extension configuration rows are found further down, so later
            // reads of them sit behind the same tag-array checks.
            DataSet hoadonDataSet = null;
            DataSet hanghoaDataSet = null;
            DataSet extensionDataSet = null;
            DataSet extensionHangDataSet = null;
            DataSet cauhinhmorongDataSet = null;
            DataSet urlTraCuuTaoTuSysPara = null;
            string strRet = string.Empty;

            try
            {
                // Opens the connection only if needed; the finally block closes it
                // unconditionally, so a caller that passed an already open connection gets it back
                // closed.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                //Lấy thông tin master
                string strSQL = "";
                strSQL = string.Format("SELECT a.*,b.TEN_LOAI_HOA_DON,c.TEN_HINHTHUCTT FROM DHOADON a left join SLOAI_HOA_DON b on a.MA_LOAI_HOA_DON=b.MA_LOAI_HOA_DON left join SHINHTHUCTT c on a.HINH_THUC_TT =c.MA_HINHTHUCTT WHERE DHOADONID = {0}", dHoadonId);

                // Rows[0] assumes the invoice exists. With no row an exception is thrown and
                // caught below, and the method returns an empty string with LoiXuatHoaDon set.
                hoadonDataSet = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL);
                string maLoaiHoadon = hoadonDataSet.Tables[0].Rows[0]["MA_LOAI_HOA_DON"].ToString();
                // For type 07 the header is read again with DHOADON_TNCN joined in and
                // hoadonDataSet is replaced. Every later read of the master row, including the
                // customize hooks that receive hoadonDataSet, then sees the joined columns.
                if (maLoaiHoadon == "07")//hóa đơn tncn
                {
                    strSQL = string.Format("SELECT a.*,b.TEN_LOAI_HOA_DON,c.TEN_HINHTHUCTT,d.* FROM DHOADON a left join SLOAI_HOA_DON b on a.MA_LOAI_HOA_DON=b.MA_LOAI_HOA_DON left join SHINHTHUCTT c on a.MA_HINHTHUCTT =c.MA_HINHTHUCTT left join DHOADON_TNCN d on a.DHOADONID =d.DHOADONID  WHERE a.DHOADONID = {0}", dHoadonId);
                    hoadonDataSet = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL);
                }
                DataRow xml_Master = hoadonDataSet.Tables[0].Rows[0];
                // THONG_BAO_BANG_KE equal to 1 selects the single summary goods line (together
                // with isBangKe_ShowHangChung) and also sets the display type to BK at the end.
                double isShowHangChung = Common.CheckNullNumber(hoadonDataSet.Tables[0].Rows[0]["THONG_BAO_BANG_KE"]);

                //Lấy thông tin chi tiết hóa đơn
                strSQL = string.Format("SELECT h.*, s.TEN_DVT As TEN_DVT2 FROM DHOADON_HANG h LEFT JOIN SDVT s ON h.MA_DVT=s.MA_DVT WHERE DHOADONID={0}", dHoadonId);
                hanghoaDataSet = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL);

                string diaDiemXuatCTTN = "";
                // Reads both parameters for the seller's MA_DV in one query, with the seller code
                // bound as a parameter.
                strSQL = "SELECT A.ECUSSTRING,A.CODE FROM SYSPARA  A  WHERE A.MA_DV = @MaDv AND (A.CODE='URL_WEB_TRA_CUU' OR A.CODE='TncnDiaDiem' )";
                urlTraCuuTaoTuSysPara = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL, new SqlParameter("@MaDv", Common.CheckNullString(hoadonDataSet.Tables[0].Rows[0]["BEN_BAN_MA_DV"])));
                foreach (DataRow row in urlTraCuuTaoTuSysPara.Tables[0].Rows)
                {
                    //lấy đường dẫn url gửi qua webservie,nếu không dự vào URL_TRA_CUU_HOA_DON tạo từ syspara
                    if (Common.CheckNullString(row["CODE"]) == "URL_WEB_TRA_CUU" && string.IsNullOrEmpty(glbUrlWebTraCuu))
                    {
                        glbUrlWebTraCuu = Common.CheckNullString(row["ECUSSTRING"]);
                    }
                    else if (Common.CheckNullString(row["CODE"]) == "TncnDiaDiem" && maLoaiHoadon == "07")
                    {
                        // The issuing location is kept only for type 07. It stays empty otherwise,
                        // and the matching TTin at the end is then skipped.
                        diaDiemXuatCTTN = Common.CheckNullString(row["ECUSSTRING"]);

                    }

                }
                // The payment method name comes from the SHINHTHUCTT join; when the join finds
                // nothing, the raw HINH_THUC_TT value is XML-escaped and used instead.
                var tenHinhThucTT = hoadonDataSet.Tables[0].Rows[0]["TEN_HINHTHUCTT"].ToString();
                if (string.IsNullOrEmpty(tenHinhThucTT))
                    tenHinhThucTT = Common.ConvertXMLData(hoadonDataSet.Tables[0].Rows[0]["HINH_THUC_TT"].ToString());
                //Lấy cấu hình mở rộng
                if (glbIsSuDungHoaDonExtension == 1)
                {
                    // Extension configuration is loaded only when the caller passes 1. Any other
                    // value runs a query whose WHERE 1 = 0 returns the table's columns with no
                    // rows, so the Select calls below find nothing and no extension data is read.
                    strSQL = "Select * from DCAUHINH_MORONG where   MA_DV = @MaDv";
                }
                else
                {
                    strSQL = string.Format("Select * from DCAUHINH_MORONG where 1 =0");
                }
                // The @MaDv parameter is passed in both cases; the WHERE 1 = 0 text simply does
                // not reference it.
                cauhinhmorongDataSet = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL, new SqlParameter("@MaDv", Common.CheckNullString(hoadonDataSet.Tables[0].Rows[0]["BEN_BAN_MA_DV"])));
                // Splits the configuration into header (DHOADON) and line (DHOADON_HANG) rows.
                // Only the first row of each is turned into an active field list by
                // GetColumnActive.
                DataRow[] tagHoadonMaster = cauhinhmorongDataSet.Tables[0].Select("BANG_DU_LIEU='DHOADON'");
                DataRow[] tagHoaDonHang = cauhinhmorongDataSet.Tables[0].Select("BANG_DU_LIEU='DHOADON_HANG'");
                var tagHoadonMasterActive = new List<TruongMoRong>();
                var tagHoadonHangActive = new List<TruongMoRong>();

                // Header extension values are fetched only when a header configuration row exists,
                // which otherwise keeps extensionDataSet null. The same pairing holds for the line
                // extension set below.
                if (tagHoadonMaster.Length > 0)
                {
                    tagHoadonMasterActive = GetColumnActive(tagHoadonMaster[0]);
                    //Lấy hóa đơn extension
                    strSQL = string.Format("SELECT * FROM DHOADON_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    extensionDataSet = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL);
                }

                if (tagHoaDonHang.Length > 0)
                {
                    tagHoadonHangActive = GetColumnActive(tagHoaDonHang[0]);
                    //Lấy hóa đơn extension hàng
                    strSQL = string.Format("SELECT * FROM DHOADON_HANG_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    extensionHangDataSet = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSQL);
                }

                // Tạo ra thẻ TEN_LOAI_HOA_DON
                var strKieuHoaDon = xml_Master["TEN_LOAI_HOA_DON"].ToString();
                // A missing invoice type name falls back to the fixed VAT invoice title.
                if (string.IsNullOrEmpty(strKieuHoaDon))
                    strKieuHoaDon = "Hóa đơn giá trị gia tăng";

                // get Table config xml
                DataTable tableConfigMaster = null;
                DataTable tableConfigMasterItem = null;
                bool isMasterHasData = true;
                bool isItemHasData = true;
                // Fills the seller's XML configuration tables for header and lines, and the two
                // flags, by reference. The flags start true; when false, the code appends raw
                // extension nodes itself, per line and in the trailing TTKhac.
                Common.GetTableConfigXML(connection, xml_Master["BEN_BAN_MA_DV"].ToString(), ref tableConfigMaster, ref tableConfigMasterItem, ref isMasterHasData, ref isItemHasData);

                StringBuilder strHtmlSB = new StringBuilder("");
                // The document is built as plain text by appending strings in order, so the order
                // of Append calls is the element order in the output. The root declares the ds
                // prefix for the XML-DSig namespace.
                strHtmlSB.Append("<?xml version='1.0' encoding='utf-8'?>");
                strHtmlSB.Append("<HDon xmlns:ds='http://www.w3.org/2000/09/xmldsig#'>");
                strHtmlSB.Append("<DLHDon id='data68'>");
                strHtmlSB.Append("<TTChung>");
                strHtmlSB.Append("<PBan>1.0.0</PBan>");
                strHtmlSB.Append("<THDon>" + strKieuHoaDon + "</THDon>");
                strHtmlSB.Append("<KHMSHDon>" + xml_Master["MAU_SO"].ToString() + "</KHMSHDon>");
                strHtmlSB.Append("<KHHDon>" + xml_Master["KY_HIEU"].ToString() + "</KHHDon>");
                strHtmlSB.Append("<SHDon>" + xml_Master["SO_HOA_DON"].ToString() + "</SHDon>");
                DateTime ngayhoadon;
                // NGAY_HOA_DON is parsed under the en-US culture set above and written as
                // yyyy-MM-dd. An unparsable or empty value yields an empty TDLap element rather
                // than an error.
                if (DateTime.TryParse(Common.CheckNullString(xml_Master["NGAY_HOA_DON"]), out ngayhoadon))
                {
                    strHtmlSB.Append("<TDLap>" + ngayhoadon.ToString("yyyy-MM-dd") + "</TDLap>");
                }
                else
                {
                    strHtmlSB.Append("<TDLap></TDLap>");
                }
                // tChat keeps the stored adjustment status; it drives the replacement block and is
                // passed as text to the extension builders. tChatBangKe is what appears in Tchat,
                // so a stored 6 is written as 7 but still reaches CreateNoteExtension_TT68_HoaDon
                // as 6.
                int tChat = Common.CheckNullInt(xml_Master["TRANG_THAI_DIEU_CHINH"]);
                int tChatBangKe = tChat;
                if (tChatBangKe == 6) tChatBangKe = 7;
                strHtmlSB.Append("<Tchat>" + tChatBangKe + "</Tchat>");
                // For status 3 or 5, the original invoice reference (form, symbol, number and
                // date) is added after HTHDBTThe; the date follows the same empty-on-failure rule
                // as TDLap.
                if (tChat == 3 || tChat == 5)
                {
                    strHtmlSB.Append("<HTHDBTThe>1</HTHDBTThe>");
                    DateTime ngayHDG;
                    if (DateTime.TryParse(Common.CheckNullString(xml_Master["NGAY_HOA_DON_GOC"]), out ngayHDG))
                    {
                        strHtmlSB.Append("<TDLHDBTThe>" + ngayHDG.ToString("yyyy-MM-dd") + "</TDLHDBTThe>");
                    }
                    else
                    {
                        strHtmlSB.Append("<TDLHDBTThe></TDLHDBTThe>");
                    }


                    strHtmlSB.Append("<KHMSHDBTThe>" + xml_Master["MAU_SO_GOC"].ToString() + "</KHMSHDBTThe>");
                    strHtmlSB.Append("<KHHDBTThe>" + xml_Master["KY_HIEU_GOC"].ToString() + "</KHHDBTThe>");
                    strHtmlSB.Append("<SHDBTThe>" + xml_Master["SO_HOA_DON_GOC"].ToString() + "</SHDBTThe>");
                }
                strHtmlSB.Append("<DVTTe>" + xml_Master["MA_NT"].ToString() + "</DVTTe>");
                // The exchange rate is rounded to 2 decimals whereas amounts elsewhere use 4; for
                // example 23456.789 becomes 23456.79.
                strHtmlSB.Append("<TGia>" + Math.Round(Common.CheckNullNumber(xml_Master["TY_GIA"]), 2) + "</TGia>");

                string note;

                #region "TTKHAC fields"
                string strAltxml;
                string strErrorAddXml;

                strAltxml = "";
                // Position 1 collects extension notes for the general-information section.
                // CreateNoteExtension_TT68_HoaDon receives the master row, the configuration
                // table, the extension data and the active fields, and returns ready XML.
                note = CreateNoteExtension_TT68_HoaDon(1, maLoaiHoadon, tChat.ToString(), xml_Master, tableConfigMaster, extensionDataSet, tagHoadonMaster, tagHoadonMasterActive);
                strErrorAddXml = "";
                // The customize hook's output is appended to the note. Only when it returns
                // nothing is strErrorAddXml checked; an error there is recorded in error while the
                // build carries on, so a later failing hook overwrites an earlier description.
                strAltxml = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, hoadonDataSet, hanghoaDataSet, connection,
                    1, ref strErrorAddXml);
                if (!string.IsNullOrEmpty(strAltxml))
                    note += strAltxml;
                else if (!string.IsNullOrEmpty(strErrorAddXml))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = strErrorAddXml;
                }

                // TTKhac is written only when there is something to put in it, so an invoice with
                // no extensions has no empty TTKhac here.
                if (!string.IsNullOrEmpty(note))
                    strHtmlSB.Append("<TTKhac>" + note + "</TTKhac>");
                #endregion

                #region xmlModel.NHAN
                strHtmlSB.Append("</TTChung>");

                strHtmlSB.Append("<NDHDon>");
                strHtmlSB.Append("<NBan>");
                strHtmlSB.Append("<Ten>" + Common.ConvertXMLData(xml_Master["BEN_BAN_TEN_DV"].ToString()) + "</Ten>");
                strHtmlSB.Append("<MST>" + xml_Master["BEN_BAN_MA_DV"].ToString() + "</MST>");
                // Types 05 and 06 carry transport data for the seller: the dispatch order number
                // here, and the carrier name and vehicle below.
                if (maLoaiHoadon == "05" || maLoaiHoadon == "06")
                    strHtmlSB.Append("<LDDNBo>" + Common.ConvertXMLData(xml_Master["LENH_DIEU_DONG_SO"].ToString()) + "</LDDNBo>");
                strHtmlSB.Append("<DChi>" + Common.ConvertXMLData(xml_Master["BEN_BAN_DIA_CHI"].ToString()) + "</DChi>");
                if (maLoaiHoadon == "05" || maLoaiHoadon == "06")
                {
                    strHtmlSB.Append("<TNVChuyen>" + Common.ConvertXMLData(xml_Master["HO_TEN_NGUOI_VAN_CHUYEN"].ToString()) + "</TNVChuyen>");
                    strHtmlSB.Append("<PTVChuyen>" + Common.ConvertXMLData(xml_Master["MA_PHUONG_TIEN_VAN_CHUYEN"].ToString()) + "</PTVChuyen>");
                }

                // Position 2 repeats the note-and-hook sequence for the seller section, wrapping
                // the result in TTKhac inside NBan.
                note = CreateNoteExtension_TT68_HoaDon(2, maLoaiHoadon, tChat.ToString(), xml_Master, tableConfigMaster, extensionDataSet, tagHoadonMaster, tagHoadonMasterActive);
                strAltxml = "";
                strErrorAddXml = "";
                strAltxml = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, hoadonDataSet, hanghoaDataSet, connection,
                    2, ref strErrorAddXml);
                if (!string.IsNullOrEmpty(strAltxml))
                    note += strAltxml;
                else if (!string.IsNullOrEmpty(strErrorAddXml))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = strErrorAddXml;
                }
                if (!string.IsNullOrEmpty(note))
                    strHtmlSB.Append("<TTKhac>" + note + "</TTKhac>");

                strHtmlSB.Append("</NBan>");
                strHtmlSB.Append("<NMua>");
                // The buyer name prefers the company name and falls back to the person's name. MST
                // is omitted entirely when the buyer tax code is empty.
                var hoTen = Common.ConvertXMLData(xml_Master["BEN_MUA_TEN_DV"].ToString());
                if (string.IsNullOrEmpty(hoTen))
                    hoTen = Common.ConvertXMLData(xml_Master["BEN_MUA_HO_TEN"].ToString());

                strHtmlSB.Append("<Ten>" + hoTen + "</Ten>");
                if (!string.IsNullOrEmpty(xml_Master["BEN_MUA_MA_DV"].ToString()))
                    strHtmlSB.Append("<MST>" + xml_Master["BEN_MUA_MA_DV"].ToString() + "</MST>");
                strHtmlSB.Append("<DChi>" + Common.ConvertXMLData(xml_Master["BEN_MUA_DIA_CHI"].ToString()) + "</DChi>");

                // Position 3 repeats the note-and-hook sequence for the buyer section.
                note = CreateNoteExtension_TT68_HoaDon(3, maLoaiHoadon, tChat.ToString(), xml_Master, tableConfigMaster, extensionDataSet, tagHoadonMaster, tagHoadonMasterActive);
                strAltxml = "";
                strErrorAddXml = "";
                strAltxml = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, hoadonDataSet, hanghoaDataSet, connection,
                    3, ref strErrorAddXml);
                if (!string.IsNullOrEmpty(strAltxml))
                    note += strAltxml;
                else if (!string.IsNullOrEmpty(strErrorAddXml))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = strErrorAddXml;
                }
                if (!string.IsNullOrEmpty(note))
                    strHtmlSB.Append("<TTKhac>" + note + "</TTKhac>");

                strHtmlSB.Append("</NMua>");
                strHtmlSB.Append("<DSHHDVu>");


                //xml hanghoa

                #region Detail-TT68

                if (isShowHangChung == 1 & isBangKe_ShowHangChung == true)
                {
                    // Summary mode writes one line named by TEN_HANG_CHUNG with an empty unit,
                    // quantity and price. Its amount is the absolute value of total goods minus
                    // total discount: 1000 - 50 gives 950, and -1000 - 0 gives 1000.
                    strHtmlSB.Append("<HHDVu>");
                    strHtmlSB.Append("<TChat>1</TChat>");
                    strHtmlSB.Append("<STT>1</STT>");
                    strHtmlSB.Append("<Ten>" + Common.ConvertXMLData(xml_Master["TEN_HANG_CHUNG"].ToString()) + "</Ten>");
                    strHtmlSB.Append("<DVTinh/>");
                    strHtmlSB.Append("<SLuong/>");
                    strHtmlSB.Append("<DGia/>");
                    strHtmlSB.Append("<ThTien>" + Math.Abs(Math.Round(Common.CheckNullNumber(xml_Master["TONG_TIEN_HANG"]) - Common.CheckNullNumber(xml_Master["TONG_CHIET_KHAU"]), 4)) + "</ThTien>");

                    // The distinct VAT values over all detail rows decide the rate. Exactly one
                    // distinct value is mapped to a code; more than one, or none, leaves TSuat
                    // empty.
                    DataTable vatDT = hanghoaDataSet.Tables[0].DefaultView.ToTable(true, "VAT");
                    if (vatDT.Rows.Count == 1)
                    {
                        // This rate mapping is used here and per line. Any value of 0 or above
                        // becomes that number with %, -1 becomes KCT, -2 becomes KKKNT, and
                        // anything below -2 stays KHAC; for example 10 gives 10% and -3 gives
                        // KHAC.
                        int vatPer = Common.CheckNullInt(vatDT.Rows[0]["VAT"]);
                        var kieuTaskCode = "KHAC";
                        if (vatPer >= 0)
                            kieuTaskCode = vatPer + "%";
                        else if (vatPer == -1)
                            kieuTaskCode = "KCT";
                        else if (vatPer == -2)
                            kieuTaskCode = "KKKNT";
                        strHtmlSB.Append("<TSuat>" + kieuTaskCode + "</TSuat>");
                    }
                    else
                    {
                        strHtmlSB.AppendLine("<TSuat></TSuat>");
                    }


                    strHtmlSB.Append("</HHDVu>");
                }
                else
                {
                    // Detail mode writes one HHDVu per DHOADON_HANG row, in the order the query
                    // returns them; STT is copied from the row, not counted.
                    foreach (DataRow row in hanghoaDataSet.Tables[0].Rows)
                    {
                        strHtmlSB.Append("<HHDVu>");
                        strHtmlSB.Append("<TChat>1</TChat>");
                        strHtmlSB.Append("<STT>" + row["STT"] + "</STT>");
                        strHtmlSB.Append("<Ten>" + Common.ConvertXMLData(row["TEN_HANG"].ToString()) + "</Ten>");
                        // The unit name stored on the line is preferred; the SDVT join name
                        // TEN_DVT2 is used only when it is empty.
                        var tenDVT = row["TEN_DVT"].ToString();
                        var tenDVT2 = row["TEN_DVT2"].ToString();
                        if (string.IsNullOrEmpty(tenDVT))
                            tenDVT = tenDVT2;
                        strHtmlSB.Append("<DVTinh>" + Common.ConvertXMLData(tenDVT) + "</DVTinh>");
                        strHtmlSB.Append("<SLuong>" + Math.Round(Common.CheckNullNumber(row["SO_LUONG"]), 4) + "</SLuong>");
                        strHtmlSB.Append("<DGia>" + Math.Round(Common.CheckNullNumber(row["DON_GIA"]), 4) + "</DGia>");
                        // Discount percentage and amount are written only for types other than 05
                        // and 06, and only when the discount amount is positive.
                        if (maLoaiHoadon != "05" && maLoaiHoadon != "06")
                        {
                            if (Common.CheckNullNumber(row["CHIET_KHAU_TIEN"]) > 0)
                            {
                                strHtmlSB.Append("<TLCKhau>" + Math.Round(Common.CheckNullNumber(row["CHIET_KHAU_PHAN_TRAM"]), 4) + "</TLCKhau>");
                                strHtmlSB.Append("<STCKhau>" + Math.Round(Common.CheckNullNumber(row["CHIET_KHAU_TIEN"]), 4) + "</STCKhau>");
                            }
                        }
                        // ThTien adds the line discount back onto THANH_TIEN, so a line with
                        // THANH_TIEN 900 and CHIET_KHAU_TIEN 100 is written as 1000.
                        strHtmlSB.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(row["THANH_TIEN"]) + Common.CheckNullNumber(row["CHIET_KHAU_TIEN"]), 4) + "</ThTien>");
                        // The per-line tax rate is emitted only for types 01 and 03, using the
                        // same mapping as the summary line.
                        if (maLoaiHoadon == "01" || maLoaiHoadon == "03")
                        {
                            string kieuTaskCode = "KHAC";
                            int vatPer = Common.CheckNullInt(row["VAT"]);
                            if (vatPer >= 0)
                                kieuTaskCode = vatPer + "%";
                            else if (vatPer == -1)
                                kieuTaskCode = "KCT";
                            else if (vatPer == -2)
                                kieuTaskCode = "KKKNT";
                            strHtmlSB.Append("<TSuat>" + kieuTaskCode + "</TSuat>");
                        }


                        note = "";
                        // Line-level notes use the item configuration table, the line extension
                        // set and the line tag rows; the final true argument marks a line call.
                        note = CreateNoteExtension_TT68_HoaDon(1, maLoaiHoadon, tChat.ToString(), row, tableConfigMasterItem,
                            extensionHangDataSet, tagHoaDonHang, tagHoadonHangActive, true);
                        // When the item configuration has no data, the line's extension row is
                        // matched by DHOADON_HANGID and its active fields are appended directly.
                        // extensionHangDataSet is non-null here because a non-empty tagHoaDonHang
                        // is the same condition that loaded it; only the first matching row is
                        // used.
                        if (!isItemHasData && tagHoaDonHang.Length > 0)
                        {
                            var hangExt = extensionHangDataSet.Tables[0].Select("DHOADON_HANGID=" + row["DHOADON_HANGID"]);
                            if (hangExt.Length > 0)
                            {
                                var tempHangExt = CreateNodeExtension(hangExt.First(), tagHoadonHangActive);
                                if (!string.IsNullOrEmpty(tempHangExt))
                                    note += tempHangExt;
                            }
                        }
                        strAltxml = "";
                        strErrorAddXml = "";
                        // The goods hook receives the current row as well as both datasets, and
                        // its error handling matches the header hooks.
                        strAltxml = GoodsAddXMLCustomize_TT68(dHoadonId, hoadonDataSet, hanghoaDataSet, row, connection,
                            ref strErrorAddXml);
                        if (!string.IsNullOrEmpty(strAltxml))
                            note += strAltxml;
                        else if (!string.IsNullOrEmpty(strErrorAddXml))
                        {
                            error = MsgLib.LoiXuatHoaDon;
                            error.Description = strErrorAddXml;
                        }
                        if (!string.IsNullOrEmpty(note))
                            strHtmlSB.Append("<TTKhac>" + note + "</TTKhac>");

                        strHtmlSB.Append("</HHDVu>");
                    }
                }


                strHtmlSB.Append("</DSHHDVu>");
                #endregion
                //Tổng tiền
                if (maLoaiHoadon != "05" && maLoaiHoadon != "06")
                {
                    // Types 05 and 06 get no TToan block at all; totals are written only for the
                    // other types.
                    strHtmlSB.Append("<TToan>");

                    if (maLoaiHoadon == "01" || maLoaiHoadon == "03")
                    {
                        // Rate buckets are listed only for the VAT values -2, -1, 0, 5 and 10 that
                        // occur on at least one detail line. Each bucket's amounts come from the
                        // matching header total column rather than from summing the lines, and any
                        // other rate value gets no LTSuat entry.
                        strHtmlSB.Append("<THTTLTSuat>");


                        //Tổng tiền thuế theo suất thuế
                        DataRow[] tsdr = hanghoaDataSet.Tables[0].Select("VAT=-2");
                        if (tsdr.Length > 0)
                        {
                            strHtmlSB.Append("<LTSuat><TSuat>KKKNT</TSuat>");
                            strHtmlSB.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(xml_Master["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE"]), 4) + "</ThTien>");
                            strHtmlSB.Append("<TThue>0</TThue>");
                            strHtmlSB.Append("</LTSuat>");
                        }
                        tsdr = hanghoaDataSet.Tables[0].Select("VAT=-1");
                        if (tsdr.Length > 0)
                        {
                            strHtmlSB.Append("<LTSuat><TSuat>KCT</TSuat>");
                            strHtmlSB.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(xml_Master["TONG_TIEN_HANG_KHONG_CHIU_THUE"]), 4) + "</ThTien>");
                            strHtmlSB.Append("<TThue>0</TThue>");
                            strHtmlSB.Append("</LTSuat>");
                        }
                        tsdr = hanghoaDataSet.Tables[0].Select("VAT=0");
                        if (tsdr.Length > 0)
                        {
                            strHtmlSB.Append("<LTSuat><TSuat>0%</TSuat>");
                            strHtmlSB.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(xml_Master["TONG_TIEN_HANG_0"]), 4) + "</ThTien>");
                            strHtmlSB.Append("<TThue>0</TThue>");
                            strHtmlSB.Append("</LTSuat>");
                        }
                        tsdr = hanghoaDataSet.Tables[0].Select("VAT=5");
                        if (tsdr.Length > 0)
                        {
                            strHtmlSB.Append("<LTSuat><TSuat>5%</TSuat>");
                            strHtmlSB.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(xml_Master["TONG_TIEN_HANG_5"]), 4) + "</ThTien>");
                            strHtmlSB.Append("<TThue>" + Math.Round(Common.CheckNullNumber(xml_Master["TONG_TIEN_THUE_5"]), 4) + "</TThue>");
                            strHtmlSB.Append("</LTSuat>");
                        }
                        tsdr = hanghoaDataSet.Tables[0].Select("VAT=10");
                        if (tsdr.Length > 0)
                        {
                            strHtmlSB.Append("<LTSuat><TSuat>10%</TSuat>");
                            strHtmlSB.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(xml_Master["TONG_TIEN_HANG_10"]), 4) + "</ThTien>");
                            strHtmlSB.Append("<TThue>" + Math.Round(Common.CheckNullNumber(xml_Master["TONG_TIEN_THUE_10"]), 4) + "</TThue>");
                            strHtmlSB.Append("</LTSuat>");
                        }

                        strHtmlSB.Append("</THTTLTSuat>");

                        // The pre-tax total and total tax are written for types 01 and 03; types
                        // 02 and 04 get TgTHHDVu instead, and other types get neither.
                        strHtmlSB.Append("<TgTCThue>" + Math.Round(Common.CheckNullNumber(xml_Master["TONG_TIEN_HANG"]), 4) + "</TgTCThue>");
                        strHtmlSB.Append("<TgTThue>" + Math.Round(Common.CheckNullNumber(xml_Master["TONG_TIEN_THUE"]), 4) + "</TgTThue>");
                    }
                    else if (maLoaiHoadon == "02" || maLoaiHoadon == "04")
                        strHtmlSB.Append("<TgTHHDVu>" + Math.Round(Common.CheckNullNumber(xml_Master["TONG_TIEN_HANG"]), 4) + "</TgTHHDVu>");

                    // Other charges produce a single LPhi named Phí khác only when the total is
                    // positive; the commercial discount total is likewise omitted when zero.
                    if (Common.CheckNullNumber(xml_Master["TONG_PHI_KHAC"]) > 0)
                    {
                        strHtmlSB.Append("<DSLPhi>");
                        strHtmlSB.Append("<LPhi>");
                        strHtmlSB.Append("<TLPhi>Phí khác</TLPhi>");
                        strHtmlSB.Append("<TPhi>" + Math.Round(Common.CheckNullNumber(xml_Master["TONG_PHI_KHAC"]), 4) + "</TPhi>");
                        strHtmlSB.Append("</LPhi>");
                        strHtmlSB.Append("</DSLPhi>");
                    }
                    if (Common.CheckNullNumber(xml_Master["TONG_CHIET_KHAU"]) > 0)
                        strHtmlSB.Append("<TTCKTMai>" + Math.Round(Common.CheckNullNumber(xml_Master["TONG_CHIET_KHAU"]), 4) + "</TTCKTMai>");
                    // The total payable is rounded to 4 decimals; the amount in words is copied
                    // from TONG_THANH_TOAN_BANG_CHU as stored.
                    strHtmlSB.Append("<TgTTTBSo>" + Math.Round(Common.CheckNullNumber(xml_Master["TONG_THANH_TOAN"]), 4) + "</TgTTTBSo>");
                    strHtmlSB.Append("<TgTTTBChu>" + xml_Master["TONG_THANH_TOAN_BANG_CHU"] + "</TgTTTBChu>");
                    // This TTKhac is always written for types other than 05 and 06. The payment
                    // method and foreign-currency wording go in first, then the position 4 notes
                    // and hook output are appended inside it without a further wrapper.
                    strHtmlSB.Append("<TTKhac>");
                    strHtmlSB.Append("<TTin><TTruong>Hình thức TT</TTruong><KDLieu>string</KDLieu><DLieu>" + tenHinhThucTT + "</DLieu></TTin>");
                    // The foreign-currency amount in words is added only when present.
                    var tienBangChuNT = Common.CheckNullString(xml_Master["TONG_THANH_TOAN_BANG_CHU_NT"].ToString());
                    if (!string.IsNullOrEmpty(tienBangChuNT))
                    {
                        strHtmlSB.Append("<TTin><TTruong>Tong TT bang chu NT</TTruong><KDLieu>string</KDLieu><DLieu>" + tienBangChuNT + "</DLieu></TTin>");
                    }
                    strHtmlSB.Append("<TTin><TTruong>Hình thức TT</TTruong><KDLieu>string</KDLieu><DLieu>" + tenHinhThucTT + "</DLieu></TTin>");

                    // Position 4 covers the totals section. Unlike positions 1 to 3, the note is
                    // appended directly because the enclosing TTKhac is already open.
                    note = CreateNoteExtension_TT68_HoaDon(4, maLoaiHoadon, tChat.ToString(), xml_Master, tableConfigMaster, extensionDataSet, tagHoadonMaster,tagHoadonMasterActive);
                    if (!string.IsNullOrEmpty(note))
                        strHtmlSB.Append(note);

                    strAltxml = "";
                    strErrorAddXml = "";
                    strAltxml = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, hoadonDataSet, hanghoaDataSet, connection,
                        4, ref strErrorAddXml);
                    if (!string.IsNullOrEmpty(strAltxml))
                        strHtmlSB.Append(strAltxml);
                    else if (!string.IsNullOrEmpty(strErrorAddXml))
                    {
                        error = MsgLib.LoiXuatHoaDon;
                        error.Description = strErrorAddXml;
                    }

                    strHtmlSB.Append("</TTKhac>");
                    strHtmlSB.Append("</TToan>");
                }

                strHtmlSB.Append("</NDHDon>");
                #endregion

                //add thẻ qrcode
                if (!string.IsNullOrEmpty(xml_Master["MA_QR_CODE"].ToString()))
                {
                    // DLQRCode is written after NDHDon only when MA_QR_CODE is non-empty, and its
                    // value is XML-escaped.
                    strHtmlSB.Append("<DLQRCode>" + Common.ConvertXMLData(xml_Master["MA_QR_CODE"]) + "</DLQRCode>");

                }

                // The display type is BK whenever THONG_BAO_BANG_KE is 1, even if the caller
                // turned the summary line off through isBangKe_ShowHangChung, and HD otherwise.
                var strLoaiHienThi = "HD";
                if (isShowHangChung == 1) strLoaiHienThi = "BK";

                // The invoice-level TTKhac is always written, since Loại hiển thị is always added.
                // The location and lookup link entries depend on values found earlier.
                strHtmlSB.Append("<TTKhac>");


                // một số TTKHAC giữ lại
                if (!string.IsNullOrEmpty(diaDiemXuatCTTN))
                {
                    strHtmlSB.Append("<TTin><TTruong>Dia diem xuat CTTNCN</TTruong><KDLieu>string</KDLieu><DLieu>" + diaDiemXuatCTTN + "</DLieu></TTin>");
                }
                if (!string.IsNullOrEmpty(glbUrlWebTraCuu))
                {
                    strHtmlSB.Append("<TTin><TTruong>Link tra cứu</TTruong><KDLieu>string</KDLieu><DLieu>" + glbUrlWebTraCuu + "</DLieu></TTin>");
                }
                strHtmlSB.Append("<TTin><TTruong>Loại hiển thị</TTruong><KDLieu>string</KDLieu><DLieu>" + strLoaiHienThi + "</DLieu></TTin>");

                // Position 5 adds the invoice-level extension notes inside the open TTKhac.
                note = CreateNoteExtension_TT68_HoaDon(5, maLoaiHoadon, tChat.ToString(), xml_Master, tableConfigMaster, extensionDataSet, tagHoadonMaster, tagHoadonMasterActive);
                if (!string.IsNullOrEmpty(note))
                    strHtmlSB.Append(note);

                // When the header configuration has no data, extension values are rendered here
                // from extensionDataSet. That set is loaded exactly when tagHoadonMaster is
                // non-empty, so the nested check also keeps it from being null.
                if (!isMasterHasData)
                {
                    // nếu handle thẻ dữ liệu này, nếu dữ liệu trong thẻ dừ liệu tương ứng thì ko append vào đây nữa
                    if (tagHoadonMaster.Length > 0)
                    {
                        // get list handled col from extension db
                        var strExtensionColHandleMaster = CreateNodeExtension_TT68(extensionDataSet, tagHoadonMasterActive);
                        if (!string.IsNullOrEmpty(strExtensionColHandleMaster))
                            strHtmlSB.Append(strExtensionColHandleMaster);
                    }
                }

                strErrorAddXml = "";
                strAltxml = "";
                // The final hook at position 5 appends inside the open TTKhac, and its error
                // follows the same rule as the other hooks.
                strAltxml = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, hoadonDataSet, hanghoaDataSet, connection,
                    5, ref strErrorAddXml);
                if (!string.IsNullOrEmpty(strAltxml))
                    strHtmlSB.Append(strAltxml);
                else if (!string.IsNullOrEmpty(strErrorAddXml))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = strErrorAddXml;
                }
                strHtmlSB.Append("</TTKhac>");

                strHtmlSB.Append("</DLHDon>");
                strHtmlSB.Append("</HDon>");
                // Only this path returns XML; a non-empty result can still come back with error
                // set by a hook.
                return strHtmlSB.ToString();
            }
            catch (Exception ex)
            {
                // Any exception, including a missing invoice row or a SQL failure, becomes
                // LoiXuatHoaDon with the exception message, and the empty string signals the
                // failure to the caller.
                error = MsgLib.LoiXuatHoaDon;
                error.Description = ex.Message;
                return "";
            }
            finally
            {
                // Runs on both success and failure: it closes the connection and restores the
                // culture saved at the start.
                connection.Close();
                Thread.CurrentThread.CurrentCulture = current;
            }
        }

        /// <summary>
        /// duy trì reference cũ
        /// </summary>
        /// <param name="dHoadonId"></param>
        /// <param name="error"></param>
        /// <param name="connection"></param>
        /// <param name="glbUrlWebTraCuu"></param>
        /// <param name="isBangKe_ShowHangChung"></param>
        /// <param name="glbIsSuDungHoaDonExtension"></param>
        /// <returns></returns>
        public static string CreateHDDTXML(decimal dHoadonId, ref MsgError error, SqlConnection connection, string glbUrlWebTraCuu, bool isBangKe_ShowHangChung = true, int glbIsSuDungHoaDonExtension = 0)
        {
            // Keeps the older name callable by forwarding every argument unchanged to
            // CreateHDDTXML_TT123; it does not call CreateHDDTXML_TT68 above.
            return CreateHDDTXML_TT123(dHoadonId, ref error, connection, glbUrlWebTraCuu, isBangKe_ShowHangChung, glbIsSuDungHoaDonExtension);
        }
        #endregion
    }
}
