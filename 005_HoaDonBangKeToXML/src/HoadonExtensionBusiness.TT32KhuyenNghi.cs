/*
 * Builds one invoice as an XML string from its database rows: the invoice header for the given id,
 * its goods lines, two SYSPARA settings, and optional extension columns. The single method first
 * reads everything it needs, including the DCAUHINH_MORONG config and the matching extension
 * tables. It then appends elements in a fixed order: TTChung, NBan, NMua, DSHHDVu, TToan, a
 * trailing TTKhac, and finally an optional DLQRCode. At five points the helpers
 * CreateNoteExtension_TT68_HoaDon and InvoiceMasterAddXMLCustomize_TT68 are called with a section
 * number from 1 to 5, and their output goes into that section's TTKhac block; goods lines get the
 * same treatment for each row. The thread culture and the passed connection are shared state: both
 * are changed on entry and are restored or closed in the finally block on every exit.
 */
using HoaDonBangKeToXML_V2;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;

namespace HoaDonBangKeToXML
{
    public static partial class HoadonExtensionBusiness
    {
        #region HDDT XML

        /// <summary>
        /// Returns the XML text, or an empty string when any exception is thrown; problems are
        /// reported through the ref error argument, and the XML can come back non-empty with error
        /// set, so callers must check error as well as the return value. Type codes 05 and 06 take
        /// a reduced path with transport fields and no payment or totals sections. Codes 01 and 03
        /// get per-line and per-rate tax data, and 02 and 04 get the goods total as a TTKhac entry.
        /// glbIsSuDungHoaDonExtension must be exactly 1 for extension columns to be read.
        /// </summary>
        public static string CreateHDDTXML_TT32_KhuyenNghi(decimal dHoadonId, ref MsgError error, SqlConnection connection, string glbUrlWebTraCuu, bool isBangKe_ShowHangChung = true, int glbIsSuDungHoaDonExtension = 0)
        {
            // The caller's culture is kept here and put back in the finally block. Switching to
            // en-US makes every number written below with ToString use a dot as the decimal
            // separator (1234.5 rather than 1234,5), and fixes how Convert.ToDateTime reads the
            // date values.
            System.Globalization.CultureInfo ci = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");
            DataSet ds = null;
            DataSet dsHH = null;
            DataSet dsExtension = null;
            DataSet dsExtensionHH = null;
            DataSet dsKCHMR = null;
            DataSet dsEInvoiceConfig_KCHMR = null;
            string xmlRes = string.Empty;
            try
            {
                // The connection is opened only if needed, but the finally block closes it on
                // every exit, so a caller that passed an open connection gets it back closed.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                //Fill thong tin hoa don
                string strSql = "";
                // The header query joins the unit table for the seller EMAIL and two lookup tables
                // for the invoice type name and the payment method name; later code reads
                // TEN_LOAI_HOA_DON, TEN_HINHTHUCTT and EMAIL from this result.
                strSql = string.Format("SELECT a.*,b.TEN_LOAI_HOA_DON,c.TEN_HINHTHUCTT,dv.EMAIL FROM DHOADON a left join SDONVI dv on a.BEN_BAN_MA_DV = dv.MA_DV " +
                            " left join SLOAI_HOA_DON b on a.MA_LOAI_HOA_DON=b.MA_LOAI_HOA_DON left join SHINHTHUCTT c on a.HINH_THUC_TT =c.MA_HINHTHUCTT WHERE DHOADONID = {0}", dHoadonId);
                ds = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSql);

                // Reading Rows[0] assumes the id exists. With no matching row this throws, the
                // catch block records the message, and the method returns an empty string.
                string loaiHD = ds.Tables[0].Rows[0]["MA_LOAI_HOA_DON"].ToString();
                // For type 07 the header is read again with DHOADON_TNCN joined in, and this
                // second result replaces ds, so drTT and every later lookup use the joined row.
                if (loaiHD == "07")
                {
                    strSql = string.Format("SELECT a.*,b.TEN_LOAI_HOA_DON,c.TEN_HINHTHUCTT,d.*,dv.EMAIL FROM DHOADON a left join SDONVI dv on a.BEN_BAN_MA_DV = dv.MA_DV left join SLOAI_HOA_DON b on a.MA_LOAI_HOA_DON=b.MA_LOAI_HOA_DON left join SHINHTHUCTT c on a.MA_HINHTHUCTT =c.MA_HINHTHUCTT left join DHOADON_TNCN d on a.DHOADONID =d.DHOADONID " +
                           " WHERE a.DHOADONID = {0}", dHoadonId);
                    ds = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSql);
                }

                DataRow drTT = ds.Tables[0].Rows[0];
                // A value of exactly 1, together with isBangKe_ShowHangChung, switches the goods
                // list to a single summary line; on its own it also sets the trailing display type
                // to BK.
                double isBangkehanghoa = Common.CheckNullNumber(ds.Tables[0].Rows[0]["THONG_BAO_BANG_KE"]);
                //Fill thong tin hang hoa
                strSql = string.Format("SELECT h.*, s.TEN_DVT As TEN_DVT2 FROM DHOADON_HANG h LEFT JOIN SDVT s ON h.MA_DVT=s.MA_DVT WHERE DHOADONID={0}", dHoadonId);
                // Reads all goods lines of the invoice, with the SDVT unit name exposed as
                // TEN_DVT2 so it can stand in when the line's own TEN_DVT is empty.
                dsHH = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSql);
                //Fill config
                string diadiem = "";
                // Only two setting codes are read for the seller unit, and the loop below handles
                // them row by row in whatever order they arrive.
                strSql = "SELECT A.ECUSSTRING,A.CODE FROM SYSPARA  A " +
                    " WHERE A.MA_DV = @MA_DV AND (A.CODE='URL_WEB_TRA_CUU' OR A.CODE='TncnDiaDiem' )";
                dsEInvoiceConfig_KCHMR = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSql,
                    new SqlParameter("@MA_DV", Common.CheckNullString(ds.Tables[0].Rows[0]["BEN_BAN_MA_DV"])));

                // The URL_WEB_TRA_CUU value is used only when the caller passed no address; once
                // glbUrlWebTraCuu is non-empty, later URL rows are skipped. TncnDiaDiem is taken
                // only for type 07, and if several such rows exist the last one read wins.
                foreach (DataRow row in dsEInvoiceConfig_KCHMR.Tables[0].Rows)
                {
                    if (Common.CheckNullString(row["CODE"]) == "URL_WEB_TRA_CUU" && string.IsNullOrEmpty(glbUrlWebTraCuu))
                    {
                        glbUrlWebTraCuu = Common.CheckNullString(row["ECUSSTRING"]);
                    }
                    else if (Common.CheckNullString(row["CODE"]) == "TncnDiaDiem" && loaiHD == "07")
                    {
                        diadiem = Common.CheckNullString(row["ECUSSTRING"]);
                    }
                }

                // When the lookup join found no payment method name, this falls back to the raw
                // HINH_THUC_TT code. The resulting text feeds THTTTKhac and the HTTT entry.
                string ThanhToan_sHinhThucTT = ds.Tables[0].Rows[0]["TEN_HINHTHUCTT"].ToString();
                if (string.IsNullOrEmpty(ThanhToan_sHinhThucTT))
                    ThanhToan_sHinhThucTT = ds.Tables[0].Rows[0]["HINH_THUC_TT"].ToString();

                // When the flag is not 1, the 1 = 0 query still returns an empty table with the
                // DCAUHINH_MORONG columns. The Select calls below then run without error and find
                // nothing, so both extension datasets stay null.
                if (glbIsSuDungHoaDonExtension == 1)
                {
                    strSql = @"Select * from DCAUHINH_MORONG where   MA_DV = @MA_DV";
                    dsKCHMR = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSql,
                        new SqlParameter("@MA_DV", ds.Tables[0].Rows[0]["BEN_BAN_MA_DV"].ToString()));
                }
                else
                {
                    strSql = string.Format(@"Select * from DCAUHINH_MORONG where 1 =0");
                    dsKCHMR = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSql);
                }

                // Config rows are split by the table they describe. Only the first row of each
                // group is used below, so extra rows for the same table are ignored.
                var dr_Extension_DHOADON = dsKCHMR.Tables[0].Select("BANG_DU_LIEU='DHOADON'");
                var dr_Extension_DHOADON_HANG = dsKCHMR.Tables[0].Select("BANG_DU_LIEU='DHOADON_HANG'");

                List<TruongMoRong> dsCol_DHOADON_Extension_ActiveInXML = new List<TruongMoRong>();
                List<TruongMoRong> dsCol_DHOADON_HANG_Extension_ActiveInXML = new List<TruongMoRong>();

                // dsExtension is loaded only in this branch, which is why every later use of it is
                // guarded by a non-empty dr_Extension_DHOADON or passed to the helpers together
                // with that array.
                if (dr_Extension_DHOADON.Length > 0)
                {
                    dsCol_DHOADON_Extension_ActiveInXML = GetColumnActive(dr_Extension_DHOADON[0]);

                    strSql = string.Format(@"SELECT * FROM DHOADON_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    dsExtension = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSql);
                }

                // Goods follow the same pattern: dsExtensionHH is non-null exactly when
                // dr_Extension_DHOADON_HANG has rows, and the per-line check further down relies
                // on that.
                if (dr_Extension_DHOADON_HANG.Length > 0)
                {
                    dsCol_DHOADON_HANG_Extension_ActiveInXML = GetColumnActive(dr_Extension_DHOADON_HANG[0]);
                    strSql = string.Format(@"SELECT * FROM DHOADON_HANG_EXTENSION WHERE DHOADONID = {0}", dHoadonId);
                    dsExtensionHH = SqlHelper.ExecuteDataset(connection, CommandType.Text, strSql);
                }

                // When the type name from the join is empty, a fixed default title is used
                // instead.
                string THDon = drTT["TEN_LOAI_HOA_DON"].ToString();
                if (string.IsNullOrEmpty(THDon))
                    THDon = "Hóa đơn giá trị gia tăng";

                DataTable dtExtensionConfig = null;
                DataTable dtHangHoaExtensionConfig = null;

                // Both flags start true and may be changed by GetTableConfigXML_32KhuyenNghi
                // through ref. A false value makes this method append the raw extension columns
                // itself: per line for goods, and in the trailing TTKhac for the invoice.
                bool hasTheKhacDauHoaDon = true;
                bool hasTheKhacDauHangHoa = true;

                // Fills the per-unit config tables that are passed on to
                // CreateNoteExtension_TT68_HoaDon, dtExtensionConfig for invoice sections and
                // dtHangHoaExtensionConfig for goods lines.
                Common.GetTableConfigXML_32KhuyenNghi(connection, drTT["BEN_BAN_MA_DV"].ToString(), ref dtExtensionConfig, ref dtHangHoaExtensionConfig, ref hasTheKhacDauHoaDon, ref hasTheKhacDauHangHoa);

                // The XML is assembled as plain text. Text values pass through
                // Common.ConvertXMLData before being embedded, while numbers and dates are
                // formatted directly, so any new text field should go through the same call.
                StringBuilder bld = new StringBuilder("");

                bld.Append("<?xml version='1.0' encoding='utf-8'?>");

                // The root declares the ds prefix for the XML Signature namespace, and DLHDon
                // carries the fixed id attribute data92.
                bld.Append(@"<HDon xmlns:ds='http://www.w3.org/2000/09/xmldsig#'>");
                bld.Append("<DLHDon id='data92'>");
                bld.Append("<TTChung>");
                bld.Append("<PBan>1.1.0</PBan>");
                bld.Append("<THDon>" + Common.ConvertXMLData(THDon) + "</THDon>");
                bld.Append("<KHMSHDon>" + Common.ConvertXMLData(drTT["MAU_SO"].ToString()) + "</KHMSHDon>");
                bld.Append("<KHHDon>" + Common.ConvertXMLData(drTT["KY_HIEU"].ToString()) + "</KHHDon>");
                bld.Append("<SHDon>" + Common.ConvertXMLData(drTT["SO_HOA_DON"].ToString()) + "</SHDon>");
                // An empty date writes an empty NLap element rather than leaving it out; a present
                // date is written with the yyyy-MM-dd pattern.
                if (drTT["NGAY_HOA_DON"].ToString() != "")
                    bld.Append("<NLap>" + Convert.ToDateTime(drTT["NGAY_HOA_DON"]).ToString("yyyy-MM-dd") + "</NLap>");
                else
                    bld.Append("<NLap></NLap>");

                bld.Append("<DVTTe>" + Common.ConvertXMLData(drTT["MA_NT"].ToString()) + "</DVTTe>");
                // The rate is rounded to two places using Math.Round's default midpoint rule,
                // which rounds to even: 23450.125 becomes 23450.12.
                bld.Append("<TGia>" + Math.Round(Common.CheckNullNumber(drTT["TY_GIA"]), 2).ToString() + "</TGia>");
                // The same fixed value is written for every invoice.
                bld.Append("<TTNCC>0101300842</TTNCC>");
                // DDTCuu is left out entirely when neither the caller nor the URL_WEB_TRA_CUU
                // setting supplied an address.
                if (!string.IsNullOrEmpty(glbUrlWebTraCuu))
                {
                    bld.Append("<DDTCuu>" + Common.ConvertXMLData(glbUrlWebTraCuu) + "</DDTCuu>");
                }
                bld.Append("<MTCuu>" + Common.ConvertXMLData(drTT["MA_NHAN_HOA_DON"].ToString()) + "</MTCuu>");

                // If Common.GetHinhThucThanhToan returns a value, it is written as is, without
                // ConvertXMLData. Otherwise the payment text goes into THTTTKhac.
                if (loaiHD != "05" && loaiHD != "06")
                {
                    string HTTToan = Common.GetHinhThucThanhToan(drTT);
                    if (HTTToan != "")
                        bld.Append("<HTTToan>" + HTTToan + "</HTTToan>");
                    else
                        bld.Append("<THTTTKhac>" + Common.ConvertXMLData(ThanhToan_sHinhThucTT) + "</THTTTKhac>");
                }

                // Only status 3 and 5 produce a related-invoice block: 3 gives TCHDon 1 and 5
                // gives TCHDon 2. Both write LHDCLQuan 3 and the original invoice's form, series
                // and number.
                int iTrangThaiDC = Common.CheckNullInt(drTT["TRANG_THAI_DIEU_CHINH"]);
                string xmlTTKHacHD = "";
                if (iTrangThaiDC == 3 || iTrangThaiDC == 5)
                {
                    bld.Append("<TTHDLQuan>");
                    bld.Append("<TCHDon>" + (iTrangThaiDC == 3 ? "1" : "2") + "</TCHDon>");
                    bld.Append("<LHDCLQuan>3</LHDCLQuan>");
                    bld.Append("<KHMSHDCLQuan>" + Common.ConvertXMLData(drTT["MAU_SO_GOC"].ToString()) + "</KHMSHDCLQuan>");
                    bld.Append("<KHHDCLQuan>" + Common.ConvertXMLData(drTT["KY_HIEU_GOC"].ToString()) + "</KHHDCLQuan>");
                    bld.Append("<SHDCLQuan>" + Common.ConvertXMLData(drTT["SO_HOA_DON_GOC"].ToString()) + "</SHDCLQuan>");
                    // The original invoice date is not written inside TTHDLQuan. It is kept in
                    // xmlTTKHacHD and ends up as a date TTin in the TTChung TTKhac block.
                    if (drTT["NGAY_HOA_DON_GOC"].ToString() != "")
                        xmlTTKHacHD = "<TTin><TTruong>Ngày HD gốc</TTruong><KDLieu>date</KDLieu><DLieu>" + Convert.ToDateTime(drTT["NGAY_HOA_DON_GOC"]).ToString("yyyy-MM-dd") + "</DLieu></TTin>";
                    bld.Append("</TTHDLQuan>");
                }

                // These two entries are always added, so the TTChung TTKhac block below is never
                // empty.
                xmlTTKHacHD += "<TTin><TTruong>Trang thái DC</TTruong><KDLieu>string</KDLieu><DLieu>" + iTrangThaiDC.ToString() + "</DLieu></TTin>";
                xmlTTKHacHD += "<TTin><TTruong>HTTT</TTruong><KDLieu>string</KDLieu><DLieu>" + Common.ConvertXMLData(ThanhToan_sHinhThucTT) + "</DLieu></TTin>";
                // Section 1 covers TTChung. The same helper is called with 2, 3, 4 and 5 for the
                // seller, buyer, totals and trailing blocks, and for each goods line with true as
                // its last argument.
                xmlTTKHacHD += CreateNoteExtension_TT68_HoaDon(1, loaiHD, iTrangThaiDC.ToString(),
                  drTT, dtExtensionConfig, dsExtension,
                  dr_Extension_DHOADON,
                  dsCol_DHOADON_Extension_ActiveInXML);

                string errorGetDataExtension_DHOADON = "";
                string dataXMLCustomize_DHOADON = "";
                // A section's customised XML is appended when it is non-empty. An error text is
                // recorded only when no XML came back, and each recording replaces the previous
                // one, so the caller sees the last failing section while building continues.
                dataXMLCustomize_DHOADON = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, ds, dsHH, connection, 1, ref errorGetDataExtension_DHOADON);

                if (!string.IsNullOrEmpty(dataXMLCustomize_DHOADON))
                    xmlTTKHacHD += dataXMLCustomize_DHOADON;
                else if (!string.IsNullOrEmpty(errorGetDataExtension_DHOADON))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = errorGetDataExtension_DHOADON;
                }

                if (!string.IsNullOrEmpty(xmlTTKHacHD))
                    bld.Append("<TTKhac>" + xmlTTKHacHD + "</TTKhac>");


                // Reset between sections so entries from one block do not repeat in the next; the
                // same reset follows each later section.
                xmlTTKHacHD = "";

                bld.Append("</TTChung>");
                bld.Append("<NDHDon>");
                bld.Append("<NBan>");
                bld.Append("<Ten>" + Common.ConvertXMLData(drTT["BEN_BAN_TEN_DV"].ToString()) + "</Ten>");
                bld.Append("<MST>" + Common.ConvertXMLData(drTT["BEN_BAN_MA_DV"].ToString()) + "</MST>");

                // For 05 and 06 the seller block carries order, warehouse and transport fields
                // instead. The seller's address, phone, bank and fax move into TTKhac entries.
                if (loaiHD != "05" && loaiHD != "06")
                {
                    bld.Append("<DChi>" + Common.ConvertXMLData(drTT["BEN_BAN_DIA_CHI"].ToString()) + "</DChi>");
                    bld.Append("<SDThoai>" + Common.ConvertXMLData(drTT["BEN_BAN_DIEN_THOAI"].ToString()) + "</SDThoai>");
                    bld.Append("<DCTDTu>" + Common.ConvertXMLData(drTT["EMAIL"].ToString()) + "</DCTDTu>");
                    bld.Append("<STKNHang>" + Common.ConvertXMLData(drTT["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString()) + "</STKNHang>");
                    bld.Append("<TNHang>" + Common.ConvertXMLData(drTT["BEN_BAN_NGAN_HANG_TEN"].ToString()) + "</TNHang>");
                    bld.Append("<Fax>" + Common.ConvertXMLData(drTT["BEN_BAN_FAX"].ToString()) + "</Fax>");
                }
                else
                {
                    // Both 05 and 06 take their number from LENH_DIEU_DONG_SO, but under different
                    // element names. Only 06 adds HDKTNgay, and only when NGAY_HOP_DONG is not
                    // empty.
                    if (loaiHD == "05")
                        bld.Append("<LDDNBo>" + Common.ConvertXMLData(drTT["LENH_DIEU_DONG_SO"].ToString()) + "</LDDNBo>");
                    else
                    {
                        bld.Append("<HDKTSo>" + Common.ConvertXMLData(drTT["LENH_DIEU_DONG_SO"].ToString()) + "</HDKTSo>");
                        if (drTT["NGAY_HOP_DONG"].ToString() != "")
                            bld.Append("<HDKTNgay>" + Convert.ToDateTime(drTT["NGAY_HOP_DONG"]).ToString("yyyy-MM-dd") + "</HDKTNgay>");
                    }
                    bld.Append("<DChi>" + Common.ConvertXMLData(drTT["MA_KHO_XUAT"].ToString()) + "</DChi>");
                    bld.Append("<HDSo>" + Common.ConvertXMLData(drTT["SO_HOP_DONG_VAN_CHUYEN"].ToString()) + "</HDSo>");
                    bld.Append("<TNVChuyen>" + Common.ConvertXMLData(drTT["HO_TEN_NGUOI_VAN_CHUYEN"].ToString()) + "</TNVChuyen>");
                    bld.Append("<PTVChuyen>" + Common.ConvertXMLData(drTT["MA_PHUONG_TIEN_VAN_CHUYEN"].ToString()) + "</PTVChuyen>");
                    // On this path the seller address entry is always added; phone, bank name,
                    // account and fax are added only when non-empty.
                    xmlTTKHacHD += "<TTin><TTruong>ĐC bên bán</TTruong><KDLieu>string</KDLieu><DLieu>" + Common.ConvertXMLData(drTT["BEN_BAN_DIA_CHI"].ToString()) + "</DLieu></TTin>";

                    if (drTT["BEN_BAN_DIEN_THOAI"].ToString() != "")
                        xmlTTKHacHD += "<TTin><TTruong>ĐT</TTruong><KDLieu>string</KDLieu><DLieu>" + Common.ConvertXMLData(drTT["BEN_BAN_DIEN_THOAI"].ToString()) + "</DLieu></TTin>";
                    if (drTT["BEN_BAN_NGAN_HANG_TEN"].ToString() != "")
                        xmlTTKHacHD += "<TTin><TTruong>Ngân hàng</TTruong><KDLieu>string</KDLieu><DLieu>" + Common.ConvertXMLData(drTT["BEN_BAN_NGAN_HANG_TEN"].ToString()) + "</DLieu></TTin>";
                    if (drTT["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString() != "")
                        xmlTTKHacHD += "<TTin><TTruong>Tài khoản</TTruong><KDLieu>string</KDLieu><DLieu>" + Common.ConvertXMLData(drTT["BEN_BAN_NGAN_HANG_TAI_KHOAN"].ToString()) + "</DLieu></TTin>";
                    if (drTT["BEN_BAN_FAX"].ToString() != "")
                        xmlTTKHacHD += "<TTin><TTruong>Fax</TTruong><KDLieu>string</KDLieu><DLieu>" + Common.ConvertXMLData(drTT["BEN_BAN_FAX"].ToString()) + "</DLieu></TTin>";
                }

                xmlTTKHacHD += CreateNoteExtension_TT68_HoaDon(2, loaiHD, iTrangThaiDC.ToString(), drTT,
                    dtExtensionConfig, dsExtension,
                    dr_Extension_DHOADON,
                    dsCol_DHOADON_Extension_ActiveInXML);

                errorGetDataExtension_DHOADON = "";
                dataXMLCustomize_DHOADON = "";
                dataXMLCustomize_DHOADON = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, ds, dsHH, connection, 2, ref errorGetDataExtension_DHOADON);

                if (!string.IsNullOrEmpty(dataXMLCustomize_DHOADON))
                    xmlTTKHacHD += dataXMLCustomize_DHOADON;
                else if (!string.IsNullOrEmpty(errorGetDataExtension_DHOADON))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = errorGetDataExtension_DHOADON;
                }

                if (!string.IsNullOrEmpty(xmlTTKHacHD))
                    bld.Append("<TTKhac>" + xmlTTKHacHD + "</TTKhac>");


                xmlTTKHacHD = "";
                bld.Append("</NBan>");

                bld.Append("<NMua>");
                // When the unit name is empty after conversion, the buyer's person name is used
                // instead.
                string strTenNguoiMua = Common.ConvertXMLData(drTT["BEN_MUA_TEN_DV"].ToString());
                if (string.IsNullOrEmpty(strTenNguoiMua))
                {
                    strTenNguoiMua = Common.ConvertXMLData(drTT["BEN_MUA_HO_TEN"].ToString());
                }
                bld.Append("<Ten>" + strTenNguoiMua + "</Ten>");
                // Unlike the seller block, buyer fields other than Ten and DChi are written only
                // when non-empty.
                if (!string.IsNullOrEmpty(drTT["BEN_MUA_MA_DV"].ToString()))
                    bld.Append("<MST>" + Common.ConvertXMLData(drTT["BEN_MUA_MA_DV"].ToString()) + "</MST>");

                if (loaiHD != "05" && loaiHD != "06")
                {
                    bld.Append("<DChi>" + Common.ConvertXMLData(drTT["BEN_MUA_DIA_CHI"].ToString()) + "</DChi>");
                    if (!string.IsNullOrEmpty(drTT["BEN_MUA_MA"].ToString()))
                        bld.Append("<MKHang>" + Common.ConvertXMLData(drTT["BEN_MUA_MA"].ToString()) + "</MKHang>");
                    if (!string.IsNullOrEmpty(drTT["BEN_MUA_DIEN_THOAI"].ToString()))
                        bld.Append("<SDThoai>" + Common.ConvertXMLData(drTT["BEN_MUA_DIEN_THOAI"].ToString()) + "</SDThoai>");
                    if (!string.IsNullOrEmpty(drTT["BEN_MUA_EMAIL"].ToString()))
                        bld.Append("<DCTDTu>" + Common.ConvertXMLData(drTT["BEN_MUA_EMAIL"].ToString()) + "</DCTDTu>");
                    if (!string.IsNullOrEmpty(drTT["BEN_MUA_HO_TEN"].ToString()))
                        bld.Append("<HVTNMHang>" + Common.ConvertXMLData(drTT["BEN_MUA_HO_TEN"].ToString()) + "</HVTNMHang>");
                    if (!string.IsNullOrEmpty(drTT["BEN_MUA_NGAN_HANG_TAI_KHOAN"].ToString()))
                        bld.Append("<STKNHang>" + Common.ConvertXMLData(drTT["BEN_MUA_NGAN_HANG_TAI_KHOAN"].ToString()) + "</STKNHang>");
                    if (!string.IsNullOrEmpty(drTT["BEN_MUA_NGAN_HANG_TEN"].ToString()))
                        bld.Append("<TNHang>" + Common.ConvertXMLData(drTT["BEN_MUA_NGAN_HANG_TEN"].ToString()) + "</TNHang>");
                }
                else
                {
                    // For 05 and 06 the buyer's DChi holds the receiving warehouse code.
                    bld.Append("<DChi>" + Common.ConvertXMLData(drTT["MA_KHO_NHAP"].ToString()) + "</DChi>");
                }

                xmlTTKHacHD += CreateNoteExtension_TT68_HoaDon(3, loaiHD, iTrangThaiDC.ToString(), drTT,
                   dtExtensionConfig, dsExtension,
                   dr_Extension_DHOADON,
                   dsCol_DHOADON_Extension_ActiveInXML);

                errorGetDataExtension_DHOADON = "";
                dataXMLCustomize_DHOADON = "";
                dataXMLCustomize_DHOADON = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, ds, dsHH, connection, 3, ref errorGetDataExtension_DHOADON);

                if (!string.IsNullOrEmpty(dataXMLCustomize_DHOADON))
                    xmlTTKHacHD += dataXMLCustomize_DHOADON;
                else if (!string.IsNullOrEmpty(errorGetDataExtension_DHOADON))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = errorGetDataExtension_DHOADON;
                }

                if (!string.IsNullOrEmpty(xmlTTKHacHD))
                    bld.Append("<TTKhac>" + xmlTTKHacHD + "</TTKhac>");

                xmlTTKHacHD = "";
                bld.Append("</NMua>");

                bld.Append("<DSHHDVu>");

                // Summary mode writes one HHDVu with TChat 1, STT 1, empty code, unit, quantity
                // and price, and the summary goods name. Its ThTien is the absolute value of goods
                // total minus total discount, rounded to 4 places: 1000000 − 50000 gives 950000,
                // and −200000 − 0 gives 200000.
                if (isBangkehanghoa == 1 & isBangKe_ShowHangChung)
                {
                    bld.Append("<HHDVu>");
                    bld.Append("<TChat>1</TChat>");
                    bld.Append("<TCDChinh/>");
                    bld.Append("<STT>1</STT>");
                    bld.Append("<MHHDVu/>");
                    bld.Append("<THHDVu>" + Common.ConvertXMLData(drTT["TEN_HANG_CHUNG"].ToString()) + "</THHDVu>");
                    bld.Append("<DVTinh/>");
                    bld.Append("<SLuong/>");
                    bld.Append("<DGia/>");
                    bld.Append("<ThTien>" + Math.Abs(Math.Round(Common.CheckNullNumber(drTT["TONG_TIEN_HANG"]) - Common.CheckNullNumber(drTT["TONG_CHIET_KHAU"]), 4)).ToString() + "</ThTien>");

                    // ToTable(true, ...) keeps the distinct VAT values across all goods lines. A
                    // rate is written only when exactly one distinct value exists, so mixed rates
                    // or no goods lines give an empty TSuat.
                    DataTable dtThueSuat = dsHH.Tables[0].DefaultView.ToTable(true, new string[] { "VAT" });
                    if (dtThueSuat.Rows.Count == 1)
                    {
                        int iKieuThue = Common.CheckNullInt(dtThueSuat.Rows[0]["VAT"]);
                        string strTsuat = "KHAC";
                        // This rate mapping is shared with the per-line branch: 0 or more gives
                        // the number with a percent sign (10 becomes 10%), −1 gives KCT, −2 gives
                        // KKKNT, and any other negative stays KHAC.
                        if (iKieuThue >= 0)
                        {
                            strTsuat = iKieuThue + "%";
                        }
                        else if (iKieuThue == -1)
                        {
                            strTsuat = "KCT";
                        }
                        else if (iKieuThue == -2)
                        {
                            strTsuat = "KKKNT";
                        }
                        bld.Append("<TSuat>" + strTsuat + "</TSuat>");
                    }
                    else
                    {
                        bld.AppendLine("<TSuat></TSuat>");
                    }
                    bld.Append("</HHDVu>");
                }
                else
                {
                    foreach (DataRow rowHH in dsHH.Tables[0].Rows)
                    {
                        bld.Append("<HHDVu>");
                        // TChat is decided in steps, each overriding the last. It is 1 by default,
                        // 2 for a promotion line, and 3 when IS_DIEU_CHINH is −1 unless status is
                        // 5 or 9; finally, a positive TINH_CHAT wins when that column exists.
                        // Example: a promotion line with IS_DIEU_CHINH −1 on a status 3 invoice
                        // ends as 3.
                        string strTicdHangHoa = "1";
                        if (rowHH["IS_KHUYEN_MAI"].ToString() == "1")
                            strTicdHangHoa = "2";
                        if (rowHH["IS_DIEU_CHINH"].ToString() == "-1" && iTrangThaiDC != 5 && iTrangThaiDC != 9)
                            strTicdHangHoa = "3";

                        // Columns.Contains keeps the TINH_CHAT read from throwing when
                        // DHOADON_HANG has no such column.
                        if (dsHH.Tables[0].Columns.Contains("TINH_CHAT") && Common.CheckNullInt(rowHH["TINH_CHAT"]) > 0)
                            strTicdHangHoa = rowHH["TINH_CHAT"].ToString();

                        bld.Append("<TChat>" + strTicdHangHoa + "</TChat>");
                        int iDieuChinh = Common.CheckNullInt(rowHH["IS_DIEU_CHINH"]);
                        // TCDChinh is empty for every line unless status is 5 or 9 and
                        // IS_DIEU_CHINH is non-zero. Then −1 gives 2 and 1 gives 1, and any other
                        // value writes no TCDChinh element at all.
                        if (iDieuChinh == 0 || (iTrangThaiDC != 5 && iTrangThaiDC != 9))
                            bld.Append("<TCDChinh/>");
                        else if (iDieuChinh == -1)
                            bld.Append("<TCDChinh>2</TCDChinh>");
                        else if (iDieuChinh == 1)
                            bld.Append("<TCDChinh>1</TCDChinh>");

                        bld.Append("<STT>" + rowHH["STT"].ToString() + "</STT>");
                        bld.Append("<MHHDVu>" + Common.ConvertXMLData(rowHH["MA_HANG"].ToString()) + "</MHHDVu>");
                        bld.Append("<THHDVu>" + Common.ConvertXMLData(rowHH["TEN_HANG"].ToString()) + "</THHDVu>");
                        // Uses the line's own unit name first, falling back to the SDVT name from
                        // the join.
                        string tenDVT = rowHH["TEN_DVT"].ToString();
                        string tenDVT2 = rowHH["TEN_DVT2"].ToString();
                        if (string.IsNullOrEmpty(tenDVT))
                            tenDVT = tenDVT2;
                        bld.Append("<DVTinh>" + Common.ConvertXMLData(tenDVT) + "</DVTinh>");

                        // Quantity and price are rounded to 4 decimals and printed with the en-US
                        // culture set at the start.
                        bld.Append("<SLuong>" + Math.Round(Common.CheckNullNumber(rowHH["SO_LUONG"]), 4).ToString() + "</SLuong>");
                        bld.Append("<DGia>" + Math.Round(Common.CheckNullNumber(rowHH["DON_GIA"]), 4).ToString() + "</DGia>");

                        if (loaiHD != "05" && loaiHD != "06")
                        {
                            // Discount elements appear only for a positive discount amount, and
                            // never for 05 or 06.
                            if (Common.CheckNullNumber(rowHH["CHIET_KHAU_TIEN"]) > 0)
                            {
                                bld.Append("<TLCKhau>" + Math.Round(Common.CheckNullNumber(rowHH["CHIET_KHAU_PHAN_TRAM"]), 4).ToString() + "</TLCKhau>");
                                bld.Append("<STCKhau>" + Math.Round(Common.CheckNullNumber(rowHH["CHIET_KHAU_TIEN"]), 4).ToString() + "</STCKhau>");
                            }
                        }

                        // The line amount adds the discount back to THANH_TIEN: 900000 with a
                        // discount of 100000 writes 1000000.
                        bld.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(rowHH["THANH_TIEN"]) + Common.CheckNullNumber(rowHH["CHIET_KHAU_TIEN"]), 4).ToString() + "</ThTien>");
                        // Only types 01 and 03 carry a per-line TSuat, using the same mapping as
                        // the summary line.
                        if (loaiHD == "01" || loaiHD == "03")
                        {
                            string strTsuat = "KHAC";
                            int iKieuThue = Common.CheckNullInt(rowHH["VAT"]);
                            if (iKieuThue >= 0)
                            {
                                strTsuat = iKieuThue + "%";
                            }
                            else if (iKieuThue == -1)
                            {
                                strTsuat = "KCT";
                            }
                            else if (iKieuThue == -2)
                            {
                                strTsuat = "KKKNT";
                            }
                            bld.Append("<TSuat>" + strTsuat + "</TSuat>");
                        }

                        string xmlExtensionHH = "";
                        // Extension entries for the line are built from the goods config and goods
                        // extension data.
                        xmlExtensionHH += CreateNoteExtension_TT68_HoaDon(1, loaiHD, iTrangThaiDC.ToString(), rowHH,
                            dtHangHoaExtensionConfig,
                            dsExtensionHH,
                            dr_Extension_DHOADON_HANG,
                            dsCol_DHOADON_HANG_Extension_ActiveInXML,
                            true);

                        // When the goods config has no ready-made TTKhac, the line's extension row
                        // is looked up by DHOADON_HANGID and its active columns are appended; only
                        // the first match is used. dsExtensionHH is non-null here because the
                        // second condition is the one that loaded it.
                        if (hasTheKhacDauHangHoa == false && dr_Extension_DHOADON_HANG.Length > 0)
                        {
                            var dr_EXtension_Of_HH = dsExtensionHH.Tables[0].Select("DHOADON_HANGID=" + rowHH["DHOADON_HANGID"].ToString());
                            if (dr_EXtension_Of_HH.Length > 0)
                            {
                                var xmlDSContractHHKDAUHD = CreateNodeExtension(dr_EXtension_Of_HH.First(), dsCol_DHOADON_HANG_Extension_ActiveInXML);
                                if (!string.IsNullOrEmpty(xmlDSContractHHKDAUHD))
                                    xmlExtensionHH += xmlDSContractHHKDAUHD;
                            }
                        }

                        string errorGetDataExtension_HH = "";
                        string dataXMLCustomize_HH = "";
                        // Customised goods XML follows the same rule as the invoice sections: it
                        // is appended if non-empty, and otherwise any error text replaces the
                        // current error.
                        dataXMLCustomize_HH = GoodsAddXMLCustomize_TT68(dHoadonId, ds, dsHH, rowHH, connection, ref errorGetDataExtension_HH);

                        if (!string.IsNullOrEmpty(dataXMLCustomize_HH))
                            xmlExtensionHH += dataXMLCustomize_HH;
                        else if (!string.IsNullOrEmpty(errorGetDataExtension_HH))
                        {
                            error = MsgLib.LoiXuatHoaDon;
                            error.Description = errorGetDataExtension_HH;
                        }

                        // A line gets a TTKhac block only when some extension or customised entry
                        // was produced.
                        if (!string.IsNullOrEmpty(xmlExtensionHH))
                            bld.Append("<TTKhac>" + xmlExtensionHH + "</TTKhac>");

                        bld.Append("</HHDVu>");
                    }
                }
                bld.Append("</DSHHDVu>");
                // Payment totals are written for every type except 05 and 06.
                if (loaiHD != "05" && loaiHD != "06")
                {
                    bld.Append("<TToan>");
                    if (loaiHD == "01" || loaiHD == "03")
                    {
                        // Each rate group appears only if at least one goods line has that VAT
                        // value, but its amounts come from the matching header total columns.
                        // Groups are written in the order KKKNT, KCT, 0%, 5%, 10%, and a line rate
                        // outside these five adds no group.
                        bld.Append("<THTTLTSuat>");
                        DataRow[] rows = dsHH.Tables[0].Select("VAT=-2");
                        if (rows.Length > 0)
                        {
                            bld.Append("<LTSuat><TSuat>KKKNT</TSuat>");
                            bld.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drTT["TONG_TIEN_HANG_KHONG_KE_KHAI_THUE"]), 4).ToString() + "</ThTien>");
                            bld.Append("<TThue>0</TThue>");
                            bld.Append("</LTSuat>");
                        }

                        rows = dsHH.Tables[0].Select("VAT=-1");
                        if (rows.Length > 0)
                        {
                            bld.Append("<LTSuat><TSuat>KCT</TSuat>");
                            bld.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drTT["TONG_TIEN_HANG_KHONG_CHIU_THUE"]), 4).ToString() + "</ThTien>");
                            bld.Append("<TThue>0</TThue>");
                            bld.Append("</LTSuat>");
                        }

                        rows = dsHH.Tables[0].Select("VAT=0");
                        if (rows.Length > 0)
                        {
                            bld.Append("<LTSuat><TSuat>0%</TSuat>");
                            bld.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drTT["TONG_TIEN_HANG_0"]), 4).ToString() + "</ThTien>");
                            bld.Append("<TThue>0</TThue>");
                            bld.Append("</LTSuat>");
                        }

                        rows = dsHH.Tables[0].Select("VAT=5");
                        if (rows.Length > 0)
                        {
                            bld.Append("<LTSuat><TSuat>5%</TSuat>");
                            bld.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drTT["TONG_TIEN_HANG_5"]), 4).ToString() + "</ThTien>");
                            bld.Append("<TThue>" + Math.Round(Common.CheckNullNumber(drTT["TONG_TIEN_THUE_5"]), 4).ToString() + "</TThue>");
                            bld.Append("</LTSuat>");
                        }

                        rows = dsHH.Tables[0].Select("VAT=10");
                        if (rows.Length > 0)
                        {
                            bld.Append("<LTSuat><TSuat>10%</TSuat>");
                            bld.Append("<ThTien>" + Math.Round(Common.CheckNullNumber(drTT["TONG_TIEN_HANG_10"]), 4).ToString() + "</ThTien>");
                            bld.Append("<TThue>" + Math.Round(Common.CheckNullNumber(drTT["TONG_TIEN_THUE_10"]), 4).ToString() + "</TThue>");
                            bld.Append("</LTSuat>");
                        }
                        bld.Append("</THTTLTSuat>");

                        // For status 5 or 9 the sign of the goods total decides the flag: 0 or
                        // more gives 1, and −500000 gives 2.
                        if (iTrangThaiDC == 5 || iTrangThaiDC == 9)
                        {
                            if (Common.CheckNullNumber(drTT["TONG_TIEN_HANG"]) >= 0)
                                bld.Append("<TCDChinh>1</TCDChinh>");
                            else
                                bld.Append("<TCDChinh>2</TCDChinh>");
                        }

                        bld.Append("<TgTCThue>" + Math.Round(Common.CheckNullNumber(drTT["TONG_TIEN_HANG"]), 4).ToString() + "</TgTCThue>");
                        bld.Append("<TgTThue>" + Math.Round(Common.CheckNullNumber(drTT["TONG_TIEN_THUE"]), 4).ToString() + "</TgTThue>");
                    }
                    else if (loaiHD == "02" || loaiHD == "04")
                        xmlTTKHacHD = "<TTin><TTruong>Tổng tiền hàng</TTruong><KDLieu>numeric</KDLieu><DLieu>" + Math.Round(Common.CheckNullNumber(drTT["TONG_TIEN_HANG"]), 4).ToString() + "</DLieu></TTin>";

                    // Other fees are written only when positive, and always under a fixed label;
                    // the trade discount total below follows the same positive-only rule.
                    if (Common.CheckNullNumber(drTT["TONG_PHI_KHAC"]) > 0)
                    {
                        bld.Append("<DSLPhi>");
                        bld.Append("<LPhi>");
                        bld.Append("<TLPhi>Phí khác</TLPhi>");
                        bld.Append("<TPhi>" + Math.Round(Common.CheckNullNumber(drTT["TONG_PHI_KHAC"]), 4).ToString() + "</TPhi>");
                        bld.Append("</LPhi>");
                        bld.Append("</DSLPhi>");
                    }

                    if (Common.CheckNullNumber(drTT["TONG_CHIET_KHAU"]) > 0)
                        bld.Append("<TTCKTMai>" + Math.Round(Common.CheckNullNumber(drTT["TONG_CHIET_KHAU"]), 4).ToString() + "</TTCKTMai>");

                    // Applies the same sign rule as TCDChinh, this time to the total payable.
                    if (iTrangThaiDC == 5 || iTrangThaiDC == 9)
                    {
                        if (Common.CheckNullNumber(drTT["TONG_THANH_TOAN"]) >= 0)
                            bld.Append("<TCDCTTTToan>1</TCDCTTTToan>");
                        else
                            bld.Append("<TCDCTTTToan>2</TCDCTTTToan>");
                    }

                    bld.Append("<TgTTTBSo>" + Math.Round(Common.CheckNullNumber(drTT["TONG_THANH_TOAN"]), 4).ToString() + "</TgTTTBSo>");
                    bld.Append("<TgTTTBChu>" + Common.ConvertXMLData(drTT["TONG_THANH_TOAN_BANG_CHU"].ToString()) + "</TgTTTBChu>");

                    // Section 4 adds extension entries to the totals TTKhac, after any 02 or 04
                    // goods total entry set above.
                    xmlTTKHacHD += CreateNoteExtension_TT68_HoaDon(4, loaiHD, iTrangThaiDC.ToString(), drTT,
                            dtExtensionConfig, dsExtension,
                            dr_Extension_DHOADON,
                            dsCol_DHOADON_Extension_ActiveInXML);

                    errorGetDataExtension_DHOADON = "";
                    dataXMLCustomize_DHOADON = "";
                    dataXMLCustomize_DHOADON = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, ds, dsHH, connection, 4, ref errorGetDataExtension_DHOADON);

                    if (!string.IsNullOrEmpty(dataXMLCustomize_DHOADON))
                        xmlTTKHacHD += dataXMLCustomize_DHOADON;
                    else if (!string.IsNullOrEmpty(errorGetDataExtension_DHOADON))
                    {
                        error = MsgLib.LoiXuatHoaDon;
                        error.Description = errorGetDataExtension_DHOADON;
                    }

                    if (!string.IsNullOrEmpty(xmlTTKHacHD))
                        bld.Append("<TTKhac>" + xmlTTKHacHD + "</TTKhac>");

                    xmlTTKHacHD = "";

                    bld.Append("</TToan>");
                }
                bld.Append("</NDHDon>");


                // The display type depends only on the header flag, so a list invoice shown with
                // full lines still reports BK.
                string strLoaiHienThi = "HD";
                if (isBangkehanghoa == 1)
                    strLoaiHienThi = "BK";

                // This trailing TTKhac is always written because the display type entry is
                // unconditional. Its entries are appended directly, without a second TTKhac
                // wrapper.
                bld.Append("<TTKhac>");

                if (!string.IsNullOrEmpty(diadiem))
                {
                    bld.Append("<TTin><TTruong>Dia diem xuat CTTNCN</TTruong><KDLieu>string</KDLieu><DLieu>" + Common.ConvertXMLData(diadiem) + "</DLieu></TTin>");
                }

                bld.Append("<TTin><TTruong>Loại hiển thị</TTruong><KDLieu>string</KDLieu><DLieu>" + strLoaiHienThi + "</DLieu></TTin>");

                // Plain assignment is enough here because xmlTTKHacHD was reset after the previous
                // section.
                xmlTTKHacHD = CreateNoteExtension_TT68_HoaDon(5, loaiHD, iTrangThaiDC.ToString(), drTT,
                            dtExtensionConfig, dsExtension,
                            dr_Extension_DHOADON,
                            dsCol_DHOADON_Extension_ActiveInXML);

                if (!string.IsNullOrEmpty(xmlTTKHacHD))
                    bld.Append(xmlTTKHacHD);

                // This is the invoice-level counterpart of the goods step: when the invoice config
                // has no ready-made TTKhac, CreateNodeExtension_TT68 builds entries from the whole
                // extension dataset.
                if (hasTheKhacDauHoaDon == false && dr_Extension_DHOADON.Length > 0)
                {
                    var xmlDSContractHDKDAUHD = CreateNodeExtension_TT68(dsExtension, dsCol_DHOADON_Extension_ActiveInXML);
                    if (!string.IsNullOrEmpty(xmlDSContractHDKDAUHD))
                        bld.Append(xmlDSContractHDKDAUHD);
                }

                errorGetDataExtension_DHOADON = "";
                dataXMLCustomize_DHOADON = "";
                // Section 5 customised XML is appended straight into the open trailing TTKhac.
                dataXMLCustomize_DHOADON = InvoiceMasterAddXMLCustomize_TT68(dHoadonId, ds, dsHH, connection, 5, ref errorGetDataExtension_DHOADON);

                if (!string.IsNullOrEmpty(dataXMLCustomize_DHOADON))
                    bld.Append(dataXMLCustomize_DHOADON);
                else if (!string.IsNullOrEmpty(errorGetDataExtension_DHOADON))
                {
                    error = MsgLib.LoiXuatHoaDon;
                    error.Description = errorGetDataExtension_DHOADON;
                }

                bld.Append("</TTKhac>");
                bld.Append("</DLHDon>");

                // The QR data element sits after DLHDon inside HDon and is left out when
                // MA_QR_CODE is empty.
                if (!string.IsNullOrEmpty(drTT["MA_QR_CODE"].ToString()))
                {
                    bld.Append("<DLQRCode>" + Common.ConvertXMLData(drTT["MA_QR_CODE"].ToString()) + "</DLQRCode>");
                }


                bld.Append("</HDon>");

                xmlRes = bld.ToString(); //NOSONAR
                return xmlRes;
            }
            catch (Exception ex)
            {
                error = MsgLib.LoiXuatHoaDon;
                error.Description = ex.Message;
                return "";
            }
            finally
            {
                // Runs on success and failure alike, closing the connection and restoring the
                // culture saved at the start.
                if (connection.State == ConnectionState.Open)
                {
                    connection.Close();
                }
                System.Threading.Thread.CurrentThread.CurrentCulture = ci;
            }
        }

        #endregion
    }
}
