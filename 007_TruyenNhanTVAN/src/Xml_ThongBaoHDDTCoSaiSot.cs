using System;
using System.Data;
using System.Text;

namespace TruyenNhanTVAN
{
    /// <summary>
    /// Tạo XML thông báo hóa đơn điện tử có sai sót (mẫu 04/SS-HĐĐT, thông điệp 300).
    /// iLoai 1: the taxpayer's own notice; iLoai 2: an explanation answering the tax office's
    /// review notice (SO_THONG_BAO / NGAY_THONG_BAO of the rows). The part to sign is DLTBao
    /// (Id "data"); the signature goes into DSCKS/NNT.
    /// </summary>
    public static class Xml_ThongBaoHDDTCoSaiSot
    {
        public static string TaoXML_ThongBaoHoaDonDienTuCoSaiSot(int iLoai, string MaSoThue, DataRow[] drHoaDon, DataRow drDoanhNghiep, DataRow drDangKy)
        {
            if (drHoaDon == null || drHoaDon.Length == 0) return "";
            StringBuilder xml = new StringBuilder();
            xml.Append("<TBao><DLTBao Id=\"data\">");
            xml.Append("<PBan>2.0.0</PBan>");
            xml.Append("<MSo>04/SS-HĐĐT</MSo>");
            xml.Append("<Ten>Thông báo hóa đơn điện tử có sai sót</Ten>");
            xml.Append("<Loai>" + iLoai + "</Loai>");
            if (iLoai == 2)
            {
                xml.Append("<So>" + Common.ConvertXMLData(drHoaDon[0]["SO_THONG_BAO"]) + "</So>");
                xml.Append("<NTBCCQT>" + XmlBangTongHop.NgayXml(drHoaDon[0]["NGAY_THONG_BAO"]) + "</NTBCCQT>");
            }
            string tenCQT = Common.CheckNullString(drDangKy["CQT_QUANLY"]);
            if (tenCQT == "") tenCQT = Common.CheckNullString(drDoanhNghiep["TEN_CO_QUAN_THUE"]);
            xml.Append("<MCQT>" + Common.ConvertXMLData(drDangKy["MA_CQT_QUANLY"]) + "</MCQT>");
            xml.Append("<TCQT>" + Common.ConvertXMLData(tenCQT) + "</TCQT>");
            xml.Append("<TNNT>" + Common.ConvertXMLData(drDoanhNghiep["TEN_DV"]) + "</TNNT>");
            xml.Append("<MST>" + Common.ConvertXMLData(MaSoThue) + "</MST>");
            xml.Append("<DDanh>" + Common.ConvertXMLData(drDangKy["DIA_DANH"]) + "</DDanh>");
            xml.Append("<NTBao>" + DateTime.Now.ToString("yyyy-MM-dd") + "</NTBao>");
            xml.Append("<DSHDon>");
            for (int i = 0; i < drHoaDon.Length; i++)
            {
                DataRow dr = drHoaDon[i];
                xml.Append("<HDon>");
                xml.Append("<STT>" + (i + 1) + "</STT>");
                xml.Append("<MCQTCap>" + Common.ConvertXMLData(dr["SO_XAC_THUC"]) + "</MCQTCap>");
                xml.Append("<KHMSHDon>" + Common.ConvertXMLData(dr["MAU_SO"]) + "</KHMSHDon>");
                xml.Append("<KHHDon>" + Common.ConvertXMLData(dr["KY_HIEU"]) + "</KHHDon>");
                xml.Append("<SHDon>" + Common.ConvertXMLData(dr["SO_HOA_DON"]) + "</SHDon>");
                xml.Append("<Ngay>" + XmlBangTongHop.NgayXml(dr["NGAY_HOA_DON"]) + "</Ngay>");
                // 1: hóa đơn theo Nghị định 123 (TT78/TT68), 2: hóa đơn theo quy định cũ.
                xml.Append("<LADHDDT>" + (Common.CheckNullInt(dr["IS_TT68"]) == 1 ? 1 : 2) + "</LADHDDT>");
                xml.Append("<TCTBao>" + TinhChatThongBao(dr) + "</TCTBao>");
                xml.Append("<LDo>" + Common.ConvertXMLData(dr["LY_DO_XU_LY"]) + "</LDo>");
                xml.Append("</HDon>");
            }
            xml.Append("</DSHDon></DLTBao><DSCKS><NNT></NNT></DSCKS></TBao>");
            return xml.ToString();
        }

        /// <summary>
        /// 1 hủy, 2 điều chỉnh, 3 thay thế, 4 giải trình: an invoice with an explanation record
        /// is 4; an original that was replaced (TRANG_THAI_DIEU_CHINH 2) is 3, one that was adjusted
        /// (4) is 2, any other is cancelled.
        /// </summary>
        private static int TinhChatThongBao(DataRow dr)
        {
            if (Common.CheckNullInt(dr["GIAI_TRINH"]) == 1) return 4;
            int dieuChinh = Common.CheckNullInt(dr["TRANG_THAI_DIEU_CHINH"]);
            if (dieuChinh == 2) return 3;
            if (dieuChinh == 4) return 2;
            return 1;
        }
    }
}
