using System.IO;
using System.Text;

namespace HoaDonBangKeToXML_V2
{
    /// <summary>
    /// A StringWriter that reports UTF-8, so serialized XML declares encoding="utf-8".
    /// </summary>
    public class Utf8StringWriter : StringWriter
    {
        public override Encoding Encoding
        {
            get { return Encoding.UTF8; }
        }
    }
}
