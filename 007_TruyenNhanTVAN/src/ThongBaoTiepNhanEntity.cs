/*
 * Filled by LayThongTinThongBaoTiepNhan; GChu receives error text chosen by MLTDiep and MA_LOAI,
 * and is otherwise null.
 */
namespace TruyenNhanTVAN
{
    public class ThongBaoTiepNhanEntity
    {
        public string So { get; set; }
        public string Ten { get; set; }
        public string NTBao { get; set; }
        public string TGNhan { get; set; }
        public string GChu { get; set; }
    }
}
