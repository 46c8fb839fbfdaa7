/*
 * Serializable invoice record that carries header data: type, form and series, number, creation
 * and issue dates, seller and buyer party details, totals, payment terms and adjustment
 * references. Line items sit in the HangHoas list of HangHoaEntity, and an optional MsgError can
 * travel with the record. No property is computed or validated here, so every value is exactly
 * what the caller assigns.
 */
namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;
    using System.Collections.Generic;
    [Serializable]
    public class HoaDonEntity
    {
        #region Properties

        /// <summary>
        /// A reference type left null by default, since nothing in this class sets it.
        /// </summary>
        public MsgError MsgError { get; set; }
        public string MaLoaiHoaDon { get; set; }
        public string TenLoaiHoaDon { get; set; }
        public string MauSo { get; set; }
        public string KyHieu { get; set; }
        public string SoHoaDon { get; set; }
        /// <summary>
        /// These dates are non-nullable, so an unset value is DateTime.MinValue rather than null,
        /// unlike NgayDieuChinh below.
        /// </summary>
        public DateTime NgayTaoHoaDon { get; set; }
        public DateTime NgayXuatHoaDon { get; set; }
        public string BenBanMaDonVi { get; set; }
        public string BenBanMaSoThue { get; set; }
        public string BenBanTenDonVi { get; set; }
        public string BenBanDiaChi { get; set; }
        public string BenBanDienThoai { get; set; }
        public string BenBanFax { get; set; }
        public string BenBanTaiKhoanNganHang { get; set; }
        public string BenBanTenNganHang { get; set; }
        public string BenMuaMaDonVi { get; set; }
        public string BenMuaMaSoThue { get; set; }
        public string BenMuaTenDonVi { get; set; }
        public string BenMuaHoTen { get; set; }
        public string BenMuaDiaChi { get; set; }
        public string BenMuaDienThoai { get; set; }
        public string BenMuaFax { get; set; }
        public string BenMuaEmail { get; set; }
        public string BenMuaTaiKhoanNganHang { get; set; }
        public string BenMuaTenNganHang { get; set; }
        /// <summary>
        /// The monetary amounts are decimal and default to 0, and no code here derives one total
        /// from the others.
        /// </summary>
        public decimal TienThueVat { get; set; }
        public decimal TongTienHang { get; set; }
        public decimal TongTienThanhToan { get; set; }
        public decimal TienChietKhau { get; set; }
        public string TongTienThanhToanBangChu { get; set; }
        public string DongTienThanhToan { get; set; }
        public string HinhThucThanhToan { get; set; }
        /// <summary>
        /// An unset exchange rate is 0, not 1.
        /// </summary>
        public decimal TyGia { get; set; }
        public string SoBienLai { get; set; }
        public string QuyenSo { get; set; }
        public string NguoiXuatHoaDon { get; set; }
        public decimal TamUng { get; set; }
        public string GhiChu { get; set; }
        public string NoiXuatHoaDon { get; set; }
        public int TrangThaiDieuChinh { get; set; }
        /// <summary>
        /// Not initialised, so it stays null until a caller assigns a list, and code that iterates
        /// it must handle null.
        /// </summary>
        public List<HangHoaEntity> HangHoas { get; set; }
        public string MaEinvoice { get; set; }
        public string MaXacThuc { get; set; }
        public string SoXacThuc { get; set; }
        public string SoXacThucGoc { get; set; }
        public string SoHoaDonGoc { get; set; }
        public string SoHoaDonGocId { get; set; }
        public string NoiDungDieuChinh { get; set; }
        public DateTime? NgayDieuChinh { get; set; } //Ngày điều chỉnh hóa đơn
        public string NoiDungHoaDonDienTu { get; set; } //Nội dung hóa đơn điện tử
        #endregion
    }
}
