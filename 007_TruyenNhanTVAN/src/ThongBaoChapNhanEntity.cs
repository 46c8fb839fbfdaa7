/*
 * Filled by LayThongTinThongBaoChapNhan; GChu holds reason or invoice lines, each ending in a
 * newline.
 */
namespace TruyenNhanTVAN
{
    public class ThongBaoChapNhanEntity
    {
        public string So { get; set; }
        public string Ten { get; set; }
        public string NTBao { get; set; }
        public string GChu { get; set; }
    }
}
