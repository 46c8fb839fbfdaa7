/*
 * Data holder with a decimal ID and a GUID kept as a string; it has no behavior.
 */
namespace TruyenNhanTVAN
{
    public class clsChiTietThongDiep
    {
        public decimal IDNghiepVu { get; set; }
        public string GuidNghiepVu { get; set; }
    }
}
