/*
 * Input and output shapes for sending. The input carries the XML to send, signing settings
 * including a default X509 certificate, the TVAN URL and credentials, and a list of per-invoice
 * XML items. PhienBanXML defaults to 2, the two integer flags default to 0, and NguoiXuLy and
 * XmlDuLieu start as empty strings. The list properties have no initializer, so they stay null
 * until assigned. The output's error text is empty by default.
 */
using System.Collections.Generic;

namespace TruyenNhanTVAN
{
    public class clsGuiThongDiepInput
    {
        public string KyDuLieu { get; set; }
        public string LoaiKy { get; set; }
        public string NguoiXuLy { get; set; } = "";
        public string XmlDuLieu { get; set; } = "";
        public System.Security.Cryptography.X509Certificates.X509Certificate2 certDefault { get; set; }
        public string UrlTVAN { get; set; }
        public string PasswordTVAN { get; set; }
        public string UsernameTVAN { get; set; }
        public int PhienBanXML { get; set; } = 2;
        public int KhongSDTransaction { get; set; } = 0;
        public int IsTongHopSaiSot { get; set; } = 0;
        public List<clsNoiDungCapMa> DanhSachXML { get; set; }
        public string UrlAPI_KySo { get; set; }
        public string PasswordAPI_KySo { get; set; }

    }
    public class clsNoiDungCapMa
    {
        public decimal DHOADONID { get; set; }
        public string NoiDungXML { get; set; }
        public int DaGui { get; set; }
    }
    public class clsGuiThongDiepOutput
    {
        public List<string> MaThongDiep { get; set; }
        public string error { get; set; } = "";
    }
}
