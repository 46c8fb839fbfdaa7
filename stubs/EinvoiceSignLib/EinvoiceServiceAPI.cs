// Plain stand-in for the client of the remote signing service of the outside library EinvoiceSignLib
// (used only when UrlAPI_KySo is set). No such service runs here: it signs nothing and says so.
namespace EinvoiceSignLib
{
    public class KySoResult
    {
        public string XMLResult { get; set; }
        public string sError { get; set; }
    }

    public class EinvoiceServiceAPI
    {
        private readonly string sUrl;

        public EinvoiceServiceAPI(string url)
        {
            sUrl = url;
        }

        public KySoResult KySoHoaDon(string sXml, string sMaSoThue, string sMatKhau)
        {
            return new KySoResult { XMLResult = "", sError = "Không có dịch vụ ký số tại " + sUrl };
        }
    }
}
