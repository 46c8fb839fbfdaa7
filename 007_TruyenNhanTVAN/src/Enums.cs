namespace TruyenNhanTVAN
{
    /// <summary>
    /// Loại thông điệp gửi cơ quan thuế; the value is the message type code written in MLTDiep.
    /// </summary>
    public enum EnumLoaiThongDiep
    {
        GuiToKhaiDangKy = 100,
        GuiHoaDonCapMa = 200,
        ChuyenDuLieuDHKhongMa = 203,
        ThongBaoSaiSot = 300,
        BangDuLieuTongHop = 400,
        GuiHoaDonCapMa_TheoLo = 1000
    }

    /// <summary>
    /// Loại cấu hình xử lý đọc từ SYSPARA (KiemTra_CauHinh_XuLy).
    /// </summary>
    public enum EnumLoai_CauHinh
    {
        BarCode = 1,
        XuLySauCapMa = 2
    }
}

namespace EVTARO.InvoiceEinvoiceVIP
{
    /// <summary>
    /// Trạng thái điều chỉnh của hóa đơn (TRANG_THAI_DIEU_CHINH).
    /// </summary>
    public enum EnumAdjustType
    {
        Adjust = 2,
        AdjustDelete = 3,
        AdjustCoupon = 4,
        AdjustDeleteReplace = 5
    }

    /// <summary>
    /// Trạng thái hóa đơn (TRANG_THAI / TRANG_THAI_HOA_DON).
    /// </summary>
    public enum EnumInvoiceStatus
    {
        NotSendTVAN = -2,
        AdjustInvoice = 3
    }
}
