/*
 * Serializable line-item record holding codes, names, unit, quantity, prices, amounts, grouping
 * and note fields. It is the element type of HoaDonEntity's HangHoas list.
 */
namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;
    using System.Web;

    [Serializable]
    public class HangHoaEntity
    {
        #region Properties
        /// <summary>
        /// Unsigned, so a negative sequence number cannot be stored; an unset value is 0.
        /// </summary>
        public UInt32 SoThuTu { get; set; }
        public string MaHang { get; set; }
        public string TenHang { get; set; }
        public string DonViTinh { get; set; }
        /// <summary>
        /// SoLuong, DonGia, Vat and TienVat are nullable, so absent values stay null. ThanhTien and
        /// DieuChinh are not nullable and default to 0.
        /// </summary>
        public decimal? SoLuong { get; set; }
        public decimal? DonGia { get; set; }
        public decimal ThanhTien { get; set; }
        public int? Vat { get; set; }
        public decimal? TienVat { get; set; }
        public string MaNhom { get; set; }
        public string TenNhom { get; set; }
        public string MaDoiTuong { get; set; }
        public string TenDoiTuong { get; set; }
        public string GhiChu { get; set; }
        public int DieuChinh { get; set; }
        #endregion
        #region Methods
        /// <summary>
        /// All properties keep their defaults here: null strings, null nullable numbers, and 0 for
        /// ThanhTien and DieuChinh.
        /// </summary>
        public HangHoaEntity()
        { }
        #endregion
    }
}
