/*
 * Declares three enums with explicit integer values: five data kinds numbered 1 to 5, a response
 * state where ERROR is 0 and SUCCESS is 1, and nine invoice adjustment states numbered 1 to 9.
 */
namespace HoaDonBangKeToXML
{
    public enum KieuDuLieu
    {
        KIEU_TEXT = 1,
        KIEU_INT = 2,
        KIEU_DATE = 3,
        KIEU_NVARCHAR = 4,
        KIEU_DECIMAL = 5
    }

    public enum TRANG_THAI_RESPONSE
    {
        ERROR = 0,
        SUCCESS = 1
    }
    public enum TRANG_THAI_DIEU_CHINH_HOA_DON
    {
        HOA_DON_GOC = 1,
        HOA_DON_BI_THAY_THE = 2,
        HOA_DON_THAY_THE = 3,
        HOA_DON_BI_DIEU_CHINH = 4,
        HOA_DON_DIEU_CHINH = 5,
        HOA_DON_BI_XOA_BO = 6,
        HOA_DON_XOA_BO = 7,
        HOA_DON_HUY = 8,
        HOA_DON_DC_CHIET_KHAU = 9
    }
}
