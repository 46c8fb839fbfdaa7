/*
 * Result of LayThongTinThongDiep: the MLTDiep code and the description text found for it.
 */
namespace TruyenNhanTVAN
{
    public class ThongTinKyThuatEntity
    {
        public string NoiDung { get; set; }
        public int MLTDiep { get; set; }
    }
}
