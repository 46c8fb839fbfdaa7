/*
 * Catalogue of MsgError instances with fixed codes and Vietnamese messages, the same type as the
 * MsgError properties on the response and invoice classes. Codes run from 001 to 016 in the
 * sections marked by the comments. Each field is one shared static instance and is not readonly,
 * so reassigning a field changes what every later reader gets.
 */
namespace BRAVOVIA.WebServiceDongBo
{
    public class MsgLib
    {
        #region Methods
        /// <summary>
        /// Every message is static, so this public constructor gives access to nothing that the
        /// type name does not already give.
        /// </summary>
        public MsgLib()
        {
        }
        #endregion
        //Đăng nhập
        public static MsgError DangNhapThatBai = new MsgError { Code = "001", Message = "Sai tài khoản mật khẩu" };
        public static MsgError ServiceKhongHopLe = new MsgError { Code = "002", Message = "Mã bản quyền không hợp lệ" };
        
        // Lấy danh sách hóa đơn
        public static MsgError NhapSaiThongTin = new MsgError { Code = "003", Message = "Nhập sai thông tin " };
        
        //Invoice Đồng bộ hóa đơn điện tử
        public static MsgError LoiXacThuc = new MsgError { Code = "004", Message = "Lỗi trong quá trình xác thực với cơ quan thuế" };
        public static MsgError LoiXuatHoaDon = new MsgError { Code = "005", Message = "Lỗi trong quá trình xuất hóa đơn" };
        public static MsgError LoiXuatHoaDonXoaBo = new MsgError { Code = "006", Message = "Lỗi thông tin" };
        public static MsgError LoiHeThong = new MsgError { Code = "007", Message = "Lỗi hệ thống" };
        /// <summary>
        /// Codes 003 and 008 carry the same message text, so only the Code tells them apart.
        /// </summary>
        public static MsgError NhapSaiThongTinMauKyHieu = new MsgError { Code = "008", Message = "Nhập sai thông tin " };
        public static MsgError LoiHeThongCQT = new MsgError { Code = "009", Message = "Lỗi hệ thống của cơ quan thuế. Được phép xác thực lại" };
        //Bill Đồng bộ hóa đơn điên tử
        public static MsgError LoiKySoHoaDon = new MsgError { Code = "010", Message = "Lỗi ký số hóa đơn" };
        /// <summary>
        /// Code 011 follows 010 in the same section, so the codes stay unique across the whole
        /// catalogue.
        /// </summary>
        public static MsgError LoiHeThongServer = new MsgError { Code = "011", Message = "Lỗi hệ thống server" };


        //---------Web Service SMS
        public static MsgError LoiGuiTinNhan = new MsgError { Code = "012", Message = "Lỗi gửi tin nhắn" };

        //----------Web Service đồng bộ trạng thái hóa đơn
          public static MsgError LoiCapNhatTrangThaiDaKy = new MsgError { Code = "013", Message = "Lỗi cập nhật trạng thái đồng bộ hóa đơn đã ký" };
          /// <summary>
          /// Codes 013 to 016 end the sequence, so a new error should take 017 to keep codes
          /// distinct.
          /// </summary>
          public static MsgError LoiLayDanhSachKhachHangDaKy = new MsgError { Code = "014", Message = "Lỗi lấy danh sách háo đơn khách hàng đã ký" };
          public static MsgError LoiCapNhatTrangThaiDaXem = new MsgError { Code = "015", Message = "Lỗi cập nhật trạng thái đồng bộ hóa đơn đã xem" };
          public static MsgError LoiLayDanhSachKhachHangDaXem = new MsgError { Code = "016", Message = "Lỗi lấy danh sách háo đơn khách hàng đã xem" };
    }
}
