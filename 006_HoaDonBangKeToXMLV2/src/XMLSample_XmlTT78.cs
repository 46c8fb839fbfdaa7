/*
 * Builds a template invoice in the XmlThongTu78_NghiDinh123 model and returns it serialized as
 * XML. The template holds the seller details from BenBan, a blank buyer, ten blank goods rows, 5%
 * and 10% tax-rate summary rows, and a print-info node. Any exception is caught: its message goes
 * to MsgErr and the method returns an empty string, so callers should test MsgErr or the result.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using HoaDonBangKeToXML_V2;

namespace HoaDonBangKeToXML_V2
{
    public class XMLSample_XmlTT78
    {
        /// <summary>
        /// Khởi tạo 1 chuỗi XML hóa đơn 
        /// </summary>
        /// <param name="KyHieuAllInOne">Ký hiệu của hóa đơn dạng 2 ký tự</param>
        /// <param name="TenHD">Tên hóa đơn hiển thị trên XML</param>
        /// <param name="BenBan">Chứa thông tin bên bán bao gồm MST, Tên, Địa chỉ, điện thoại</param>
        public static string CreateDataTemp(out string MsgErr, string KyHieuAllInOne, string TenHD, XmlThongTu78_NghiDinh123.NBan BenBan, bool isChuyenDoi = false, DateTime? ngayPhatHanh = null)
        {
            // MsgErr is cleared first, so an empty MsgErr after the call means success.
            MsgErr = "";
            try
            {
                // The first character becomes KHMSHDon and the rest becomes KHHDon. For example,
                // "1C23TAA" gives "1" and "C23TAA", a one-character input gives that character and
                // "", and "" gives "" for both. A null input throws and ends in the catch.
                string strKyHieuHoaDon = KyHieuAllInOne.Length > 0 ? KyHieuAllInOne.Substring(0, 1) : "";
                string strKyHieuPhatHanh = KyHieuAllInOne.Length > 0 ? KyHieuAllInOne.Substring(1) : "";
                XmlThongTu78_NghiDinh123.HDon x = new XmlThongTu78_NghiDinh123.HDon();

                x.DLHDon.TTChung.PBan = "2.0.0";
                x.DLHDon.TTChung.THDon = TenHD;
                x.DLHDon.TTChung.KHMSHDon = strKyHieuHoaDon;
                x.DLHDon.TTChung.KHHDon = strKyHieuPhatHanh;
                x.DLHDon.TTChung.SHDon = "0";
                // NLap is taken as given, so it stays null when the caller omits ngayPhatHanh.
                x.DLHDon.TTChung.NLap = ngayPhatHanh;
                x.DLHDon.TTChung.DVTTe = "VND";
                x.DLHDon.TTChung.TGia = 1;
                // Setting TTKhac to null replaces the empty list made by the constructor.
                // XmlSerializer then writes no TTKhac element here, and the same applies to NBan
                // and NMua below.
                x.DLHDon.TTChung.TTKhac = null;

                // Seller fields are copied one by one, so BenBan's DCTDTu and Website are not
                // carried over. A null BenBan throws and ends in the catch.
                x.DLHDon.NDHDon.NBan.Ten = BenBan.Ten;
                x.DLHDon.NDHDon.NBan.MST = BenBan.MST;
                x.DLHDon.NDHDon.NBan.DChi = BenBan.DChi;
                x.DLHDon.NDHDon.NBan.TNHang = BenBan.TNHang;
                x.DLHDon.NDHDon.NBan.STKNHang = BenBan.STKNHang;
                x.DLHDon.NDHDon.NBan.SDThoai = BenBan.SDThoai;
                x.DLHDon.NDHDon.NBan.Fax = BenBan.Fax;
                x.DLHDon.NDHDon.NBan.TTKhac = null;

                // Buyer strings are set to "" so that each one appears as an empty element in the
                // template.
                x.DLHDon.NDHDon.NMua.Ten = "";
                x.DLHDon.NDHDon.NMua.MST = "";
                x.DLHDon.NDHDon.NMua.DChi = "";
                x.DLHDon.NDHDon.NMua.MKHang = "";
                x.DLHDon.NDHDon.NMua.SDThoai = "";
                x.DLHDon.NDHDon.NMua.DCTDTu = "";
                x.DLHDon.NDHDon.NMua.HVTNMHang = "";
                x.DLHDon.NDHDon.NMua.TNHang = "";
                x.DLHDon.NDHDon.NMua.STKNHang = "";
                x.DLHDon.NDHDon.NMua.TTKhac = null;

                #region Tạo ra 10 hàng hóa dịch vụ trống
                x.DLHDon.NDHDon.DSHHDVu.ListHHDVu = new List<XmlThongTu78_NghiDinh123.HHDVu>();
                // Every one of the ten rows gets TChat "1" and STT "1". All other shown fields are
                // left "".
                for (int i = 1; i <= 10; i++)
                {
                    XmlThongTu78_NghiDinh123.HHDVu ihhdv = new XmlThongTu78_NghiDinh123.HHDVu();
                    ihhdv.TChat = "1";
                    ihhdv.STT = "1";
                    ihhdv.THHDVu = "";

                    ihhdv.DVTinh = "";
                    ihhdv.SLuong = "";
                    ihhdv.DGia = "";
                    ihhdv.ThTien = "";
                    ihhdv.TSuat = "";
                    x.DLHDon.NDHDon.DSHHDVu.ListHHDVu.Add(ihhdv);
                }
                #endregion

                // This replaces the empty list the THTTLTSuat constructor created. The two rows
                // below are the only tax-rate entries.
                x.DLHDon.NDHDon.TToan.THTTLTSuat.LTSuat = new List<XmlThongTu78_NghiDinh123.LTSuat>();

                #region Thêm vào 2 cột thuế suất 5% và 10%
                XmlThongTu78_NghiDinh123.LTSuat SP_LTSuat5 = new XmlThongTu78_NghiDinh123.LTSuat();
                SP_LTSuat5.TSuat = "5%";
                SP_LTSuat5.ThTien = "";
                SP_LTSuat5.TThue = "";
                x.DLHDon.NDHDon.TToan.THTTLTSuat.LTSuat.Add(SP_LTSuat5);

                XmlThongTu78_NghiDinh123.LTSuat SP_LTSuat10 = new XmlThongTu78_NghiDinh123.LTSuat();
                SP_LTSuat10.TSuat = "10%";
                SP_LTSuat10.ThTien = "";
                SP_LTSuat10.TThue = "";
                x.DLHDon.NDHDon.TToan.THTTLTSuat.LTSuat.Add(SP_LTSuat10);
                #endregion

                // HDon starts with EVTARONode null. Assigning it here is what makes the EVTARONode
                // element appear. NgayCD gets the current time whether or not isChuyenDoi is set.
                x.EVTARONode = new XmlThongTu78_NghiDinh123.EVTARONode();
                x.EVTARONode.TTInHoaDon.NguoiIn = "";
                x.EVTARONode.TTInHoaDon.HDChuyenDoi = isChuyenDoi;
                x.EVTARONode.TTInHoaDon.NgayCD = DateTime.Now;

                XmlSerializer serializer = new XmlSerializer(typeof(XmlThongTu78_NghiDinh123.HDon), new XmlRootAttribute("HDon"));
                string _return = "";
                using (Utf8StringWriter sw = new Utf8StringWriter())
                {
                    // Unlike MakeStringXML, no empty namespace mapping is passed here.
                    serializer.Serialize(sw, x, null);
                    _return = sw.ToString();
                }
                return _return;
            }
            catch (Exception ex) { MsgErr = ex.Message; }
            // Reached only after an exception, when MsgErr already holds its message.
            return string.Empty;
        }
    }
}
