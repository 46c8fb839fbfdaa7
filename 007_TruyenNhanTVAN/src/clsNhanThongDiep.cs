/*
 * Input and output shapes for receiving. The input lists message codes and decimal IDs plus the
 * TVAN URL and credentials, with PhienBanXML defaulting to 2. The output returns the XML, the
 * codes, per-message error lists in which each clsThongTinLoi holds clsChiTietLoi entries of
 * MaLoi, MoTa and HDXLy, and the IDs that succeeded. Unlike the send output, error has no default,
 * so it stays null until set.
 */
using System.Collections.Generic;

namespace TruyenNhanTVAN
{
    public class clsNhanThongDiepInput
    {
        public List<string> ListMaThongDiep { get; set; }
        public string UrlTVAN { get; set; }
        public string PasswordTVAN { get; set; }
        public string UsernameTVAN { get; set; }
        public int PhienBanXML { get; set; } = 2;
        public List<decimal> DanhSachID { get; set; }
    }
    public class clsNhanThongDiepOutput
    {
        public string error { get; set; }
        public List<string> MaThongDiep { get; set; }
        public string XmlDuLieu { get; set; }
        public List<clsThongTinLoi> DanhSachLoi { get; set; }
        public List<decimal> DanhSachIDThanhCong { get; set; }
        public string MaCQTCap { get; set; }
    }
    public class clsThongTinLoi
    {
        public string MaThongDiep { get; set; }
        public List<clsChiTietLoi> Chitiet { get; set; }
    }
    public class clsChiTietLoi
    {
        public string MaLoi { get; set; }
        public string MoTa { get; set; }
        public string HDXLy { get; set; }
    }
}
