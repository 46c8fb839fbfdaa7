/*
 * Builds a blank invoice template as an XML string. It fills an XmlThongTu68.HDon object with
 * fixed general fields, seller details from the arguments, an empty buyer, ten empty goods rows
 * and two tax-rate summary rows. It then serializes the object with the root element HDon through
 * a Utf8StringWriter. On success the caller gets the XML and an empty MsgErr. On any exception the
 * caller gets an empty string and the exception message in MsgErr. No state is kept between calls.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Xml.Serialization;
using System.Windows.Forms;
using HoaDonBangKeToXML_V2;

namespace HoaDonBangKeToXML
{
    public class XMLSample_XmlTT78
    {
        public static string CreateDataTemp(out string MsgErr,
                                     string invoiceSeries,
                                     string invoiceName,
                                     string sellerLegalName,
                                     string sellerTaxCode,
                                     string sellerAddressLine,
                                     string sellerPhoneNumber,
                                     string sellerFax,
                                     string sellerBankAccount,
                                     string sellerBankName,
                                     string sellerFaxNumber,
                                     bool isChuyenDoi = false,
                                     string ngayPhatHanh = "")
        {
            // MsgErr is set before any work, so an empty MsgErr together with a non-empty result
            // marks success.
            MsgErr = "";
            try
            {
                #region Khai báo biến
                //Thông tin chung
                string PBan = "1.0.0";
                string THDon = invoiceName;   //Tên hóa đơn: Hóa đơn giá trị gia tăng
                // Only the first character of the series is kept here, while KHHDon keeps the
                // whole value; for example "1C23TAA" gives "1" and "1C23TAA". An empty series
                // gives "". A null series throws, which ends up in the catch block.
                string KHMSHDon = invoiceSeries.Length > 0 ? invoiceSeries.Substring(0, 1) : "";
                string KHHDon = invoiceSeries;
                // The invoice number is fixed at "0" because this builds a template, not an issued
                // invoice.
                string SHDon = "0";
                // Only an empty string selects today's date in yyyy-MM-dd form. Any other value,
                // including null, is copied as given with no format check.
                string TDLap = ngayPhatHanh == "" ? DateTime.Now.ToString("yyyy-MM-dd") : ngayPhatHanh;
                string DVTTe = "VND";
                string TGia = "1";

                //Thông tin người bán
                string Ten = sellerLegalName;
                string MST = sellerTaxCode;
                string DChi = sellerAddressLine;

                //Thông tin người mua
                string mua_Ten = "";
                string mua_MST = "";
                string mua_DChi = "";

                #endregion

                #region Tạo data
                // Tạo dữ liệu/data cho request
                XmlThongTu68.HDon data = new XmlThongTu68.HDon();
                data.DLHDon.TTChung.PBan = PBan;
                data.DLHDon.TTChung.THDon = THDon;
                data.DLHDon.TTChung.KHMSHDon = KHMSHDon;
                data.DLHDon.TTChung.KHHDon = KHHDon;
                data.DLHDon.TTChung.SHDon = SHDon;
                data.DLHDon.TTChung.TDLap = TDLap;
                data.DLHDon.TTChung.DVTTe = DVTTe;
                data.DLHDon.TTChung.TGia = TGia;
                data.DLHDon.TTChung.TTKhac = null;

                data.DLHDon.NDHDon.NBan.Ten = Ten;
                data.DLHDon.NDHDon.NBan.MST = MST;
                data.DLHDon.NDHDon.NBan.DChi = DChi;
                // Bank name, account, phone and fax fill these dedicated fields and are repeated
                // in the TTKhac list below.
                data.DLHDon.NDHDon.NBan.TNHang = sellerBankName;
                data.DLHDon.NDHDon.NBan.STKNHang = sellerBankAccount;
                data.DLHDon.NDHDon.NBan.SDThoai = sellerPhoneNumber;
                data.DLHDon.NDHDon.NBan.Fax = sellerFaxNumber;
                // Four extra-info entries, all typed "string", each carry one of the same seller
                // values shown in the dedicated fields above.
                data.DLHDon.NDHDon.NBan.TTKhac = new List<XmlThongTu68.TTin>
                {
                    new XmlThongTu68.TTin()
                    {
                         TTruong = "Tên ngân hàng",
                         KDLieu = "string",
                         DLieu = sellerBankName
                    },
                    new XmlThongTu68.TTin()
                    {
                         TTruong = "Số tài khoản",
                         KDLieu = "string",
                         DLieu = sellerBankAccount
                    },
                    new XmlThongTu68.TTin()
                    {
                         TTruong = "Điện thoại",
                         KDLieu = "string",
                         DLieu = sellerPhoneNumber
                    },
                    new XmlThongTu68.TTin()
                    {
                         TTruong = "Fax",
                         KDLieu = "string",
                         DLieu = sellerFaxNumber
                    },
                };

                // The buyer section is serialized with empty strings.
                data.DLHDon.NDHDon.NMua.Ten = mua_Ten;
                data.DLHDon.NDHDon.NMua.MST = mua_MST;
                data.DLHDon.NDHDon.NMua.DChi = mua_DChi;
                data.DLHDon.NDHDon.NMua.TTKhac = null;

                data.DLHDon.NDHDon.DSHHDVu.ListHHDVu = new List<XmlThongTu68.HHDVu>();
                // The loop adds exactly ten rows. The index is not written into any field, so STT
                // stays empty.
                for(int i = 1; i <= 10; i++)
                {
                    XmlThongTu68.HHDVu hh = new XmlThongTu68.HHDVu();
                    hh.TChat = "";
                    hh.STT = "";
                    hh.Ten = "";
                    hh.DVTinh = "";
                    hh.SLuong = "";
                    hh.DGia = "";
                    hh.ThTien = "";
                    hh.TSuat = "";
                    data.DLHDon.NDHDon.DSHHDVu.ListHHDVu.Add(hh);
                }
                
                // Two summary rows are added in order, 5% first and then 10%, with empty amount
                // and tax fields to be filled later.
                data.DLHDon.NDHDon.TToan.THTTLTSuat.ListLTSuat = new List<XmlThongTu68.LTSuat>();
                XmlThongTu68.LTSuat lt = new XmlThongTu68.LTSuat();
                lt.TSuat = "5%";
                lt.ThTien = "";
                lt.TThue = "";
                data.DLHDon.NDHDon.TToan.THTTLTSuat.ListLTSuat.Add(lt);

                XmlThongTu68.LTSuat lt1 = new XmlThongTu68.LTSuat();
                lt1.TSuat = "10%";
                lt1.ThTien = "";
                lt1.TThue = "";
                data.DLHDon.NDHDon.TToan.THTTLTSuat.ListLTSuat.Add(lt1);
                
                // NgayCD takes the current time even when ngayPhatHanh supplies a different issue
                // date.
                data.EVTARONode = new XmlThongTu68.EVTARONode();
                data.EVTARONode.TTInHoaDon.NguoiIn = "";
                data.EVTARONode.TTInHoaDon.HDChuyenDoi = isChuyenDoi;
                data.EVTARONode.TTInHoaDon.NgayCD = DateTime.Now;

                
                // The explicit root attribute fixes the root element name as HDon.
                XmlSerializer serializer = new XmlSerializer(typeof(XmlThongTu68.HDon), new XmlRootAttribute("HDon"));
                String xmlStr = "";
                using (var sww = new Utf8StringWriter())
                {
                    // Passing null for the namespaces argument leaves the serializer's default
                    // namespace handling in place.
                    serializer.Serialize(sww, data, null);
                    // The string is read inside the using block, before the writer is disposed.
                    xmlStr = sww.ToString();
                }

                return xmlStr;
                #endregion

            }
            catch (Exception ex)
            {
                // Only the message is kept; the caller gets no stack trace and no exception type,
                // and control falls through to return an empty string.
                MsgErr = ex.Message;
            }
            return string.Empty;
        }
    }
}
