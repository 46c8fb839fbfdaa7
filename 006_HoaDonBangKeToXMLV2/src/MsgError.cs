/*
 * Holds error records made of a code, a message and a description, plus a fixed table of shared
 * records coded 001 to 014. Callers pick a record from MsgLib and render it with ToString.
 */
namespace HoaDonBangKeToXML_V2 {
    public class MsgError {
        public string Code { get; set; }
        public string Message { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// Null members format as empty text, so a record with no Description renders as Code, a
        /// hyphen, Message and a trailing space.
        /// </summary>
        public override string ToString() {
            return string.Format("{0}-{1} {2}", Code, Message, Description);
        }
    }
    /// <summary>
    /// Each field is one shared instance in a mutable static field, so setting Description on it,
    /// or reassigning the field, changes what every later reader sees.
    /// </summary>
    public class MsgLib {
        public static MsgError DangNhapThatBai = new MsgError { Code = "001", Message = "Sai tài khoản mật khẩu" };
        public static MsgError ServiceKhongHopLe = new MsgError { Code = "002", Message = "Mã bản quyền không hợp lệ" };
        public static MsgError NhapSaiThongTin = new MsgError { Code = "003", Message = "Nhập sai thông tin " };
        public static MsgError LoiXacThuc = new MsgError { Code = "004", Message = "Lỗi trong quá trình xác thực với cơ quan thuế" };
        public static MsgError LoiXuatHoaDon = new MsgError { Code = "005", Message = "Lỗi trong quá trình xuất hóa đơn" };
        public static MsgError LoiXuatHoaDonXoaBo = new MsgError { Code = "006", Message = "Lỗi thông tin" };
        public static MsgError LoiHeThong = new MsgError { Code = "007", Message = "Lỗi hệ thống" };
        public static MsgError NhapSaiThongTinMauKyHieu = new MsgError { Code = "008", Message = "Nhập sai thông tin " };
        public static MsgError LoiHeThongCQT = new MsgError { Code = "009", Message = "Lỗi hệ thống của cơ quan thuế. Được phép xác thực lại" };
        public static MsgError LoiKySoHoaDon = new MsgError { Code = "010", Message = "Lỗi ký số hóa đơn" };
        public static MsgError XuatQuaSoLuong = new MsgError { Code = "011", Message = "Xuất quá số lượng hóa đơn cho phép trong một lần" };
        public static MsgError LoiXuatBangKe = new MsgError { Code = "012", Message = "Lỗi trong tạo bảng kê" };
        public static MsgError LoiXuatHoaDonExtension = new MsgError { Code = "013", Message = "Lỗi trong quá trình tạo hóa đơn extension" };
        public static MsgError LoiXuatHoaDonHangExtension = new MsgError { Code = "014", Message = "Lỗi trong quá trình tạo hóa đơn hàng extension" };
    }

}
