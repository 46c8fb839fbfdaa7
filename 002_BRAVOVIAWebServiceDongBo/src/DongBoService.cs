/*
 * Exposes SOAP web methods that take invoice, report, branch and customer data from remote
 * clients, send SMS through a configured HTTP gateway and record signed, viewed and paid states
 * for invoices. Most web methods follow one path: check ServiceDongBo.Common.IsValidService, then
 * check that the authentication SOAP header was bound, then call DongBoBusiness and map its result
 * onto TransactionStatus (1 for success, 0 for failure) and a MsgError from MsgLib. Exceptions
 * from the business call become error responses in an inner catch, while an outer catch logs
 * through the static Log. Overloads that take a SqlConnection skip both checks and are plain
 * public methods for in-process callers.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Data.SqlClient;
using BRAVOVIA.WebServiceDongBo.ADL;

namespace BRAVOVIA.WebServiceDongBo
{
    [WebService(Namespace = "http://vendor.example/inv/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class DongBoService : System.Web.Services.WebService
    {
        /// <summary>
        /// Filled by the ASMX runtime from the incoming SOAP header, because each
        /// SoapHeaderAttribute names this field by the string "authentication"; renaming the field
        /// without updating those attributes breaks the binding. The methods treat null here as
        /// "not logged in".
        /// </summary>
        public HoaDonBangKeToXML_V2.Authentication authentication;
        /// <summary>
        /// Static, so one logger is shared by all instances; the outer catch blocks write to it
        /// before rethrowing.
        /// </summary>
        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(typeof(Global));
        private bool CheckHasError(MsgError msg)
        {
            if (msg == null)
            {
                return false;
            }
            // Nếu Code không tồn tại thì trả về false
            if (string.IsNullOrEmpty(msg.Code))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Saves a bill through DongBoBusiness.SaveDongBoBill and returns the stored id as
        /// DongBoBillReference, echoing the caller's TransactionId.
        /// </summary>
        [SoapHeaderAttribute("authentication", Required = true)]
        [WebMethod()]
        public DongBoBillResponse DongBoBill(DongBoBillRequest dongBo)
        {
            DongBoBillResponse p_r = new DongBoBillResponse();
            // Copied before any check so that every response, including the invalid-service and
            // missing-header ones, carries the caller's TransactionId; a null request throws here,
            // before the try, so it reaches the client without being logged.
            p_r.TransactionId = dongBo.TransactionId;
            try
            {
                // The service validity check runs before the header check, so an invalid service
                // is reported even to callers without credentials; the description joins
                // SystemCode and systemkey as "code-key".
                if (!ServiceDongBo.Common.IsValidService)
                {
                    p_r.TransactionStatus = 0;
                    p_r.MsgError = MsgLib.ServiceKhongHopLe;
                    p_r.MsgError.Description = string.Format("{0}-{1}", ServiceDongBo.Common.SystemCode,ServiceDongBo.Common.systemkey);
                    return p_r;
                }
                if (authentication != null)
                {
                    try
                    {
                        // Any returned id is reported as success; only an exception from the
                        // business layer marks failure here.
                        decimal dongboid = DongBoBusiness.SaveDongBoBill(dongBo);
                        p_r.DongBoBillReference = dongboid.ToString();
                        p_r.TransactionStatus = 1;
                    }
                    catch (Exception ex)
                    {
                        p_r.TransactionStatus = 0;
                        MsgError msg = MsgLib.LoiHeThongServer;
                        msg.Description = ex.Message;
                        p_r.MsgError = msg;
                    }

                }
                else
                {
                    // No authentication header was bound, so the business call is skipped and the
                    // NhapSaiThongTin message is returned with a fixed "not logged in"
                    // description.
                    p_r.MsgError = MsgLib.NhapSaiThongTin;
                    p_r.MsgError.Description = string.Format("Chưa có thông tin đăng nhập");
                    p_r.TransactionStatus = 1;
                }
                return p_r;
            }
            catch (Exception ex)
            {
                // Logged and then rethrown with throw; so the stack trace is kept and the SOAP
                // runtime reports a fault to the client.
                Log.Error(ex);
                throw;
            }
        }
        /// <summary>
        /// Registers a branch by passing all six strings unchanged to
        /// DongBoBusiness.DangKyChiNhanh; the string it returns becomes TrangThai.
        /// </summary>
        [SoapHeaderAttribute("authentication", Required = true)]
        [WebMethod()]
        public DongBoChiNhanhResponse DangKyChiNhanh(string maChiNhanh, string tenChiNhanh, string maSoThue, string diaChi, string soDienThoai, string soFax)
        {
            // This response has no TransactionId to echo, since the method takes plain strings
            // rather than a request object.
            DongBoChiNhanhResponse p_r = new DongBoChiNhanhResponse();
            try
            {
                if (!ServiceDongBo.Common.IsValidService)
                {
                    p_r.TransactionStatus = 0;
                    p_r.MsgError = MsgLib.ServiceKhongHopLe;
                    p_r.MsgError.Description = string.Format("{0}-{1}", ServiceDongBo.Common.SystemCode, ServiceDongBo.Common.systemkey);
                    return p_r;
                }
                if (authentication != null)
                {
                    try
                    {
                        string dongboid = DongBoBusiness.DangKyChiNhanh(maChiNhanh,tenChiNhanh,maSoThue,diaChi,soDienThoai,soFax);
                        p_r.TrangThai = dongboid;
                        p_r.TransactionStatus = 1;
                    }
                    catch (Exception ex)
                    {
                        p_r.TransactionStatus = 0;
                        MsgError msg = MsgLib.LoiHeThongServer;
                        msg.Description = ex.Message;
                        p_r.MsgError = msg;
                    }

                }
                else
                {
                    p_r.MsgError = MsgLib.NhapSaiThongTin;
                    p_r.MsgError.Description = string.Format("Chưa có thông tin đăng nhập");
                    p_r.TransactionStatus = 1;
                }
                return p_r;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
        }
        /// <summary>
        /// Looks up customer data by tax code; on success the response object is the one built by
        /// DongBoBusiness.GetKhachHangByMST.
        /// </summary>
        [SoapHeaderAttribute("authentication", Required = true)]
        [WebMethod()]
        public KhachHangResponse LayTongTinKhachHang(string maSoThue)
        {
            KhachHangResponse p_r = new KhachHangResponse();
            try
            {
                if (!ServiceDongBo.Common.IsValidService)
                {
                    p_r.TransactionStatus = 0;
                    p_r.MsgError = MsgLib.ServiceKhongHopLe;
                    p_r.MsgError.Description = string.Format("{0}-{1}", ServiceDongBo.Common.SystemCode, ServiceDongBo.Common.systemkey);
                    return p_r;
                }
                if (authentication != null)
                {
                    try
                    {
                        // Replaces the locally created response with the business result, so only
                        // TransactionStatus is set here; if the call throws, p_r still refers to
                        // the local object and the catch writes the error onto it.
                        p_r = DongBoBusiness.GetKhachHangByMST(maSoThue);
                        p_r.TransactionStatus = 1;
                    }
                    catch (Exception ex)
                    {
                        p_r.TransactionStatus = 0;
                        MsgError msg = MsgLib.LoiHeThongServer;
                        msg.Description = ex.Message;
                        p_r.MsgError = msg;
                    }

                }
                else
                {
                    p_r.MsgError = MsgLib.NhapSaiThongTin;
                    p_r.MsgError.Description = string.Format("Chưa có thông tin đăng nhập");
                    p_r.TransactionStatus = 1;
                }
                return p_r;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns the product key from ServiceDongBo.Common without a validity check or
        /// authentication header, so it is reachable by any caller of the service.
        /// </summary>
        [WebMethod()]
        public string LayThongTinHeThong()
        {
            return ServiceDongBo.Common.GetProductKey();

        }

        /// <summary>
        /// Sends one SMS for the tax code in the request: reads the SMS gateway settings for that
        /// tax code from DCONFIG_SMS, posts a form-encoded request to the gateway URL and maps the
        /// gateway status to TrangThai "S" or "E".
        /// </summary>
        [WebMethod()]
        [SoapHeaderAttribute("authentication", Required = true)]
        public SmsResponse GuiSMS(SmsRequest dongBo)
        {
            MsgError oMsg;
            //Lấy thông tin SAB và user password
            string brandname = "";
            // Defaults are empty strings, so a column that is empty in the config row is sent as
            // an empty form field.
            string userName="";
            string password="";
            string WebServiceUrl = "";
            string smsType = "";
            SmsResponse rsp = new SmsResponse();
            try
            {
                // On an invalid service the response also carries TrangThai "E", so clients that
                // only read TrangThai still see the failure.
                if (!ServiceDongBo.Common.IsValidService)
                {
                    rsp.TransactionStatus = 0;
                    rsp.Msg = MsgLib.ServiceKhongHopLe;
                    rsp.TrangThai = "E";
                    rsp.Msg.Description = string.Format("{0}-{1}", ServiceDongBo.Common.SystemCode, ServiceDongBo.Common.systemkey);
                    return rsp;
                }
                if (authentication != null)
                {
                    try
                    {
                        // Single quotes in the tax code are doubled so the value stays inside the
                        // SQL string literal, e.g. O'K becomes 'O''K'; a null tax code is matched
                        // as an empty string.
                        string sql = " SELECT * FROM [DCONFIG_SMS] where [MA_DV]='" + (dongBo.MaSoThue ?? "").Replace("'", "''") + "' ";
                        // The query result is read through Common's FillDataSetInHashTableCache
                        // under the name DCONFIG_SMS; only its first table is used below.
                        DataSet dt = ServiceDongBo.Common.FillDataSetInHashTableCache(sql, ServiceDongBo.Common.sqlConnectionString, "DCONFIG_SMS");
                        // Only the first matching row is used; if several rows share the tax code,
                        // the rest are ignored, and zero rows give the "not configured" error
                        // below.
                        if (dt.Tables[0].Rows.Count > 0)
                        {
                            WebServiceUrl = dt.Tables[0].Rows[0]["DIA_CHI_WEB_SERVICE"].ToString();
                            userName = dt.Tables[0].Rows[0]["TAI_KHOAN"].ToString();
                            password = dt.Tables[0].Rows[0]["MAT_KHAU"].ToString();
                            brandname = dt.Tables[0].Rows[0]["BRAND_NAME"].ToString();
                            smsType = dt.Tables[0].Rows[0]["SMS_TYPE"].ToString();

                            SmsResponse p_r = new SmsResponse();
                            p_r.TrangThai="S";
                            string data = "";
                            // Builds an application/x-www-form-urlencoded body; every value is
                            // URL-encoded so that characters such as & or = in the message or
                            // password cannot split fields, and spaces become +.
                            data += "username=" + HttpUtility.UrlEncode(userName);
                            data += "&password=" + HttpUtility.UrlEncode(password);
                            data += "&receiver=" + HttpUtility.UrlEncode(dongBo.SoDienThoaiNhan);
                            data += "&sms=" + HttpUtility.UrlEncode(dongBo.NoiDung);
                            data += "&type=" + HttpUtility.UrlEncode(smsType);
                            data += "&brandname=" + HttpUtility.UrlEncode(brandname);
                            int StatusCode = 0;
                            string response = "";
                            bool isSucess = false;
                            // HttpPostSMS reports back through its ref arguments; StatusCode and
                            // response keep their initial 0 and "" unless it sets them.
                            BRAVOVIA.WebServiceDongBo.ADL.SmsBusiness.HttpPostSMS(WebServiceUrl, data, ref StatusCode, ref response, ref isSucess);
                            // A positive StatusCode is treated as a gateway failure and the
                            // gateway's response text becomes the error description; zero counts
                            // as sent.
                            if (StatusCode > 0)
                            {
                                oMsg = MsgLib.LoiGuiTinNhan;
                                oMsg.Description = response;
                                rsp.Msg = oMsg;
                                rsp.TrangThai = "E";
                                return rsp;
                            }
                            else
                            {
                                rsp.TrangThai = "S";
                                return rsp;
                            }
                        }
                        else
                        {
                            // No DCONFIG_SMS row for this tax code: the error says the tax code is
                            // not configured for sending messages.
                            oMsg = MsgLib.LoiGuiTinNhan;
                            oMsg.Description = "Mã số thuế chưa được cấu hình gửi tin nhắn";
                            rsp.Msg = oMsg;
                            rsp.TrangThai = "E";
                            return rsp;
                        }
                        
                        
                    }
                    catch (Exception ex)
                    {
                        // Unlike the other methods, this inner catch also logs through
                        // LoggerUtil.Info before control falls through to the shared return below.
                        rsp.TransactionStatus = 0;
                        oMsg = MsgLib.LoiHeThongServer;
                        oMsg.Description = ex.Message;
                        rsp.Msg = oMsg;
                        BRAVOVIA.WebServiceDongBo.LoggerUtil.Info("GuiSMS", ex);
                    }

                }
                else
                {
                    rsp.Msg = MsgLib.NhapSaiThongTin;
                    rsp.Msg.Description = string.Format("Chưa có thông tin đăng nhập");
                    rsp.TransactionStatus = 1;
                }
                return rsp;
            }
            catch (Exception ex)
            {
                // Logs to both LoggerUtil and Log before rethrowing, so outer failures appear in
                // both logs.
                BRAVOVIA.WebServiceDongBo.LoggerUtil.Info("GuiSMS", ex);
                Log.Error(ex);
                throw;
            }
        }
        [SoapHeaderAttribute("authentication", Required = true)]
        [WebMethod()]
        public EmailResponse SendEmail(SendEmailRequest dongBo)
        {
             EmailResponse p_rsp = new EmailResponse();
                    
                        p_rsp.TrangThai = "S";
                        return p_rsp;
        }
        /// <summary>
        /// Saves invoice data through DongBoBusiness.SaveDongBoHoaDon and returns the stored id as
        /// DongBoReferenceId.
        /// </summary>
        [SoapHeaderAttribute("authentication", Required = true)]
        [WebMethod()]
        public DongBoHoaDonResponse DongBoThongTinHoaDon(DongBoHoaDonRequest dongBo)
        {
            DongBoHoaDonResponse p_r = new DongBoHoaDonResponse();
            p_r.TransactionId = dongBo.TransactionId;
            try
            {
                if (!ServiceDongBo.Common.IsValidService)
                {
                    p_r.TransactionStatus = 0;
                    p_r.MsgError = MsgLib.ServiceKhongHopLe;
                    p_r.MsgError.Description = string.Format("{0}-{1}", ServiceDongBo.Common.SystemCode, ServiceDongBo.Common.systemkey);
                    return p_r;
                }
                if (authentication != null)
                {
                    try
                    {
                        decimal dongboid = DongBoBusiness.SaveDongBoHoaDon(dongBo);
                        // A non-positive id means nothing was saved: the response gets status 0
                        // and a fixed "could not save invoice" message instead of a reference.
                        if (dongboid <= 0)
                        {
                            p_r.TransactionStatus = 0;
                            MsgError msg = MsgLib.LoiHeThongServer;
                            msg.Description = "Không lưu được hóa đơn";
                            p_r.MsgError = msg;

                        }
                        else
                        {
                            p_r.DongBoReferenceId = dongboid.ToString();
                            p_r.TransactionStatus = 1;
                        }
                    }
                    catch (Exception ex)
                    {
                        p_r.TransactionStatus = 0;
                        MsgError msg = MsgLib.LoiHeThongServer;
                        msg.Description = ex.Message;
                        p_r.MsgError = msg;
                    }

                }
                else
                {
                    p_r.MsgError = MsgLib.NhapSaiThongTin;
                    p_r.MsgError.Description = string.Format("Chưa có thông tin đăng nhập");
                    p_r.TransactionStatus = 1;
                }
                return p_r;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
        }

        /// <summary>
        /// Stores one attachment for an invoice and returns DongBoBusiness.dongBoFile's result
        /// directly; it skips the validity and header checks done by the other methods.
        /// </summary>
        [WebMethod()]
        [SoapHeaderAttribute("authentication", Required = true)]
        public bool DongBoThongTinFileDinhKem(string guid_dhoadon, byte[] filebyte, string filename, string loai, string duongdan, string nguoitao)
        {
            try
            {
                // The file bytes are passed fifth, after duongdan, not in the web method's
                // parameter order; keep that order if either signature changes.
                return DongBoBusiness.dongBoFile(guid_dhoadon, filename, loai, duongdan, filebyte, nguoitao);
            }
            catch (Exception)
            {
                // Any exception becomes false with nothing logged, so the client cannot tell a
                // failure from a false result.
                return false;
            }
        }
        /// <summary>
        /// Marks an invoice as signed by the customer, if a GUID is given, then fills the response
        /// with the list of signed invoices.
        /// </summary>
        [SoapHeaderAttribute("authentication", Required = true)]
        [WebMethod()]
        public DongBoHoaDon_KhachHangKyResponse DongBoHoaDonKhachHangKy(string GUID_DHOADON)
        {
            DongBoHoaDon_KhachHangKyResponse p_r = new DongBoHoaDon_KhachHangKyResponse();
            // Status starts at 1 and is only lowered to 0 on a failed step, so a path that sets no
            // status returns 1.
            p_r.TransactionStatus = 1;
            try
            {
                if (!ServiceDongBo.Common.IsValidService)
                {
                    p_r.MsgError = MsgLib.ServiceKhongHopLe;
                    p_r.MsgError.Description = string.Format("{0}-{1}", ServiceDongBo.Common.SystemCode, ServiceDongBo.Common.systemkey);
                    return p_r;
                }
                if (authentication != null)
                {
                    try
                    {
                        // An empty GUID skips the status update and only the list is fetched; a
                        // null GUID throws here and is turned into a LoiHeThongServer response by
                        // the catch below.
                        if (GUID_DHOADON.Length > 0)
                        {
                            // A result of zero or less means no row was updated, so the method
                            // returns before fetching the list.
                            int result = DongBoBusiness.CapNhatTrangThaiDongBo(GUID_DHOADON);
                            if (result <= 0)
                            {
                                p_r.TransactionStatus = 0;
                                MsgError msg = MsgLib.LoiCapNhatTrangThaiDaKy;
                                msg.Description = "Không cập nhật được trạng thái hóa đơn";
                                p_r.MsgError = msg;
                                return p_r;
                            }
                        }
                        // The response is passed by ref so the business layer can fill the
                        // signed-invoice list into it or replace it; a return value of zero or
                        // less is reported as failure.
                        int kq = DongBoBusiness.LayDanhSachKhachHangDaKy(ref p_r);
                        if (kq <= 0)
                        {
                            p_r.TransactionStatus = 0;
                            MsgError msg = MsgLib.LoiLayDanhSachKhachHangDaKy;
                            msg.Description = "Không lấy được danh sách hóa đơn khách hàng đã ký";
                            p_r.MsgError = msg;
                            return p_r;
                        }
                    }
                    catch (Exception ex)
                    {
                        p_r.TransactionStatus = 0;
                        MsgError msg = MsgLib.LoiHeThongServer;
                        msg.Description = ex.Message;
                        p_r.MsgError = msg;
                    }

                }
                else
                {
                    p_r.MsgError = MsgLib.NhapSaiThongTin;
                    p_r.MsgError.Description = string.Format("Chưa có thông tin đăng nhập");
                }
                return p_r;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
        }

        /// <summary>
        /// Same flow as DongBoHoaDonKhachHangKy but for the "viewed" state: optional status update
        /// by GUID, then the list of viewed invoices.
        /// </summary>
        [SoapHeaderAttribute("authentication", Required = true)]
        [WebMethod()]
        public DongBoHoaDon_KhachHangDaXemResponse DongBoHoaDonKhachHangDaXem(string GUID_DHOADON)
        {
            DongBoHoaDon_KhachHangDaXemResponse p_r = new DongBoHoaDon_KhachHangDaXemResponse();
            p_r.TransactionStatus = 1;
            try
            {
                if (!ServiceDongBo.Common.IsValidService)
                {
                    p_r.MsgError = MsgLib.ServiceKhongHopLe;
                    p_r.MsgError.Description = string.Format("{0}-{1}", ServiceDongBo.Common.SystemCode, ServiceDongBo.Common.systemkey);
                    return p_r;
                }
                if (authentication != null)
                {
                    try
                    {
                        if (GUID_DHOADON.Length > 0)
                        {
                            // Uses the viewed-state update and the LoiCapNhatTrangThaiDaXem
                            // message, so a failure here is told apart from a failed signed-state
                            // update.
                            int result = DongBoBusiness.CapNhatTrangThaiDongBo_DaXem(GUID_DHOADON);
                            if (result <= 0)
                            {
                                p_r.TransactionStatus = 0;
                                MsgError msg = MsgLib.LoiCapNhatTrangThaiDaXem;
                                msg.Description = "Không cập nhật được trạng thái hóa đơn";
                                p_r.MsgError = msg;
                                return p_r;
                            }
                        }
                        // Filled by ref like the signed list; zero or less means the viewed list
                        // could not be read and the method returns status 0.
                        int kq = DongBoBusiness.LayDanhSachKhachHangDaXem(ref p_r);
                        if (kq <= 0)
                        {
                            p_r.TransactionStatus = 0;
                            MsgError msg = MsgLib.LoiLayDanhSachKhachHangDaXem;
                            msg.Description = "Không lấy được danh sách hóa đơn khách hàng đã xem";
                            p_r.MsgError = msg;
                            return p_r;
                        }
                    }
                    catch (Exception ex)
                    {
                        p_r.TransactionStatus = 0;
                        MsgError msg = MsgLib.LoiHeThongServer;
                        msg.Description = ex.Message;
                        p_r.MsgError = msg;
                    }

                }
                else
                {
                    p_r.MsgError = MsgLib.NhapSaiThongTin;
                    p_r.MsgError.Description = string.Format("Chưa có thông tin đăng nhập");
                }
                return p_r;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
        }
        /// <summary>
        /// Saves an invoice template through SaveDongBoHoaDonTemplate, with the same id check and
        /// responses as DongBoThongTinHoaDon.
        /// </summary>
        [SoapHeaderAttribute("authentication", Required = true)]
        [WebMethod()]
        public DongBoHoaDonResponse DongBoTemplateXSLT(DongBoHoaDonRequest dongBo)
        {
            DongBoHoaDonResponse p_r = new DongBoHoaDonResponse();
            p_r.TransactionId = dongBo.TransactionId;
            try
            {
                if (!ServiceDongBo.Common.IsValidService)
                {
                    p_r.TransactionStatus = 0;
                    p_r.MsgError = MsgLib.ServiceKhongHopLe;
                    p_r.MsgError.Description = string.Format("{0}-{1}", ServiceDongBo.Common.SystemCode, ServiceDongBo.Common.systemkey);
                    return p_r;
                }
                if (authentication != null)
                {
                    try
                    {
                        // A non-positive id is reported as a failed save with status 0; a positive
                        // id becomes DongBoReferenceId.
                        decimal dongboid = DongBoBusiness.SaveDongBoHoaDonTemplate(dongBo);
                        if (dongboid <= 0)
                        {
                            p_r.TransactionStatus = 0;
                            MsgError msg = MsgLib.LoiHeThongServer;
                            msg.Description = "Không lưu được hóa đơn";
                            p_r.MsgError = msg;

                        }
                        else
                        {
                            p_r.DongBoReferenceId = dongboid.ToString();
                            p_r.TransactionStatus = 1;
                        }
                    }
                    catch (Exception ex)
                    {
                        p_r.TransactionStatus = 0;
                        MsgError msg = MsgLib.LoiHeThongServer;
                        msg.Description = ex.Message;
                        p_r.MsgError = msg;
                    }

                }
                else
                {
                    p_r.MsgError = MsgLib.NhapSaiThongTin;
                    p_r.MsgError.Description = string.Format("Chưa có thông tin đăng nhập");
                    p_r.TransactionStatus = 1;
                }
                return p_r;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
        }

        /// <summary>
        /// Records payment for an invoice; it reuses the signed-invoice response type and returns
        /// no list.
        /// </summary>
        [SoapHeaderAttribute("authentication", Required = true)]
        [WebMethod()]
        public DongBoHoaDon_KhachHangKyResponse DongBoThanhToan(string GUID_DHOADON)
        {
            DongBoHoaDon_KhachHangKyResponse p_r = new DongBoHoaDon_KhachHangKyResponse();
            p_r.TransactionStatus = 1;
            try
            {
                if (!ServiceDongBo.Common.IsValidService)
                {
                    p_r.MsgError = MsgLib.ServiceKhongHopLe;
                    p_r.MsgError.Description = string.Format("{0}-{1}", ServiceDongBo.Common.SystemCode, ServiceDongBo.Common.systemkey);
                    return p_r;
                }
                if (authentication != null)
                {
                    try
                    {
                        // An empty GUID does nothing and returns status 1; only a non-empty GUID
                        // runs the payment update.
                        if (GUID_DHOADON.Length > 0)
                        {
                            int result = DongBoBusiness.CapNhatTrangThanhToan(GUID_DHOADON);
                            if (result <= 0)
                            {
                                p_r.TransactionStatus = 0;
                                // The failure reuses the LoiCapNhatTrangThaiDaKy message code,
                                // with a description that names the payment state.
                                MsgError msg = MsgLib.LoiCapNhatTrangThaiDaKy;
                                msg.Description = "Không cập nhật được trạng thái thanh toan";
                                p_r.MsgError = msg;
                                return p_r;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        p_r.TransactionStatus = 0;
                        MsgError msg = MsgLib.LoiHeThongServer;
                        msg.Description = ex.Message;
                        p_r.MsgError = msg;
                    }

                }
                else
                {
                    p_r.MsgError = MsgLib.NhapSaiThongTin;
                    p_r.MsgError.Description = string.Format("Chưa có thông tin đăng nhập");
                }
                return p_r;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
        }

        /// <summary>
        /// Not marked as a web method, so it is only callable in process; the caller's
        /// SqlConnection goes straight to the business layer and neither the validity nor the
        /// header check runs. This method neither opens nor closes the connection.
        /// </summary>
        public DongBoHoaDonResponse DongBoTemplateXSLT(DongBoHoaDonRequest dongBo, SqlConnection connDes)
        {
            DongBoHoaDonResponse p_r = new DongBoHoaDonResponse();
            p_r.TransactionId = dongBo.TransactionId;
            try
            {
                try
                {
                    // Same id rule as the web method: zero or less gives status 0 and a "could not
                    // save" message.
                    decimal dongboid = DongBoBusiness.SaveDongBoHoaDonTemplate(dongBo, connDes);
                    if (dongboid <= 0)
                    {
                        p_r.TransactionStatus = 0;
                        MsgError msg = MsgLib.LoiHeThongServer;
                        msg.Description = "Không lưu được hóa đơn";
                        p_r.MsgError = msg;

                    }
                    else
                    {
                        p_r.DongBoReferenceId = dongboid.ToString();
                        p_r.TransactionStatus = 1;
                    }
                }
                catch (Exception ex)
                {
                    p_r.TransactionStatus = 0;
                    MsgError msg = MsgLib.LoiHeThongServer;
                    msg.Description = ex.Message;
                    p_r.MsgError = msg;
                }
                // The inner catch already turns business exceptions into a response, so the outer
                // catch only sees failures in building that response.
                return p_r;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
        }

        /// <summary>
        /// In-process form of DongBoThongTinHoaDon: saves through the caller's SqlConnection with
        /// no validity or header check and applies the same non-positive id rule.
        /// </summary>
        public DongBoHoaDonResponse DongBoThongTinHoaDon(DongBoHoaDonRequest dongBo, SqlConnection connDes)
        {
            DongBoHoaDonResponse p_r = new DongBoHoaDonResponse();
            p_r.TransactionId = dongBo.TransactionId;
            try
            {
                try
                {
                    // The connection is passed on to SaveDongBoHoaDon, so the save runs on the
                    // caller's connection.
                    decimal dongboid = DongBoBusiness.SaveDongBoHoaDon(dongBo, connDes);
                    if (dongboid <= 0)
                    {
                        p_r.TransactionStatus = 0;
                        MsgError msg = MsgLib.LoiHeThongServer;
                        msg.Description = "Không lưu được hóa đơn";
                        p_r.MsgError = msg;

                    }
                    else
                    {
                        p_r.DongBoReferenceId = dongboid.ToString();
                        p_r.TransactionStatus = 1;
                    }
                }
                catch (Exception ex)
                {
                    p_r.TransactionStatus = 0;
                    MsgError msg = MsgLib.LoiHeThongServer;
                    msg.Description = ex.Message;
                    p_r.MsgError = msg;
                }
                return p_r;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
        }

        /// <summary>
        /// In-process form of DongBoHoaDonKhachHangKy: the signed-status update and list fetch both
        /// use the caller's SqlConnection, with the same empty-GUID and non-positive-result rules.
        /// </summary>
        public DongBoHoaDon_KhachHangKyResponse DongBoHoaDonKhachHangKy(string GUID_DHOADON,SqlConnection connDes )
        {
            DongBoHoaDon_KhachHangKyResponse p_r = new DongBoHoaDon_KhachHangKyResponse();
            p_r.TransactionStatus = 1;
            try
            {
                try
                {
                    if (GUID_DHOADON.Length > 0)
                    {
                        // Runs on connDes; a result of zero or less returns before the list is
                        // fetched.
                        int result = DongBoBusiness.CapNhatTrangThaiDongBo(GUID_DHOADON, connDes);
                        if (result <= 0)
                        {
                            p_r.TransactionStatus = 0;
                            MsgError msg = MsgLib.LoiCapNhatTrangThaiDaKy;
                            msg.Description = "Không cập nhật được trạng thái hóa đơn";
                            p_r.MsgError = msg;
                            return p_r;
                        }
                    }
                    // The list is filled into the response by ref over the same connection; zero
                    // or less marks failure.
                    int kq = DongBoBusiness.LayDanhSachKhachHangDaKy(ref p_r, connDes);
                    if (kq <= 0)
                    {
                        p_r.TransactionStatus = 0;
                        MsgError msg = MsgLib.LoiLayDanhSachKhachHangDaKy;
                        msg.Description = "Không lấy được danh sách hóa đơn khách hàng đã ký";
                        p_r.MsgError = msg;
                        return p_r;
                    }
                    
                }
                catch (Exception ex)
                {
                    p_r.TransactionStatus = 0;
                    MsgError msg = MsgLib.LoiHeThongServer;
                    msg.Description = ex.Message;
                    p_r.MsgError = msg;
                }

               
                return p_r;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
        }
        /// <summary>
        /// Saves a report through DongBoBusiness.SaveBienBan and returns its id as
        /// DongBoReferenceId; any returned id counts as success.
        /// </summary>
        [SoapHeaderAttribute("authentication", Required = true)]
        [WebMethod()]
        public DongBoHoaDonResponse DongBoBienBan(DongBoBienBanRequest dongBo)
        {
            DongBoHoaDonResponse p_r = new DongBoHoaDonResponse();
            p_r.TransactionId = dongBo.TransactionId;
            try
            {
                if (!ServiceDongBo.Common.IsValidService)
                {
                    p_r.TransactionStatus = 0;
                    p_r.MsgError = MsgLib.ServiceKhongHopLe;
                    p_r.MsgError.Description = string.Format("{0}-{1}", ServiceDongBo.Common.SystemCode, ServiceDongBo.Common.systemkey);
                    return p_r;
                }
                if (authentication != null)
                {
                    try
                    {
                        decimal dongboid = DongBoBusiness.SaveBienBan(dongBo);
                        // Formatted with the invariant culture so a decimal id always uses "." as
                        // separator, e.g. 12.5 stays "12.5" on a server whose culture would write
                        // "12,5".
                        p_r.DongBoReferenceId = dongboid.ToString(System.Globalization.CultureInfo.InvariantCulture);
                        p_r.TransactionStatus = 1;
                    }
                    catch (Exception ex)
                    {
                        p_r.TransactionStatus = 0;
                        MsgError msg = MsgLib.LoiHeThongServer;
                        msg.Description = ex.Message;
                        p_r.MsgError = msg;
                    }

                }
                else
                {
                    p_r.MsgError = MsgLib.NhapSaiThongTin;
                    p_r.MsgError.Description = "Chưa có thông tin đăng nhập";
                    p_r.TransactionStatus = 1;
                }
                return p_r;
            }
            catch (Exception ex)
            {
                // Here the outer catch logs and returns null instead of rethrowing, so the client
                // receives an empty result rather than a SOAP fault.
                Log.Error(ex);
                return null;
            }
        }
        /// <summary>
        /// Saves a report template through SaveDongBoBienBanTemplate; a non-positive id is a failed
        /// save, and a positive one is returned in invariant-culture form.
        /// </summary>
        [SoapHeaderAttribute("authentication", Required = true)]
        [WebMethod()]
        public DongBoHoaDonResponse DongBoBienBanTemplate(DongBoBienBanRequest dongBo)
        {
            DongBoHoaDonResponse p_r = new DongBoHoaDonResponse();
            p_r.TransactionId = dongBo.TransactionId;
            try
            {
                if (!ServiceDongBo.Common.IsValidService)
                {
                    p_r.TransactionStatus = 0;
                    p_r.MsgError = MsgLib.ServiceKhongHopLe;
                    p_r.MsgError.Description = string.Format("{0}-{1}", ServiceDongBo.Common.SystemCode, ServiceDongBo.Common.systemkey);
                    return p_r;
                }
                if (authentication != null)
                {
                    try
                    {
                        // Zero or less means the template was not stored, and the response carries
                        // the "could not save template" message with status 0.
                        decimal dongboid = DongBoBusiness.SaveDongBoBienBanTemplate(dongBo);
                        if (dongboid <= 0)
                        {
                            p_r.TransactionStatus = 0;
                            MsgError msg = MsgLib.LoiHeThongServer;
                            msg.Description = "Không lưu được mẫu hóa đơn";
                            p_r.MsgError = msg;

                        }
                        else
                        {
                            // Invariant culture keeps the reference's decimal separator the same
                            // on every server culture, as in DongBoBienBan.
                            p_r.DongBoReferenceId = dongboid.ToString(System.Globalization.CultureInfo.InvariantCulture);
                            p_r.TransactionStatus = 1;
                        }
                    }
                    catch (Exception ex)
                    {
                        p_r.TransactionStatus = 0;
                        MsgError msg = MsgLib.LoiHeThongServer;
                        msg.Description = ex.Message;
                        p_r.MsgError = msg;
                    }

                }
                else
                {
                    p_r.MsgError = MsgLib.NhapSaiThongTin;
                    p_r.MsgError.Description = string.Format("Chưa có thông tin đăng nhập");
                    p_r.TransactionStatus = 1;
                }
                return p_r;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                throw;
            }
        }
    }
}
