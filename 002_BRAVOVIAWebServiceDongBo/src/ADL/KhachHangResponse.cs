/*
 * Holds the customer the service returns for a tax-code lookup: code, tax code, unit name,
 * address, buyer and status, with a MsgError of its own beside the inherited base fields.
 */
namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;

    /// <summary>
    /// A customer found by tax code.
    /// </summary>
    [Serializable]
    public class KhachHangResponse : clsResponseBase
    {
        #region Properties
        public string MaKhachHang { get; set; }
        public string MaSoThueKhachHang { get; set; }
        public string TenDonVi { get; set; }
        public string DiaChi { get; set; }
        public string NguoiMuaHang { get; set; }
        public string TrangThai { get; set; }
        public MsgError MsgError { get; set; }
        #endregion
    }
}
