/*
 * Holds the fields DocPhanHoiXMLThongDiep reads from one node, each stored as trimmed text and
 * printed in this order.
 */
namespace TruyenNhanTVAN
{
    public class PhanHoiThongDiepEntity
    {
        public string MCCQT { get; set; }

        public string THDon { get; set; }

        public string KHMSHDon { get; set; }

        public string KHHDon { get; set; }

        public string SHDon { get; set; }

        public string NLap { get; set; }
    }
}
