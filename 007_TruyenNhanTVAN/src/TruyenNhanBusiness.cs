/*
 * Sends invoice data, registration declarations, summary tables and error notices to the TVAN
 * service and turns its replies into database statuses, with configuration, credentials and flags
 * kept in static fields shared by all callers. GuiThongDiep takes a database lock per taxpayer and
 * message type. It then repeats building (TaoXMLGui, DongGoiThongDiep), size checking and LZ4
 * compression (TaoThongDiepGui), recording, sending (GuiThongDiep_Tvan) and marking rows sent,
 * until data runs out or the type needs only one package. LayKetQuaThongDiep picks pending message
 * codes, and LayVaCapNhatThongDiep fetches each reply and writes the resulting statuses in one
 * transaction. TRANG_THAI_PHAN_HOI links the two halves: sending sets 1, and replies raise or
 * negate it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using System.Xml.Serialization;
using ServiceEntities;
using System.Xml.Schema;

using System.Security.Cryptography.X509Certificates;
using EinvoiceSignLib;

namespace TruyenNhanTVAN
{
    public static class TruyenNhanBusiness
    {
        #region Biến kết nối TVAN
        /// <summary>
        /// Batch size for ChuyenDuLieuDHKhongMa packages. TaoThongDiepGui starts each package with
        /// this many invoices and lowers it by 50 while the package is too large. LayCauHinh_TVAN
        /// replaces it only with a positive SL_BAN_GHI_GUI, and the value stays for later calls,
        /// including calls for other taxpayers.
        /// </summary>
        public static int SoLuongGui203 = 1500;
        public static int GuiTungHD_203 = 0;
        public static int SoLuongGui_400 = 1500;
        /// <summary>
        /// LayCauHinh_TVAN sets this to 1 when any SYSPARA row has Code SU_DUNG_BARQR_CODE,
        /// whatever taxpayer the row belongs to. It is only the first gate for adding bar and QR
        /// images to accepted invoices; KiemTra_CauHinh_XuLy then checks the value for the taxpayer
        /// itself.
        /// </summary>
        public static int SuDungBarcode = 0;// sử dụng  barqr, qr code
        /// <summary>
        /// Receiver tax code. DongGoiThongDiep puts it after the letter V in MNNhan of each
        /// envelope it builds for GuiThongDiep.
        /// </summary>
        public static string TVANT_MST = "0101300842";
        /// <summary>
        /// Service password and user name. They are set from the caller's input in GuiThongDiep and
        /// LayKetQuaThongDiep, or from the DCONFIG_TRUYEN_NHAN row read by LayCauHinh_TVAN. As
        /// static fields they keep their values across calls and taxpayers until overwritten.
        /// </summary>
        public static string TVANT_Password = "";
        public static string TVANT_Username = "";
        /// <summary>
        /// Supplier account, its password and the application code. Together with the user
        /// credentials they go into each EnvelopeAuthorize built here for registration, sending and
        /// reply requests.
        /// </summary>
        public static string NhaCungCap = "SUPPLIER_USERNAME";
        public static string NhaCungCap_Pas = "SUPPLIER_PASSWORD";
        public static string TenPhanMem = "APP_SEND_CODE";
        /// <summary>
        /// Service address used to create each Service instance. An empty value makes GuiThongDiep
        /// and LayKetQuaThongDiep stop with an error message before any service call.
        /// </summary>
        public static string sUrl = "";
        /// <summary>
        /// Once this is true, DocCauHinhFile_Gui returns at once for any taxpayer. Nothing here
        /// resets it, so the file setting read on the first call holds for the life of the process.
        /// </summary>
        private static bool bDocconfig = false;//biến cờ đọc config lưu file
        /// <summary>
        /// When 1, CapNhatDuLieuGuiThongDiep hands the compressed message to
        /// SP_TRUYEN_NHAN_LUU_FILE instead of storing it in NOI_DUNG_GUI_THUE. Only
        /// DocCauHinhFile_Gui sets it, and only to 1.
        /// </summary>
        public static int LuiFile_Gui = 0; //0-Không lưu file, 1-Lưu file 
        /// <summary>
        /// Folder read from THONG_BAO_GUI_THU_MUC. Each saved message is written inside it, named
        /// after its message code with a .txt extension.
        /// </summary>
        public static string LuiFile_DuongDan = "";
        /// <summary>
        /// Once registration succeeds, DangKyTaiKhoan_TVAN skips the service call for the taxpayer
        /// in _MaDVKhoiTaoTK until another taxpayer registers.
        /// </summary>
        private static int isKhoiTaoTK = 0; //Biến cờ báo hiệu Đã khởi tạo tài khoản trên hệ thống TVAN hay chưa
        private static string _MaDVKhoiTaoTK = ""; // the taxpayer whose account was created
        /// <summary>
        /// When 1, TaoTransactionTruyenNhan grants the send lock without reading or writing
        /// TRUYEN_NHAN_TRANSACTION. GuiThongDiep copies it from the input only when an input object
        /// is given, so a call without input keeps the previous caller's value.
        /// </summary>
        private static int _KhongSDTransaction = 0; //Biến cờ SD transaction - trường hợp load dữ liệu nhanh 
        /// <summary>
        /// Set to 1 after the SYSPARA read. Together with a non-empty URL and credentials, it makes
        /// LayCauHinh_TVAN return early for the taxpayer in _MaDVConfigTN.
        /// </summary>
        private static int _DocConfigTN = 0; //Biến cheo dọc cấu hình   
        private static string _MaDVConfigTN = ""; // the taxpayer whose config was read
        /// <summary>
        /// SYSPARA rows for the two codes read by LayCauHinh_TVAN, across all taxpayers.
        /// KiemTra_CauHinh_XuLy filters them by taxpayer and code. The table stays empty until the
        /// first successful read.
        /// </summary>
        private static DataTable glbDtConfig = new DataTable();// Lưu cấu hình đọc được
        /// <summary>
        /// Set to 1 when any SYSPARA row has Code XU_LY_SAU_LAY_MCQT. LayKetQuaThongDiep runs
        /// EventChangeAfter_GetMCQT only when this is positive and the taxpayer's own setting is
        /// positive too.
        /// </summary>
        public static int XuLySauCapMa = 0;
        private static DataTable _dt203One = null;
        #endregion

        /// <summary>
        /// chuẩn hóa chuỗi đưa vào câu lệnh SQL
        /// </summary>
        /// <param name="sGiaTri"></param>
        /// <returns></returns>
        private static string ChuanHoaSql(string sGiaTri)
        {
            // Doubles each single quote so the value can sit between quotes in a SQL literal; for
            // example O'Neil becomes O''Neil. Null becomes an empty string.
            if (sGiaTri == null) return "";
            return sGiaTri.Replace("'", "''");
        }

        /// <summary>
        /// Kiểm tra cấu hình hàm xử lý
        /// </summary>
        /// <param name="iLoaiCH"></param>
        /// <param name="MaSoThue"></param>
        /// <param name="sError"></param>
        /// <returns></returns>
        public static int KiemTra_CauHinh_XuLy(EnumLoai_CauHinh iLoaiCH,string MaSoThue, ref string sError)
        {
            // Returns the ECUSString value of the first glbDtConfig row for this taxpayer and
            // code, as an int. It returns 0 when nothing is loaded, when no row matches, or on an
            // exception, which also sets sError. It only sees what LayCauHinh_TVAN loaded, so that
            // method must run first.
            try
            {
                if (glbDtConfig.Rows.Count == 0) return 0;
                string Code = "";
                // Any other setting type leaves Code empty, which matches no row, so the result is
                // 0.
                if (iLoaiCH == EnumLoai_CauHinh.BarCode) Code = "SU_DUNG_BARQR_CODE";
                else if (iLoaiCH == EnumLoai_CauHinh.XuLySauCapMa)  Code = "XU_LY_SAU_LAY_MCQT";              
                DataRow[] dr = glbDtConfig.Select("MA_DV = '" + MaSoThue + "' and Code='" + Code + "'");
                if (dr.Length == 0) return 0;
                // If the table holds duplicates, only the first match counts. Example: a row with
                // ECUSString 1 for this taxpayer and SU_DUNG_BARQR_CODE makes the barcode check
                // return 1.
                return Common.CheckNullInt(dr[0]["ECUSString"]);       

            }
            catch (Exception ex)
            {
                // The error is reported, but the method still returns 0, which callers treat as
                // the setting being off.
                sError = ex.Message + "_KiemTra_CauHinh_XuLy";
                
            }
            return 0;
        }

        /// <summary>
        /// đọc cấu hình mã chứng thư số thay số serial
        /// </summary>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        public static void LayCauHinh_TVAN(string MaSoThue, SqlConnection connection)
        {
            // Fills the static URL, credentials, batch sizes and feature flags for one taxpayer
            // from DCONFIG_TRUYEN_NHAN and SYSPARA. Values from the row replace any the caller
            // supplied earlier, even when the row holds empty strings. Any exception is swallowed,
            // so callers notice a failure only through the empty-URL and empty-credential checks
            // that follow.
            try
            {
                // Skips reloading once everything is loaded for this taxpayer. The credentials may
                // already have come from the caller's input, but the config is still read on the
                // first call for each taxpayer.
                if (!string.IsNullOrEmpty(sUrl) && !string.IsNullOrEmpty(TVANT_Username) && !string.IsNullOrEmpty(TVANT_Password) && _DocConfigTN==1 && _MaDVConfigTN == MaSoThue) return;
                // The connection is opened if needed and left open; later steps of the same call
                // reuse it.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                string sSQL = string.Format("SELECT * FROM DCONFIG_TRUYEN_NHAN where MA_DV='{0}'", ChuanHoaSql(MaSoThue));
                DataTable dt = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSQL).Tables[0];
                // With no row for this taxpayer, nothing changes and the loaded flags stay unset,
                // so the next call reads again. Caller-supplied credentials then remain in use.
                if (dt.Rows.Count == 0) return;
                sUrl = dt.Rows[0]["ETVAN_URL"].ToString();
                TVANT_Username = dt.Rows[0]["ETVAN_USERNAME"].ToString();
                TVANT_Password = dt.Rows[0]["ETVAN_PASSWORD"].ToString();
                // Batch sizes change only for positive values. Zero or null keeps the current
                // value, which may have been set for another taxpayer.
                if (Common.CheckNullInt(dt.Rows[0]["SL_BAN_GHI_GUI"])>0) SoLuongGui203 = Common.CheckNullInt(dt.Rows[0]["SL_BAN_GHI_GUI"]);
                // Columns.Contains lets the read work on a DCONFIG_TRUYEN_NHAN table without these
                // optional columns, keeping the current values.
                if (dt.Columns.Contains("IS_GUI_TUNG_HD") && Common.CheckNullInt(dt.Rows[0]["IS_GUI_TUNG_HD"]) > 0) GuiTungHD_203 = Common.CheckNullInt(dt.Rows[0]["IS_GUI_TUNG_HD"]);
                if (dt.Columns.Contains("SL_BAN_GHI_GUI_BANG_TH") && Common.CheckNullInt(dt.Rows[0]["SL_BAN_GHI_GUI_BANG_TH"]) > 0) SoLuongGui_400 = Common.CheckNullInt(dt.Rows[0]["SL_BAN_GHI_GUI_BANG_TH"]);
                // đọc cấu hình hóa đơn - sử dụng barqrcode
                sSQL = string.Format("SELECT * FROM SYSPARA  where  Code in('SU_DUNG_BARQR_CODE','XU_LY_SAU_LAY_MCQT') ");
                // From here on, calls for this taxpayer that have a URL and both credentials
                // return early. The SYSPARA data below is therefore read again only when the
                // taxpayer changes.
                _DocConfigTN = 1;
                _MaDVConfigTN = MaSoThue;
                // SYSPARA is read without a taxpayer filter, so glbDtConfig holds the rows of all
                // taxpayers.
                glbDtConfig = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSQL).Tables[0];
                if (glbDtConfig.Select("Code='SU_DUNG_BARQR_CODE'").Length > 0) SuDungBarcode = 1; // chỉ sử dụng cho hóa đơn giá trị gia tăng
                else SuDungBarcode = 0;
                if (glbDtConfig.Select("Code='XU_LY_SAU_LAY_MCQT'").Length > 0) XuLySauCapMa = 1;
                else XuLySauCapMa = 0;
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// đăng ký tài khoản trên TVAN
        /// </summary>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        public static bool DangKyTaiKhoan_TVAN(string MaSoThue, SqlConnection connection,ref string error)
        {
            // Registers the taxpayer's account with the service, using the name, email and phone
            // from SDONVI. It returns true on success, or at once when this taxpayer was the last
            // one registered in this process. On failure it returns false, with error holding the
            // service text or the exception message. GuiThongDiep calls it only before sending a
            // registration declaration.
            try
            {
                if (isKhoiTaoTK > 0 && _MaDVKhoiTaoTK == MaSoThue) return true;
                // The Service object carries the user and supplier credentials in its
                // EnvelopeAuthorizeValue. The same setup appears in each method here that calls
                // the service.
                Service service = new Service(sUrl);
                EnvelopeAuthorize sEnvelopeAuthorize = new EnvelopeAuthorize();
                sEnvelopeAuthorize.UserName = TVANT_Username;
                sEnvelopeAuthorize.Password = TVANT_Password;
                sEnvelopeAuthorize.UserNameNCC = NhaCungCap;
                sEnvelopeAuthorize.PasswordNCC = NhaCungCap_Pas;
                sEnvelopeAuthorize.AppSendCode = TenPhanMem;
                service.EnvelopeAuthorizeValue = sEnvelopeAuthorize;
                SDoanhNghiepKhoiTaoDto djDto = new SDoanhNghiepKhoiTaoDto();
                string sSQL = string.Format("SELECT * FROM SDONVI where MA_DV='{0}'", ChuanHoaSql(MaSoThue));
                DataTable dt = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSQL).Tables[0];
                djDto.MaSoThue = MaSoThue;
                // A taxpayer missing from SDONVI makes Rows[0] throw, which the catch turns into
                // an error and false.
                djDto.TenNNT = dt.Rows[0]["TEN_DV"].ToString();
                djDto.Email = dt.Rows[0]["EMAIL"].ToString();
                djDto.DienThoaiLienHe = dt.Rows[0]["DIEN_THOAI"].ToString();
                djDto.IsDBDoanhNghiep = 0;// mặc định 0
                MsgResult Message = service.DangKyTaiKhoan(djDto);
                if (Message.Success)
                {
                    // The cache is set only after success, so a failed registration is tried again
                    // on the next call.
                    isKhoiTaoTK = 1;
                    _MaDVKhoiTaoTK = MaSoThue;
                    return true;
                }
                else
                {
                    error = "Lỗi khởi tạo TVAN " + Message.MsgText;
                }
            }
            catch (Exception ex)
            {

                error = ex.Message + "_DangKyTaiKhoan_TVAN";
            }
            return false;
        }
        /// <summary>
        /// Reads the folder for saving sent messages into LuiFile_DuongDan and switches LuiFile_Gui
        /// to 1 when the folder is not empty. The query runs at most once per process: bDocconfig
        /// is set after the query or on any exception. The taxpayer passed on that first call
        /// therefore decides the setting for all later calls.
        /// </summary>
        public static void DocCauHinhFile_Gui(string MaSoThue, SqlConnection connection)
        {

            try
            {
                if (bDocconfig) return;
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                string sSQL = string.Format("SELECT * FROM DCONFIG_TRUYEN_NHAN where MA_DV ='{0}'", ChuanHoaSql(MaSoThue));
                DataSet dt = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSQL);
                // The flag is set before the row check, so a taxpayer without a config row also
                // fixes the setting as no file for the rest of the process.
                bDocconfig = true;
                if (dt.Tables[0].Rows.Count == 0) return;
                LuiFile_DuongDan = dt.Tables[0].Rows[0]["THONG_BAO_GUI_THU_MUC"].ToString();
                // An empty folder leaves LuiFile_Gui as it was, which is 0 unless it was set
                // earlier.
                if (LuiFile_DuongDan != "") LuiFile_Gui = 1;
            }
            catch (Exception ex)
            {
                // A failed read also counts as done, so it is not tried again.
                bDocconfig = true;
            }
        }
        /// <summary>
        /// gửi thông điệp
        /// </summary>
        /// <param name="LoaiThongDiep"></param>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        /// <param name="DanhSachID"></param>
        /// <returns></returns>
        public static int GuiThongDiep(EnumLoaiThongDiep LoaiThongDiep, string MaSoThue, SqlConnection connection, List<decimal> DanhSachID, ref clsGuiThongDiepOutput GuiTDOutput, clsGuiThongDiepInput GuiTDInput = null)
        {
            // Sends one message type for a taxpayer and returns 1 on success, or 0 with
            // GuiTDOutput.error set. GuiTDOutput is replaced with a new object first, so the
            // caller's earlier object is not written to. After the lock is taken, each exit path
            // calls DongTransactionTruyenNhan to release it.
            GuiTDOutput = new clsGuiThongDiepOutput();
            // Local error buffer passed by ref to the helpers. Strings are immutable, so it must
            // be copied into GuiTDOutput.error explicitly on each failure.
            string error = GuiTDOutput.error;
            try
            {
                // Non-empty input values overwrite the static URL and credentials before the
                // config read. As statics, they then stay in effect for later calls.
                if (GuiTDInput != null && !string.IsNullOrEmpty(GuiTDInput.UrlTVAN)) sUrl = GuiTDInput.UrlTVAN;
                if (GuiTDInput != null && !string.IsNullOrEmpty(GuiTDInput.PasswordTVAN)) TVANT_Password = GuiTDInput.PasswordTVAN;
                if (GuiTDInput != null && !string.IsNullOrEmpty(GuiTDInput.UsernameTVAN)) TVANT_Username = GuiTDInput.UsernameTVAN;
                // The bypass flag is copied only when input is given; otherwise the value from an
                // earlier call stays.
                if (GuiTDInput != null )  _KhongSDTransaction = GuiTDInput.KhongSDTransaction;
                // đọc cấu hình tvan và đọc cấu hình barqrcode
                LayCauHinh_TVAN(MaSoThue, connection);
                // These checks run after LayCauHinh_TVAN, so they fail only when the value left
                // after both the input and the config row is empty.
                if (string.IsNullOrEmpty(sUrl))
                {
                    GuiTDOutput.error = "Bạn phải nhập địa chỉ  gửi dữ liệu eTVAN";
                    return 0;
                }
                if (string.IsNullOrEmpty(TVANT_Username))
                {
                    GuiTDOutput.error = "Bạn phải nhập tên đăng nhập gửi dữ liệu eTVAN";
                    return 0;
                }
                if (string.IsNullOrEmpty(TVANT_Password))
                {
                    GuiTDOutput.error = "Bạn phải nhập mật khẩu gửi dữ liệu eTVAN";
                    return 0;
                }
                // Only the registration declaration needs the account to exist on the service
                // first. A failed registration stops before the lock is taken.
                if (LoaiThongDiep == EnumLoaiThongDiep.GuiToKhaiDangKy)
                {
                    if (!DangKyTaiKhoan_TVAN(MaSoThue, connection, ref error))
                    {
                        GuiTDOutput.error = error;
                        return 0;
                    }
                }
                // tạo transaction truyen nhận
                DocCauHinhFile_Gui(MaSoThue, connection);
             
                // TaoThongDiepGui fills these on each pass with the package's business ids and
                // header. The record, send and status steps below all use them.
                List<clsChiTietThongDiep> DanhSachChiTiet = null;
                clsThongTinThongDiep objThongDiep = null;
                // A null input takes the lock with no handler name.
                if(!TaoTransactionTruyenNhan((int)(LoaiThongDiep), MaSoThue, connection, ref error, GuiTDInput?.NguoiXuLy))
                {
                    // The lock was refused, because a run of the same type for this taxpayer
                    // started within two minutes, or the lock insert failed. Nothing has been
                    // written yet, so there is nothing to release.
                    GuiTDOutput.error = error;
                    return 0;
                }    
                // hàm tạo file dùng chung cho 400, 200, 100, 300
                int iReady = 0;
                // Each pass sends one package. Queries in TaoXMLGui skip rows already marked sent,
                // and caller XML items flagged DaGui, so the passes move on through the data until
                // TaoThongDiepGui returns null. iReady tells whether that null came on the first
                // pass, which is a failure, or after at least one package, which is the normal
                // end.
                while (true)
                {
                    string sThongDiep = "";
                    // Returns the compressed package, or null when nothing is left or building
                    // failed. objThongDiep, DanhSachChiTiet and sThongDiep (the uncompressed
                    // envelope) are filled through ref.
                    byte[] MsgString = TaoThongDiepGui((int)LoaiThongDiep, MaSoThue, connection, ref objThongDiep, ref DanhSachChiTiet, ref error,ref sThongDiep, DanhSachID, GuiTDInput);
                    if (MsgString == null)
                    {
                        // Null on the first pass is a failure because no message was built. A
                        // default text is used when the builder gave none.
                        if (iReady == 0)
                        {
                            if (string.IsNullOrEmpty(error)) error = "Không tạo được thông điệp";
                            GuiTDOutput.error = error;
                            DongTransactionTruyenNhan((int)LoaiThongDiep, MaSoThue, connection, ref error);
                            return 0;
                        }
                        else break;// trường hợp hết dữ liệu, handle logic gửi bảng tổng hơp

                    }
                    iReady = 1;
                    // The list is recreated on every pass, so after several packages it holds only
                    // the last package's code.
                    GuiTDOutput.MaThongDiep = new List<string>();
                    GuiTDOutput.MaThongDiep.Add(objThongDiep.MTDiep);
                    // 2 hàm update dữ liệu trước khi gửi thông điệp 
                    int iSt = CapNhatDuLieuGuiThongDiep((int)LoaiThongDiep, DanhSachChiTiet, objThongDiep, connection,sThongDiep, ref error);
                    if (iSt <= 0)
                    {
                        GuiTDOutput.error = error;
                        DongTransactionTruyenNhan((int)LoaiThongDiep, MaSoThue, connection, ref error);
                        return 0;
                    }
                    // Returns 1 on success and -1 on a service error or exception. On success, the
                    // record's send and reply statuses are set to 1 below, which makes it eligible
                    // for LayDanhSachMaThongDiep.
                    int iStGui = GuiThongDiep_Tvan(MsgString, MaSoThue, objThongDiep, ref error);
                    if (iStGui <= 0)
                    {
                        GuiTDOutput.error = error;
                        DongTransactionTruyenNhan((int)LoaiThongDiep, MaSoThue, connection, ref error);
                        // After a failed send, the lock is released first and the saved record
                        // then gets status -1 with the error text. Reply polling selects only
                        // statuses above 0, so this record is not polled.
                        CapNhatTrangThaiGuiThongDiep(objThongDiep.MTDiep, -1, GuiTDOutput.error, connection, ref error);                           
                        return 0;
                    }
                    // Each summary-table package raises SO_THU_TU of the table in DanhSachID[0] by
                    // one; for example, three packages take it from null to 3.
                    if (LoaiThongDiep == EnumLoaiThongDiep.BangDuLieuTongHop)
                    {
                        if (CapNhatLanGuiBang_TH(DanhSachID[0], connection, ref error)<=0)
                        {
                            GuiTDOutput.error = error;
                            DongTransactionTruyenNhan((int)LoaiThongDiep, MaSoThue, connection, ref error);
                            return 0;
                        }
                    }    
                    // đẩy dữ liệu và thông báo gửi thành công
                    if (CapNhatTrangThaiGuiThongDiep(objThongDiep.MTDiep, 1, "", connection, ref error) <= 0)
                    {
                        GuiTDOutput.error = error;
                        DongTransactionTruyenNhan((int)LoaiThongDiep, MaSoThue, connection, ref error);
                        return 0;
                    }
                    // Marks the package's business rows as sent; their unsent filters then leave
                    // them out of the next pass.
                    if (CapNhatGuiDuLieuNghiepVu((int)LoaiThongDiep, DanhSachChiTiet, connection, ref error) <= 0)
                    {
                        GuiTDOutput.error = error;
                        DongTransactionTruyenNhan((int)LoaiThongDiep, MaSoThue, connection, ref error);
                        return 0;
                    }
                    // Codes 200 and 100, and the combined error notice (300), each go out as a
                    // single message. Types 203, 400 and per-invoice 300 notices continue the loop.
                    if (LoaiThongDiep == EnumLoaiThongDiep.GuiHoaDonCapMa || LoaiThongDiep == EnumLoaiThongDiep.GuiToKhaiDangKy
                        || (LoaiThongDiep == EnumLoaiThongDiep.ThongBaoSaiSot && GuiTDInput.IsTongHopSaiSot > 0)) break;
                }
                // After the loop, the summary table itself is marked sent; DanhSachID[0] is its
                // id.
                if (LoaiThongDiep == EnumLoaiThongDiep.BangDuLieuTongHop)
                {
                    if (connection.State != ConnectionState.Open)
                    {
                        connection.Open();
                    }
                    string sSQL = string.Format("Update TRUYEN_NHAN_BANG_TONG_HOP set TRANG_THAI_TRUYEN_NHAN =1 WHERE MA_DV ='{0}' and TRUYEN_NHAN_BANG_TONG_HOPID={1}", ChuanHoaSql(MaSoThue),DanhSachID[0]);
                    SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sSQL);
                }          
                // The combined error-notice row is marked sent, with the server time.
                if (LoaiThongDiep == EnumLoaiThongDiep.ThongBaoSaiSot && GuiTDInput.IsTongHopSaiSot > 0)
                {
                    if (connection.State != ConnectionState.Open)
                    {
                        connection.Open();
                    }
                    string sSQL = string.Format("Update DTHONG_BAO_SAI_SOT set TRANG_THAI_TRUYEN_NHAN =1,THOI_GIAN_TRUYEN_NHAN = getdate() WHERE MA_DV ='{0}' and DTHONG_BAO_SAI_SOTID={1}", ChuanHoaSql(MaSoThue), DanhSachID[0]);
                    SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sSQL);
                }
                // Normal end: the lock is released and 1 is returned. Any error text from the
                // final empty build is not passed on.
                DongTransactionTruyenNhan((int)LoaiThongDiep, MaSoThue, connection, ref error);
                return 1;
            }
            catch (Exception ex)
            {
                // An exception anywhere releases the lock. The output gets the exception message,
                // not any text held in error.
                DongTransactionTruyenNhan((int)LoaiThongDiep, MaSoThue, connection, ref error);
                GuiTDOutput.error = ex.Message + "_GuiThongDiep";
            }
            return 0;
        }

        /// <summary>
        ///  2024/04/16: logic gửi lại khi truyền lỗi
        /// </summary>
        /// <param name="DanhSachID"></param>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        /// <param name="sError"></param>
        /// <returns></returns>
        public static int GuiThongDiep_GuiLai(List<decimal> DanhSachID, string MaSoThue, SqlConnection connection, ref string sError)
        {
            try
            {
                // Only the file-saving configuration is read here; 1 is returned unless that call
                // throws.
                DocCauHinhFile_Gui(MaSoThue, connection);               
            }
            catch (Exception ex)
            {

                sError = ex.Message + "_GuiThongDiep_GuiLai";
                return 0;
            }
            return 1;
        }
        /// <summary>
        /// Builds one outgoing package and returns its bytes: LZ4-compressed, or null when there is
        /// nothing to send or on error. DungLuong is set on objThongDiep for the database record.
        /// For types 203 and 400 the record count shrinks until the package fits the size limit; a
        /// single record over it gives null, with error set.
        /// </summary>
        private static byte[] TaoThongDiepGui(int LoaiThongDiep, string MaSoThue, SqlConnection connection, ref clsThongTinThongDiep objThongDiep, ref List<clsChiTietThongDiep> DanhSachOut, ref string error, ref string sThongDiep, List<decimal> DanhSachID = null, clsGuiThongDiepInput GuiTDInput = null)
        {
            try
            {
                string XmlDuLieu = "";
                // SoLuong is how many records TaoXMLGui may put in one package. SoLuongBG is the
                // count it reports back for the envelope's SLuong.
                int SoLuong = 1;
                int SoLuongBG = 1;
                byte[] MsgString = null;
                if (LoaiThongDiep == (int)EnumLoaiThongDiep.ChuyenDuLieuDHKhongMa || LoaiThongDiep == (int)EnumLoaiThongDiep.BangDuLieuTongHop)
                {
                    // For the batched types the count starts at 0, and TaoXMLGui sets the real
                    // number.
                    SoLuongBG = 0;
                    if (LoaiThongDiep == (int)EnumLoaiThongDiep.ChuyenDuLieuDHKhongMa) SoLuong = SoLuongGui203;
                    else SoLuong = SoLuongGui_400;
                    bool iStop = false;
                    // Each pass rebuilds the whole package with the current SoLuong. Rows from a
                    // package that was too large are still unsent, so they stay eligible for the
                    // smaller package.
                    while (!iStop)
                    {
                        XmlDuLieu = TaoXMLGui(LoaiThongDiep, SoLuong, MaSoThue, connection, ref error, ref DanhSachOut, ref SoLuongBG, DanhSachID, GuiTDInput);
                        if (string.IsNullOrEmpty(XmlDuLieu)) return null;
                        // A new envelope, and with it a new message code, is made on every
                        // attempt.
                        XmlDuLieu = DongGoiThongDiep(LoaiThongDiep, SoLuongBG, MaSoThue, TVANT_MST, XmlDuLieu, ref objThongDiep, ref error);
                        sThongDiep = XmlDuLieu;
                        if (string.IsNullOrEmpty(XmlDuLieu)) return null;
                        MsgString = System.Text.Encoding.UTF8.GetBytes(XmlDuLieu);
                        if (MsgString == null) return null;
                        // Size is the uncompressed UTF-8 length divided by 1026, rounded to three
                        // decimals. Example: 512,000 bytes gives 499.025 and passes. 995,220 bytes
                        // gives exactly 970 and still passes, while 995,221 bytes gives 970.001
                        // and forces a smaller batch.
                        objThongDiep.DungLuong = Math.Round((Decimal)MsgString.Length / 1026, 3);
                        if (objThongDiep.DungLuong <= 970)// nhỏ hơn 970K - nén dữ liệu
                        {
                            iStop = true;
                            // Only a package that fits is compressed, and for these types
                            // DungLuong keeps the uncompressed figure.
                            MsgString = NenThongDiepLZ4(MsgString, ref error);
                            break;
                        }
                        else
                        {
                            // The caller's invoices in the package that was too large go back to
                            // unsent, so that the retry takes them again.
                            if (GuiTDInput != null && GuiTDInput.DanhSachXML != null)
                                foreach (clsChiTietThongDiep dtCT in DanhSachOut) GuiTDInput.DanhSachXML.FindAll(x => x.DHOADONID == dtCT.IDNghiepVu).ForEach(x => x.DaGui = 0);
                            // A single record over the limit can never be sent.
                            if (SoLuong == 1)
                            {
                                error = "Dữ liệu một bản ghi vượt quá dung lượng cho phép của thông điệp (970K)";
                                return null;
                            }
                            // Each retry drops 50 records; for example, 1500 becomes 1450, then
                            // 1400. A count of 120 goes to 70, then 20, then -30, which is raised
                            // to 1. The last attempt therefore sends a single record before the
                            // error above can apply.
                            SoLuong = SoLuong - 50;
                            if (SoLuong <= 0) SoLuong = 1;
                        }
                    }
                }
                else if (LoaiThongDiep == (int)EnumLoaiThongDiep.GuiHoaDonCapMa || LoaiThongDiep == (int)EnumLoaiThongDiep.GuiToKhaiDangKy||LoaiThongDiep==(int)EnumLoaiThongDiep.ThongBaoSaiSot)
                {
                    // Registration declarations, code-issued invoices and error notices are built
                    // once, with no size check.
                    XmlDuLieu = TaoXMLGui(LoaiThongDiep, SoLuong, MaSoThue, connection, ref error, ref DanhSachOut, ref SoLuongBG, DanhSachID, GuiTDInput);
                    if (string.IsNullOrEmpty(XmlDuLieu)) return null;
                    XmlDuLieu = DongGoiThongDiep(LoaiThongDiep, SoLuongBG, MaSoThue, TVANT_MST, XmlDuLieu, ref objThongDiep, ref error);
                    sThongDiep = XmlDuLieu;
                    MsgString = NenThongDiepLZ4(XmlDuLieu, ref error);
                    if (MsgString == null) return null;
                    // Here DungLuong is measured on the compressed bytes, unlike in the batched
                    // branch.
                    objThongDiep.DungLuong = Math.Round((Decimal)MsgString.Length / 1026, 3);
                }
                return MsgString;
            }
            catch (Exception ex)
            {
                error = ex.Message + "_TaoThongDiepGui";
            }
            return null;
        }
        #region Tạo XML thông điệp
        /// <summary>
        /// Builds the &lt;DLieu&gt; body for one message type, fills DanhSachOut with the business
        /// ids to record, and sets SoLuongBG for the envelope. It returns an empty string when
        /// there is nothing to send or on failure. error is set in most of these cases, but a
        /// caller list whose items are all already flagged returns empty without setting it.
        /// </summary>
        private static string TaoXMLGui(int LoaiThongDiep, int SoLuong, string MaSoThue, SqlConnection connection, ref string error, ref List<clsChiTietThongDiep> DanhSachOut, ref int SoLuongBG, List<decimal> DanhSachID = null, clsGuiThongDiepInput GuiTDInput = null,bool isHoaDonGoc = true)
        {
            try
            {
                // One record is the default count; only the 203 branches change it.
                SoLuongBG = 1;
                string sSql = "";
                string sJoin = "";
                // A fresh list is made on each call, so the previous package's ids are dropped.
                DanhSachOut = new List<clsChiTietThongDiep>();
                DataSet dt = null;
                StringBuilder XmlDuLieu = new StringBuilder("");
                XmlDuLieu.Append("<DLieu>");
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                string sID = "";
                // The ids become a comma list; for example, 12 and 15 give "12,15". An empty list
                // makes Substring throw, which ends in the catch with an error.
                if (DanhSachID != null)
                {
                    for (int iC = 0; iC < DanhSachID.Count; iC++) sID += DanhSachID[iC].ToString() + ",";
                    sID = sID.Substring(0, sID.Length - 1);
                }
                if (LoaiThongDiep == (int)EnumLoaiThongDiep.ChuyenDuLieuDHKhongMa)
                {
                    // Caller-supplied invoice XML takes priority over the database. Items already
                    // flagged DaGui are skipped, so repeated calls move through the list.
                    if (GuiTDInput.DanhSachXML != null && GuiTDInput.DanhSachXML.Count > 0)
                    {
                        int i = 0;
                        SoLuongBG = 0;
                        for (int iD = 0; iD < GuiTDInput.DanhSachXML.Count; iD++)
                        {
                            if (GuiTDInput.DanhSachXML[iD].DaGui == 1) continue;
                            
                            string strAppendContext = GuiTDInput.DanhSachXML[iD].NoiDungXML;
                            // Removes everything up to and including the first "?>", which is the
                            // XML declaration, so the invoice can be nested inside DLieu. A match
                            // at position 0 is not removed.
                            int ipop = strAppendContext.IndexOf("?>");
                            if (ipop > 0) strAppendContext = strAppendContext.Remove(0, ipop + 2);
                            //Bổ sung cho trường hợp Tem mới có chữ ký điện tử
                            int isFrom = strAppendContext.IndexOf("<QRBARCODE_IMAGE>");
                            // Cuts out the first QRBARCODE_IMAGE element with its content; 18 is
                            // the length of the closing tag. A missing closing tag gives a
                            // negative count, and Remove throws. LayVaCapNhatThongDiep adds an
                            // element of this name to stored invoice XML.
                            if (isFrom > 0)
                            {
                                int iTo = strAppendContext.IndexOf("</QRBARCODE_IMAGE>");
                                strAppendContext = strAppendContext.Remove(isFrom, iTo - isFrom + 18);
                            }

                            XmlDuLieu.Append(strAppendContext);
                            clsChiTietThongDiep dtCT = new clsChiTietThongDiep();
                            dtCT.IDNghiepVu = GuiTDInput.DanhSachXML[iD].DHOADONID;
                            DanhSachOut.Add(dtCT);
                            i++;
                            SoLuongBG = SoLuongBG + 1;
                            // Marked before the message is actually sent. A package that is too
                            // large unmarks them, but if the send later fails, these items are
                            // still skipped on the next pass within this input object.
                            GuiTDInput.DanhSachXML[iD].DaGui = 1;
                            // Stops once SoLuong new items are taken; SoLuongBG counts the same
                            // items.
                            if (i >= SoLuong) break;
                        }
                        // Every item was already flagged, so the result is empty without an error.
                        // GuiThongDiep treats this as the end when it comes after a first package.
                        if (i == 0) return "";
                    }
                    else
                    {
                        // With PhienBanXML 1, invoices signed by the seller are taken from
                        // DHOADON_DIEN_TU; otherwise invoices with TRANG_THAI_HOA_DON 3 are taken
                        // from DHOADON_DIENTU_FILE. Both need TRANG_THAI_TRUYEN_NHAN to be 0 or
                        // null, and CapNhatGuiDuLieuNghiepVu changes it to 1 after sending.
                        if (GuiTDInput != null && GuiTDInput.PhienBanXML == 1) sJoin = string.Format(" Where BEN_BAN_MA_DV ='{0}' and SELLER_IS_SIGN=1 and  isnull(TRANG_THAI_TRUYEN_NHAN,0)=0 ", ChuanHoaSql(MaSoThue));
                        else sJoin = string.Format(" Where BEN_BAN_MA_DV ='{0}' and TRANG_THAI_HOA_DON=3 and  isnull(TRANG_THAI_TRUYEN_NHAN,0)=0 ", ChuanHoaSql(MaSoThue));
                        if (DanhSachID != null) sJoin += string.Format(" and hd.DHOADONID in ({0})", sID);
                        // TOP SoLuong caps the batch. There is no ORDER BY, so the server chooses
                        // which unsent rows come first.
                        if (GuiTDInput != null && GuiTDInput.PhienBanXML == 1) sSql = string.Format("SELECT top {0} hd.DHOADONID,hd.GUID_DHOADON,NOI_DUNG,hd.IS_ZIP,fe.NOI_DUNG_ZIP  from DHOADON_DIEN_TU fe inner join DHOADON hd on fe.DHOADONID =hd.DHOADONID {1}", SoLuong, sJoin);
                        else sSql = string.Format("SELECT top {0} hd.DHOADONID,hd.GUID_DHOADON,NOI_DUNG  from DHOADON_DIENTU_FILE fe inner join DHOADON hd on fe.DHOADONID =hd.DHOADONID {1}", SoLuong, sJoin);
                        dt = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSql);
                        if (dt.Tables[0].Rows.Count == 0)
                        {
                            error = "Đã đồng bộ hết hóa đơn";
                            return "";
                        }                           
                        // The envelope count is the number of rows fetched.
                        SoLuongBG = dt.Tables[0].Rows.Count;
                        for (int iE = 0; iE < dt.Tables[0].Rows.Count; iE++)
                        {
                            string strAppendContext = "";
                            if (GuiTDInput != null && GuiTDInput.PhienBanXML == 1)
                            {
                                // IS_ZIP above 0 means the content is compressed bytes in
                                // NOI_DUNG_ZIP; otherwise NOI_DUNG holds plain text. In the other
                                // layout, NOI_DUNG holds compressed bytes.
                                if (Common.CheckNullInt(dt.Tables[0].Rows[iE]["IS_ZIP"])>0) strAppendContext = CommonFunction.ConvertDecompress((byte[])dt.Tables[0].Rows[iE]["NOI_DUNG_ZIP"]);
                                else strAppendContext = dt.Tables[0].Rows[iE]["NOI_DUNG"].ToString();
                            }
                            else strAppendContext = CommonFunction.ConvertDecompress((byte[])dt.Tables[0].Rows[iE]["NOI_DUNG"]);
                            // A row with empty content is skipped and not added to DanhSachOut, so
                            // it is not marked sent.
                            if (string.IsNullOrEmpty(strAppendContext)) continue;
                            int ipop = strAppendContext.IndexOf("?>");
                            if (ipop > 0) strAppendContext = strAppendContext.Remove(0, ipop + 2);
                            //Bổ sung cho trường hợp Tem mới có chữ ký điện tử
                            int isFrom = strAppendContext.IndexOf("<QRBARCODE_IMAGE>");
                            if (isFrom > 0)
                            {
                                int iTo = strAppendContext.IndexOf("</QRBARCODE_IMAGE>");
                                strAppendContext = strAppendContext.Remove(isFrom, iTo - isFrom + 18);
                            }

                            XmlDuLieu.Append(strAppendContext);
                            clsChiTietThongDiep dtCT = new clsChiTietThongDiep();
                            dtCT.IDNghiepVu = Convert.ToDecimal(dt.Tables[0].Rows[iE]["DHOADONID"]);
                            dtCT.GuidNghiepVu = dt.Tables[0].Rows[iE]["GUID_DHOADON"].ToString();
                            DanhSachOut.Add(dtCT);
                        }
                    }
                }
                else if (LoaiThongDiep == (int)EnumLoaiThongDiep.GuiToKhaiDangKy)
                {
                    // The declaration must be unsent and have XML. Only the first matching row is
                    // used and recorded.
                    sSql = string.Format("Select NOI_DUNG_XML,DDKSD_VOI_CQTHUEID From DDKSD_VOI_CQTHUE Where MA_DV ='{0}' And isnull(TRANG_THAI_TRUYEN_NHAN,0)=0 And NOI_DUNG_XML is not null And DDKSD_VOI_CQTHUEID in ({1}) ", ChuanHoaSql(MaSoThue), sID);
                    dt = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSql);
                    if (dt.Tables[0].Rows.Count == 0)
                    {
                        error = "Chưa có tờ khai đăng ký sử dụng";
                        return "";
                    }
                    XmlDuLieu.Append(dt.Tables[0].Rows[0]["NOI_DUNG_XML"].ToString());
                    clsChiTietThongDiep dtCT = new clsChiTietThongDiep();
                    dtCT.IDNghiepVu = Convert.ToDecimal(dt.Tables[0].Rows[0]["DDKSD_VOI_CQTHUEID"]);
                    DanhSachOut.Add(dtCT);                   
                }
                // Gửi thống điệp bảng tổng hợp dữ liêu hóa đơn
                else if (LoaiThongDiep == (int)EnumLoaiThongDiep.BangDuLieuTongHop)
                {                  
                    // A certificate is required even when signing goes through the API below.
                    if (GuiTDInput == null || (GuiTDInput != null && GuiTDInput.certDefault == null))
                    {
                        error = "Không có thông tin chữ ký số";
                        return "";
                    }    
                    //load thông tin bảng tổng hợp dữ liệu hóa đơn điện tử
                    sSql = string.Format("SELECT * FROM TRUYEN_NHAN_BANG_TONG_HOP where TRUYEN_NHAN_BANG_TONG_HOPID ={0}", sID);
                    // sID is used as a single table id here. The table row supplies the header of
                    // the summary XML.
                    DataTable dtTH = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSql).Tables[0];
                    // Inputs to SP_TaoBangDuLieuTH_GuiThue are the batch size, the table id (the
                    // id text given to a decimal parameter) and the taxpayer; @SoLuongTT is an
                    // output parameter.
                    SqlParameter p1 = new SqlParameter("@SoLuong", SqlDbType.Int);
                    SqlParameter p2 = new SqlParameter("@IDBangTH", SqlDbType.Decimal);
                    SqlParameter p3 = new SqlParameter("@MST", SqlDbType.NVarChar);
                    SqlParameter p4 = new SqlParameter("@SoLuongTT", SqlDbType.Int);
                    p4.Direction = ParameterDirection.Output;
                    p1.Value = SoLuong;
                    p2.Value = sID;
                    p3.Value = MaSoThue;
                    SqlParameter[] prs = {p1, p2 ,p3,p4};
                    // load dữ liệu hóa đơn cần truyền
                    DataSet ds = SqlHelper.ExecuteDataset(connection, CommandType.StoredProcedure, "SP_TaoBangDuLieuTH_GuiThue", prs);
                    // The envelope counts one summary table, however many invoices it lists.
                    SoLuongBG = 1;
                    DataTable dtDonVi = SqlHelper.ExecuteDataset(connection, CommandType.Text, "SELECT * FROM sDONVI where MA_DV='" + ChuanHoaSql(MaSoThue) + "'").Tables[0];
                    // No invoice rows from the procedure means nothing is left. After a first
                    // package, GuiThongDiep ends its loop on this.
                    if (ds.Tables[0].Rows.Count == 0)
                    {
                        if (error == "") error = "Không tạo được file dữ liệu bảng tổng hợp";
                        return "";
                    }    
                    
                    // The XML is built from the invoice rows, the table's header row and the
                    // company row. A taxpayer missing from sDONVI makes Rows[0] throw.
                    string strTBTH = XmlBangTongHop.TaoBangTongHop(ds.Tables[0], dtTH.Rows[0], dtDonVi.Rows[0], MaSoThue, ref error);
                    if (string.IsNullOrEmpty(strTBTH))
                    {
                        if (error == "") error = "Không tạo được file dữ liệu bảng tổng hợp";
                        return "";
                    }    
                    // kiem tra dữ liệu đạt chuẩn khi gửi không
                    if (!EVTARO.ValidXML.clsValidXML.ValidationXML(strTBTH, ref error)) return "";

                    //ds tổng hợp hóa đơn 
                    for (int iD = 0; iD < ds.Tables[0].Rows.Count; iD++)
                    {
                        // Each listed invoice id is recorded, so that it is marked sent and can
                        // later be matched with the reply.
                        clsChiTietThongDiep dtCT = new clsChiTietThongDiep();
                        dtCT.IDNghiepVu = Convert.ToDecimal(ds.Tables[0].Rows[iD]["DHOADONID"]);
                        DanhSachOut.Add(dtCT);
                    }
                    string xmlSigned = "";
                    // Without an API URL, the XML is signed locally with the caller's certificate.
                    // Otherwise the remote API signs it with the API password, and a null result
                    // is reported as a wrong password.
                    if (string.IsNullOrEmpty(GuiTDInput.UrlAPI_KySo))
                    {
                        XmlDocument doc = new XmlDocument();
                        doc.LoadXml(strTBTH);
                        xmlSigned = SignatureHelper92.Sign123_ThongBao(GuiTDInput.certDefault, doc, "data", "");
                    }
                    else
                    {
                        EinvoiceServiceAPI KySo = new EinvoiceServiceAPI(GuiTDInput.UrlAPI_KySo);
                        KySoResult KetQuaKySo = KySo.KySoHoaDon(strTBTH, MaSoThue, GuiTDInput.PasswordAPI_KySo);
                        if (KetQuaKySo == null) { error = "Sai mật khẩu API ký sô"; return ""; }
                        if (string.IsNullOrEmpty(KetQuaKySo.XMLResult)) { error = "Có lỗi ký số qua API: " + KetQuaKySo.sError; return ""; }
                        xmlSigned = KetQuaKySo.XMLResult;                        
                    }
                    if (string.IsNullOrEmpty(xmlSigned))
                    {
                        if (error == "") error = "Không ký số được file dữ liệu bảng tổng hợp";
                        return "";
                    }    
                    XmlDuLieu.Append(xmlSigned);
                }
                // gửi thông báo hóa đơn đã lập
                else if (LoaiThongDiep == (int)EnumLoaiThongDiep.GuiHoaDonCapMa)
                {
                    // For code-issued invoices the caller supplies the XML. The database only
                    // confirms that an unsent invoice exists among the ids.
                    if (GuiTDInput == null || (GuiTDInput != null && string.IsNullOrEmpty(GuiTDInput.XmlDuLieu)))
                    {
                        error = "Không có nội dung hóa đơn";
                        return "";
                    }

                    sSql = string.Format("SELECT top 1 DHOADONID from DHOADON WHERE isnull(TRANG_THAI_TRUYEN_NHAN,0)=0 and DHOADONID in({0})   ", sID);
                    dt = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSql);
                    if (dt.Tables[0].Rows.Count == 0)
                    {
                        error = "Đã đồng bộ hết hóa đơn";
                        return "";
                    }
                    clsChiTietThongDiep dtCT = new clsChiTietThongDiep();
                    // Only DanhSachID[0] is recorded, whichever listed invoice the query found.
                    dtCT.IDNghiepVu = Convert.ToDecimal(DanhSachID[0]);
                    DanhSachOut.Add(dtCT);
                    XmlDuLieu.Append(GuiTDInput.XmlDuLieu);
                }
                else if (LoaiThongDiep == (int)EnumLoaiThongDiep.ThongBaoSaiSot)
                {
                    // Combined notice: the caller supplies the XML. Each invoice in the notice is
                    // recorded, then one extra entry carries the notice id with GUID 350.
                    // LayKetQuaThongDiep finds the notice through that entry to write its reply
                    // status.
                    if (GuiTDInput.IsTongHopSaiSot > 0)
                    {
                        if (string.IsNullOrEmpty(GuiTDInput.XmlDuLieu))
                        {
                            error = "Không có nội dung thông báo sai sót";
                            return "";
                        }

                        sSql = string.Format("SELECT  DHOADONID from DTHONG_BAO_SAI_SOT_CHI_TIET a inner join DTHONG_BAO_SAI_SOT b on a.DTHONG_BAO_SAI_SOTID=b.DTHONG_BAO_SAI_SOTID WHERE isnull(b.TRANG_THAI_TRUYEN_NHAN,0)=0 and b.DTHONG_BAO_SAI_SOTID in({0})   ", sID);
                        dt = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSql);
                        if (dt.Tables[0].Rows.Count == 0)
                        {
                            error = "Đã đồng bộ hết thông báo sai sót";
                            return "";
                        }
                        for (int iD = 0; iD < dt.Tables[0].Rows.Count; iD++)
                        {
                            clsChiTietThongDiep dtCT = new clsChiTietThongDiep();
                            dtCT.IDNghiepVu = Convert.ToDecimal(dt.Tables[0].Rows[iD]["DHOADONID"]);
                            DanhSachOut.Add(dtCT);
                        }
                        clsChiTietThongDiep dt1 = new clsChiTietThongDiep();
                        // Convert.ToDecimal needs a single id; a list such as "12,15" throws and
                        // ends in the catch.
                        dt1.IDNghiepVu = Convert.ToDecimal(sID);
                        dt1.GuidNghiepVu = "350"; // Mã loại hóa đơn sai sót theo tổ hợp
                        DanhSachOut.Add(dt1);
                        string strAppendContext = GuiTDInput.XmlDuLieu;
                        int ipop = strAppendContext.IndexOf("?>");
                        if (ipop > 0) strAppendContext = strAppendContext.Remove(0, ipop + 2);
                        XmlDuLieu.Append(strAppendContext);
                    }
                    else
                    {
                        // Per-invoice notices take, from the given ids, the invoices whose
                        // error-notice status is 0 or 100.
                        sJoin = string.Format(" Where BEN_BAN_MA_DV ='{0}' and isnull(hd.TRANG_THAI_TRUYEN_NHAN_SAI_SOT,0) in(0,100) and hd.DHOADONID in({1}) ", ChuanHoaSql(MaSoThue), sID);
                        // PhienBanXML 2 reads adjustment data and the original invoice fields from
                        // DHOADON itself; other versions read them from DHOADON_DIEN_TU.
                        if (GuiTDInput.PhienBanXML == 2) // 2024/05/02: bổ sung chỉ thông báo quyết định điều chỉnh cho TT68
                        {
                            sSql = string.Format("SELECT hd.DHOADONID,hd.GUID_DHOADON,hd.MAU_SO,hd.KY_HIEU,hd.SO_HOA_DON,hd.NGAY_HOA_DON,hd.TRANG_THAI_DIEU_CHINH,hd.TRANG_THAI,SO_XAC_THUC,isnull(c.SO_THONG_BAO,'')SO_THONG_BAO,c.NGAY_THONG_BAO,hd.IS_TT68,0 as GIAI_TRINH,hd.LY_DO_XU_LY,hd.SO_HOA_DON_GOC, hd.MAU_SO_GOC,hd.KY_HIEU_GOC,hd.NGAY_HOA_DON_GOC FROM DHOADON hd left join DTHONGBAO_HOADON_RASOAT_CHITIET b\r\n                                                on hd.DHOADONID=b.DHOADONID left join DTHONGBAO_HOADON_RASOAT c on b.DTHONGBAO_HOADON_RASOATID=c.DTHONGBAO_HOADON_RASOATID {0}", sJoin);
                        }
                        else
                        {
                            sSql = string.Format("SELECT hd.DHOADONID,hd.GUID_DHOADON,hd.MAU_SO,hd.KY_HIEU,hd.SO_HOA_DON,hd.NGAY_HOA_DON,dt.TRANG_THAI_DIEU_CHINH,hd.TRANG_THAI,dt.SO_XAC_THUC,isnull(c.SO_THONG_BAO,'')SO_THONG_BAO,c.NGAY_THONG_BAO,hd.IS_TT68,0 as GIAI_TRINH,hd.LY_DO_XU_LY FROM DHOADON hd inner join DHOADON_DIEN_TU dt on hd.DHOADONID=dt.DHOADONID left join DTHONGBAO_HOADON_RASOAT_CHITIET b\r\n                                                on hd.DHOADONID=b.DHOADONID left join DTHONGBAO_HOADON_RASOAT c on b.DTHONGBAO_HOADON_RASOATID=c.DTHONGBAO_HOADON_RASOATID {0}", sJoin);
                        }    
                        //load thông tin hd sai sót
                        DataTable dtTH = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSql).Tables[0];
                        if (dtTH.Rows.Count == 0)
                        {
                            if (error == "") error = "không có dữ liệu tạo thông báo sai sót";
                            return "";
                        }
                        string sql = "";
                        // The ids returned here are invoices with an adjustment record of type DC
                        // and no detail rows. Versions other than 2 also add invoices listed in
                        // adjustment records with LOAI_DIEU_CHINH 3. These invoices get GIAI_TRINH
                        // 1 below.
                        if (GuiTDInput.PhienBanXML == 2) sql = string.Format("select hd.DHOADONID from  DHOADON_BIENBAN hd left join DHOADON_BIENBAN_CHITIET b on hd.DHOADON_BIENBANID = b.DHOADON_BIENBANID  where LOAI_BIEN_BAN = 'DC' and BEN_BAN_MA_DV = '{0}' and hd.DHOADONID in({1}) and b.DHOADON_BIEN_BAN_CHI_TIETID is null", ChuanHoaSql(MaSoThue), sID);  //TT68
                        else sql = string.Format("select hd.DHOADONID from  DHOADON_BIENBAN hd left join DHOADON_BIENBAN_CHITIET b on hd.DHOADON_BIENBANID = b.DHOADON_BIEN_BANID  where LOAI_BIEN_BAN = 'DC' and BEN_BAN_MA_DV = '{0}' and hd.DHOADONID in({1}) and b.DHOADON_BIEN_BAN_CHI_TIETID is null \r\n                                    union select a.DHOADONID from DHOADON_BIENBAN_CHITIET a  inner join  DHOADON_BIENBAN b on  a.DHOADON_BIEN_BANID =b.DHOADON_BIENBANID  where b.LOAI_DIEU_CHINH=3 and b.BEN_BAN_MA_DV = '{0}' and  a.DHOADONID in({1})  ", ChuanHoaSql(MaSoThue), sID); // 2024/05/02: bổ sung điều chỉnh thông tin ( chỉ cho phép nhân lập điều chỉnh duy nhất 1 lần)
                        DataTable dtBB = SqlHelper.ExecuteDataset(connection, CommandType.Text, sql).Tables[0];
                        for (int iD = 0; iD < dtTH.Rows.Count; iD++)
                        {
                            // Only the in-memory row is flagged; the table is not saved.
                            DataRow[] dr = dtBB.Select("DHOADONID=" + dtTH.Rows[iD]["DHOADONID"].ToString());
                            if (dr.Length > 0) dtTH.Rows[iD]["GIAI_TRINH"] = 1; // Hóa đơn đang có biên bản giải trình
                        }
                        string strXml = "";
                        // Rows with GIAI_TRINH 0 are sent first, and the flagged rows are used
                        // only when there are none. Invoices left out keep their status and are
                        // picked up on the next pass. Example: invoice A (0) and invoice B (1)
                        // send A first, then B.
                        DataRow[] drSai = dtTH.Select("GIAI_TRINH=0");
                        if (drSai.Length == 0)  drSai = dtTH.Select("GIAI_TRINH=1");
                        DataTable dtDoanhNghiep= SqlHelper.ExecuteDataset(connection, CommandType.Text, "SELECT a.*,b.TEN_CO_QUAN_THUE FROM sDONVI a left join SCO_QUAN_THUE b on a.MA_CO_QUAN_THUE=b.MA_CO_QUAN_THUE where MA_DV='"+ ChuanHoaSql(MaSoThue)+"'").Tables[0];
                        // The latest accepted declaration (status 9) supplies the place and the
                        // tax office; without one, no notice is built.
                        string sqls = string.Format("SELECT top 1 DIA_DANH,MA_CQT_QUANLY,CQT_QUANLY FROM DDKSD_VOI_CQTHUE where MA_DV='{0}' and TRANG_THAI_TRUYEN_NHAN =9 order by NGAY_THONG_BAO_THUE_CHAP_NHAN desc ", ChuanHoaSql(MaSoThue));
                        DataTable dtTong = SqlHelper.ExecuteDataset(connection, CommandType.Text, sqls).Tables[0];
                        if (dtTong.Rows.Count == 0)
                        {
                            if (error == "") error = "Chưa có tờ khai đăng ký";
                            return "";
                        }
                        if (drSai.Length > 0)
                        {
                            // Builds the notice XML for the selected rows and records their ids
                            // for the sent and reply updates.
                            strXml = Xml_ThongBaoHDDTCoSaiSot.TaoXML_ThongBaoHoaDonDienTuCoSaiSot(1, MaSoThue, drSai, dtDoanhNghiep.Rows[0], dtTong.Rows[0]);
                            for (int iD = 0; iD < drSai.Length; iD++)
                            {
                                clsChiTietThongDiep dtCT = new clsChiTietThongDiep();
                                dtCT.IDNghiepVu = Convert.ToDecimal(drSai[iD]["DHOADONID"]);
                                DanhSachOut.Add(dtCT);
                            }
                        }
                        else
                        {
                            drSai = dtTH.Select("GIAI_TRINH=1");
                            if (drSai.Length > 0)
                            {
                                var soThongBao = (from x in drSai.AsEnumerable()
                                                  select x.Field<string>("SO_THONG_BAO")).Distinct();
                                foreach (var so in soThongBao)
                                {
                                    DataRow[] drSaiGiaiTrinh = dtTH.Select("GIAI_TRINH=1 and SO_THONG_BAO='" + so + "'");
                                    strXml = Xml_ThongBaoHDDTCoSaiSot.TaoXML_ThongBaoHoaDonDienTuCoSaiSot(2, MaSoThue, drSaiGiaiTrinh, dtDoanhNghiep.Rows[0], dtTong.Rows[0]);
                                    for (int iD = 0; iD < drSaiGiaiTrinh.Length; iD++)
                                    {
                                        clsChiTietThongDiep dtCT = new clsChiTietThongDiep();
                                        dtCT.IDNghiepVu = Convert.ToDecimal(drSaiGiaiTrinh[iD]["DHOADONID"]);
                                        DanhSachOut.Add(dtCT);
                                    }
                                    break;
                                }
                            }

                        }
                        // Empty XML stops here; error keeps any earlier text or gets a default.
                        if (string.IsNullOrEmpty(strXml))
                        {
                            if (error == "") error = "Không tạo được file dữ liệu thông báo sai xót";
                            return "";
                        }
                        // kiem tra dữ liệu đạt chuẩn khi gửi không
                        if (!EVTARO.ValidXML.clsValidXML.ValidationXML(strXml, ref error)) return "";

                        string xmlSigned = "";
                        // Same local-or-API signing as in the summary-table branch.
                        if (string.IsNullOrEmpty(GuiTDInput.UrlAPI_KySo))
                        {
                            XmlDocument doc = new XmlDocument();
                            doc.LoadXml(strXml);
                            xmlSigned = SignatureHelper92.Sign123_ThongBao(GuiTDInput.certDefault, doc, "data", "");
                        }
                        else
                        {
                            EinvoiceServiceAPI KySo = new EinvoiceServiceAPI(GuiTDInput.UrlAPI_KySo);
                            KySoResult KetQuaKySo = KySo.KySoHoaDon(strXml, MaSoThue, GuiTDInput.PasswordAPI_KySo);
                            if (KetQuaKySo == null) { error = "Sai mật khẩu API ký sô"; return ""; }
                            if (string.IsNullOrEmpty(KetQuaKySo.XMLResult)) { error = "Có lỗi ký số qua API: " + KetQuaKySo.sError; return ""; }
                            xmlSigned = KetQuaKySo.XMLResult; 
                        }
                        if (string.IsNullOrEmpty(xmlSigned))
                        {
                            if (error == "") error = "Không ký số được file dữ liệu bảng thông báo sai sót";
                            return "";
                        }
                        XmlDuLieu.Append(xmlSigned);
                    }
                }
                // The closing tag is added for every branch that did not return early.
                XmlDuLieu.Append("</DLieu>");
                return XmlDuLieu.ToString();
            }
            catch (Exception ex)
            {
                error = ex.Message + "_TaoXMLGui";
            }
            return "";
        }
        #endregion
        #region Đóng gói dữ liệu trong thông điệp
        /// <summary>
        /// đóng gói dữ liệu dưới dạng Json
        /// </summary>
        /// <param name="LoaiThongDiep"></param>
        /// <param name="SoLuongBG"></param>
        /// <param name="MaSoThueGui"></param>
        /// <param name="MaSoThueNhan"></param>
        /// <param name="XmlDuLieu"></param>
        /// <param name="objThongDiep"></param>
        /// <param name="error"></param>
        /// <param name="sMaTDThamChieu"></param>
        /// <returns></returns>
        public static string DongGoiThongDiep(int LoaiThongDiep, int SoLuongBG, string MaSoThueGui, string MaSoThueNhan, string XmlDuLieu, ref clsThongTinThongDiep objThongDiep, ref string error, string sMaTDThamChieu = "")
        {
            // Wraps an already built <DLieu> body in a <TDiep> envelope whose TTChung header
            // repeats the values stored on objThongDiep. objThongDiep is replaced by a new object,
            // so every build yields a new message code. Returns an empty string with error set on
            // an exception.
            try
            {
                objThongDiep = new clsThongTinThongDiep();
                objThongDiep.MST = MaSoThueGui;
                // The message code is P, then the sender tax code without dashes, then a dashless
                // upper-case GUID. Example: sender 1234567890-001 gives P1234567890001 followed by
                // 32 hex characters, 46 characters in all.
                objThongDiep.MTDiep = "P" + MaSoThueGui.Replace("-", "") + System.Guid.NewGuid().ToString().Replace("-", "").ToUpper();
                objThongDiep.SLuong = SoLuongBG;
                objThongDiep.MTDTChieu = sMaTDThamChieu;
                objThongDiep.MLTDiep = LoaiThongDiep;
                objThongDiep.MNGui = "P" + MaSoThueGui.Replace("-", "");
                // Sender and receiver ids get the prefixes P and V, with dashes removed.
                objThongDiep.MNNhan = "V" + MaSoThueNhan.Replace("-", "");
                StringBuilder XmlThongDiep = new StringBuilder("");
                XmlThongDiep.Append("<TDiep><TTChung>");
                XmlThongDiep.Append("<PBan>2.0.0</PBan>");
                XmlThongDiep.Append("<MNGui>" + objThongDiep.MNGui + "</MNGui>");
                XmlThongDiep.Append("<MNNhan>" + objThongDiep.MNNhan + "</MNNhan>");
                XmlThongDiep.Append("<MLTDiep>" + LoaiThongDiep.ToString() + "</MLTDiep>");
                XmlThongDiep.Append("<MTDiep>" + objThongDiep.MTDiep + "</MTDiep>");
                XmlThongDiep.Append("<MTDTChieu>" + objThongDiep.MTDTChieu + "</MTDTChieu>");
                XmlThongDiep.Append("<MST>" + objThongDiep.MST + "</MST>");
                XmlThongDiep.Append("<SLuong>" + SoLuongBG.ToString() + "</SLuong>");
                XmlThongDiep.Append("</TTChung>");
                // XmlDuLieu already carries its own DLieu element from TaoXMLGui.
                XmlThongDiep.Append(XmlDuLieu);
                XmlThongDiep.Append("</TDiep>");
                return XmlThongDiep.ToString();
            }
            catch (Exception ex)
            {
                error = ex.Message + "_DongGoiThongDiep";
            }
            return "";
        }
        /// <summary>
        /// Nén thông điệp để giảm thiêu độ nặng khi gửi
        /// </summary>
        /// <param name="XmlThongDiep"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        public static byte[] NenThongDiepLZ4(string XmlThongDiep, ref string error)
        {
            // Encodes the text as UTF-8 and compresses it with clsLZ4; returns null with error set
            // on an exception.
            try
            {
                byte[] GiaiMa = System.Text.Encoding.UTF8.GetBytes(XmlThongDiep);
                byte[] Nen = clsLZ4.NenDuLieu(GiaiMa);
                return Nen;
            }
            catch (Exception ex)
            {
                error = ex.Message + "_NenThongDiepLZ4";
            }
            return null;
        }
        /// <summary>
        /// Same compression for bytes that are already encoded, used after the size check in
        /// TaoThongDiepGui.
        /// </summary>
        private static byte[] NenThongDiepLZ4(byte[] bThongDiep, ref string error)
        {
            try
            {
                byte[] Nen = clsLZ4.NenDuLieu(bThongDiep);
                return Nen;
            }
            catch (Exception ex)
            {
                error = ex.Message + "_NenThongDiepLZ4";
            }
            return null;
        }
        #endregion
        #region Cập nhật dữ liệu trước khi gửi
        /// <summary>
        /// cập nhật dữ liệu trước khi gửi thông điệp
        /// </summary>
        /// <param name="LoaiThongDiep"></param>
        /// <param name="DanhSachChiTiet"></param>
        /// <param name="objThongDiep"></param>
        /// <param name="connection"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        public static int CapNhatDuLieuGuiThongDiep(int LoaiThongDiep, List<clsChiTietThongDiep> DanhSachChiTiet, clsThongTinThongDiep objThongDiep, SqlConnection connection, string sThongDiep, ref string error)
        {
            // Saves the header and detail records of an outgoing message, plus the optional file
            // copy, in one RepeatableRead transaction and returns 1. On an exception inside the
            // transaction, everything is rolled back and 0 is returned with error set. Opening the
            // connection and starting the transaction happen outside the try, so failures there
            // reach the caller's catch.
            if (connection.State != ConnectionState.Open)
            {
                connection.Open();
            }
            using (SqlTransaction tran = connection.BeginTransaction(IsolationLevel.RepeatableRead, "TaoThongDiep"))
            {
                try
                {
                    //Lưu thông tin thông điệp gửi
                    string sSQL = string.Format("SELECT * FROM TRUYEN_NHAN_THONG_BAO_GUI where 1=0");
                    // The WHERE 1=0 query returns no rows but does return the table's columns, so
                    // a new row can be added and saved through the adapter.
                    DataSet ds = SqlHelper.ExecuteDataset(tran, sSQL, "TRUYEN_NHAN_THONG_BAO_GUI");
                    DataRow dr = ds.Tables[0].Rows.Add();
                    dr["MA_DV"] = objThongDiep.MST;
                    dr["MA_LOAI"] = LoaiThongDiep;
                    dr["MA_THONG_DIEP"] = objThongDiep.MTDiep;
                    dr["MA_THONG_DIEP_THAM_CHIEU"] = objThongDiep.MTDTChieu;
                    dr["SO_LUONG"] = objThongDiep.SLuong;
                    dr["DUNG_LUONG"] = objThongDiep.DungLuong;
                    dr["THOI_GIAN_GUI"] = DateTime.Now;
                    // Send status 0 marks a message that is recorded but not yet sent;
                    // GuiThongDiep later sets 1 or -1.
                    dr["TRANG_THAI_GUI"] = 0;
                    // The compressed message is kept in the table only when file saving is off.
                    if (LuiFile_Gui == 0) dr["NOI_DUNG_GUI_THUE"] = clsLZ4.NenDuLieu(System.Text.Encoding.UTF8.GetBytes(sThongDiep));
                    SqlHelper.UpdateDataSetGetID(sSQL, "TRUYEN_NHAN_THONG_BAO_GUI", ds, tran);
                    // The new identity is read back from the saved row, which UpdateDataSetGetID
                    // fills; the detail rows link to it.
                    decimal ID = Common.CheckNullNumberD(ds.Tables[0].Rows[0]["TRUYEN_NHAN_THONG_BAO_GUIID"]);

                    sSQL = string.Format("SELECT * FROM TRUYEN_NHAN_THONG_BAO_GUI_CHI_TIET where 1=0");
                    ds = SqlHelper.ExecuteDataset(tran, sSQL, "TRUYEN_NHAN_THONG_BAO_GUI_CHI_TIET");
                    // Lưu thông tin thông điệp gửi chi tiết
                    for (int i = 0; i < DanhSachChiTiet.Count; i++)
                    {
                        // One detail row is added per business item in the package.
                        dr = ds.Tables[0].Rows.Add();
                        dr["TRUYEN_NHAN_THONG_BAO_GUIID"] = ID;
                        dr["NGHIEP_VUID"] = DanhSachChiTiet[i].IDNghiepVu;
                        // Only some builders set GuidNghiepVu; the combined error notice uses 350
                        // here as its marker.
                        dr["NGHIEP_VU_GUID"] = DanhSachChiTiet[i].GuidNghiepVu;
                        dr["MA_LOAI"] = LoaiThongDiep;
                    }
                    SqlHelper.UpdateDataSet(sSQL, "TRUYEN_NHAN_THONG_BAO_GUI_CHI_TIET", ds, tran);
                    if (LuiFile_Gui == 1)//Ghi file
                    {
                        SqlParameter p1 = new SqlParameter("@File_NoiDung", SqlDbType.VarBinary);
                        SqlParameter p2 = new SqlParameter("@File_Path", SqlDbType.NVarChar);
                        p1.Value = clsLZ4.NenDuLieu(System.Text.Encoding.UTF8.GetBytes(sThongDiep));
                        // File name: the folder, a backslash, the message code, then .txt.
                        p2.Value = LuiFile_DuongDan + "\\" + objThongDiep.MTDiep + ".txt";
                        SqlParameter[] prs = { p1, p2 };
                        SqlHelper.ExecuteNonQuery(tran,
                            CommandType.StoredProcedure,
                            "SP_TRUYEN_NHAN_LUU_FILE",
                            prs);
                    }
                    tran.Commit();
                    return 1;
                }
                catch (Exception ex)
                {
                    // Rolls back the named transaction, undoing the header, the details and the
                    // file call together.
                    tran.Rollback("TaoThongDiep");
                    error = ex.Message + "_CapNhatDuLieuGuiThongDiep";
                }
            }
            return 0;
        }
        /// <summary>
        /// cập nhật thông điệp gửi trước khi gửi
        /// </summary>
        /// <param name="sMaThongDiep"></param>
        /// <param name="iTrangThaiGui"></param>
        /// <param name="sThongBao"></param>
        /// <param name="connection"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        public static int CapNhatTrangThaiGuiThongDiep(string sMaThongDiep, int iTrangThaiGui, string sThongBao, SqlConnection connection, ref string error)
        {

            // Writes the same value to the send status and the reply status, with a note: 1 after
            // a successful send, -1 after a failed one. Reply polling selects only reply statuses
            // above 0, so -1 messages are not polled. Returns 1, or 0 with error set on an
            // exception.
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                string sSQL = string.Format("UPDATE TRUYEN_NHAN_THONG_BAO_GUI set TRANG_THAI_GUI={0},TRANG_THAI_PHAN_HOI={0}, THONG_BAO_PHAN_HOI=N'{1}' where MA_THONG_DIEP='{2}'", iTrangThaiGui, ChuanHoaSql(sThongBao), ChuanHoaSql(sMaThongDiep));
                SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sSQL);
                return 1;
            }
            catch (Exception ex)
            {
                error = ex.Message + "_CapNhatTrangThaiGuiThongDiep";
            }
            return 0;

        }

        public static int CapNhatLanGuiBang_TH(decimal idBangTH, SqlConnection connection, ref string error)
        {

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                // Null counts as 0, so the first package gives 1 and the next gives 2.
                string sSQL = string.Format("UPDATE TRUYEN_NHAN_BANG_TONG_HOP set SO_THU_TU= isnull(SO_THU_TU,0) +1  where TRUYEN_NHAN_BANG_TONG_HOPID='{0}'", idBangTH);
                SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sSQL);
                return 1;
            }
            catch (Exception ex)
            {
                error = ex.Message + "_CapNhatLanGuiBang_TH";
            }
            return 0;

        }

        /// <summary>
        /// Updates only the reply status and the note, leaving the send status unchanged.
        /// LayVaCapNhatThongDiep uses it when the service returns an error.
        /// </summary>
        public static int CapNhatTrangThaiPhanHoi_ThongDiep(string sMaThongDiep, int iTrangThaiGui, string sThongBao, SqlConnection connection, ref string error)
        {

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                string sSQL = string.Format("UPDATE TRUYEN_NHAN_THONG_BAO_GUI set TRANG_THAI_PHAN_HOI={0}, THONG_BAO_PHAN_HOI=N'{1}' where MA_THONG_DIEP='{2}'", iTrangThaiGui, ChuanHoaSql(sThongBao), ChuanHoaSql(sMaThongDiep));
                SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sSQL);
                return 1;
            }
            catch (Exception ex)
            {
                error = ex.Message + "_CapNhatTrangThaiPhanHoi_ThongDiep";
            }
            return 0;

        }
        /// <summary>
        /// Marks the business rows of a sent package according to the message type. Returns 1, or 0
        /// with error set.
        /// </summary>
        public static int CapNhatGuiDuLieuNghiepVu(int LoaiThongDiep, List<clsChiTietThongDiep> DanhSachChiTiet, SqlConnection connection, ref string error)
        {
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                string sSql = "";
                string ID = "";
                for (int i = 0; i < DanhSachChiTiet.Count; i++) ID += DanhSachChiTiet[i].IDNghiepVu.ToString() + ",";
                // An empty list makes Substring throw, which returns 0.
                ID = ID.Substring(0, ID.Length - 1);
                // Declarations get TRANG_THAI_TRUYEN_NHAN 1, and invoices in error notices get
                // error-notice status 1 with a time. Any other type, including code-issued
                // invoices, 203 data and summary tables, sets the invoice send status to 1 with a
                // time.
                if (LoaiThongDiep == (int)EnumLoaiThongDiep.GuiToKhaiDangKy) sSql = string.Format("UPDATE DDKSD_VOI_CQTHUE set TRANG_THAI_TRUYEN_NHAN =1  where DDKSD_VOI_CQTHUEID in ({0})", ID);
                else if (LoaiThongDiep == (int)EnumLoaiThongDiep.ThongBaoSaiSot) sSql = string.Format("UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN_SAI_SOT =1,THOI_GIAN_TRUYEN_NHAN_SAI_SOT ='{1}' where DHOADONID in ({0})", ID, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                else sSql = string.Format("UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN =1,THOI_GIAN_TRUYEN_NHAN ='{1}' where DHOADONID in ({0})", ID, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                // The timestamp is the application clock, written as yyyy-MM-dd HH:mm:ss text into
                // the SQL.
                SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sSql);
            }
            catch (Exception ex)
            {
                error = ex.Message + "_CapNhatGuiDuLieuNghiepVu";
                return 0;
            }
            return 1;
        }
        #endregion
        #region Truyền thông điệp
        /// <summary>
        /// Certificate callback that accepts a server certificate only when the TLS check reported
        /// no policy errors.
        /// </summary>
        private static bool ValidateRemoteCertificate(object sender, X509Certificate cert, X509Chain chain, System.Net.Security.SslPolicyErrors error)
        {
            return error == System.Net.Security.SslPolicyErrors.None;
        }

        /// <summary>
        /// Sends one compressed package: the envelope header repeats the fields from objThongDiep,
        /// and the package bytes go in Data. Returns 1 on success, or -1 with error holding the
        /// service text or the exception message.
        /// </summary>
        public static int GuiThongDiep_Tvan( byte[] ThongDiep, string MaSoThue, clsThongTinThongDiep objThongDiep, ref string error)
        {
            try
            {
               Service service = new Service(sUrl);
                EnvelopeAuthorize sEnvelopeAuthorize = new EnvelopeAuthorize();
                sEnvelopeAuthorize.UserName = TVANT_Username;
                sEnvelopeAuthorize.Password = TVANT_Password;
                sEnvelopeAuthorize.UserNameNCC = NhaCungCap;
                sEnvelopeAuthorize.PasswordNCC = NhaCungCap_Pas;
                sEnvelopeAuthorize.AppSendCode = TenPhanMem;
                service.EnvelopeAuthorizeValue = sEnvelopeAuthorize;
                Envelope thongdiep = new Envelope();
                thongdiep.Info = new EnvelopeInfo();
                thongdiep.Info.MLTDiep = objThongDiep.MLTDiep;
                thongdiep.Info.MNGui = objThongDiep.MNGui;
                thongdiep.Info.MNNhan = objThongDiep.MNNhan;
                thongdiep.Info.MST = objThongDiep.MST;
                thongdiep.Info.MTDiep = objThongDiep.MTDiep;
                thongdiep.Info.MTDTChieu = objThongDiep.MTDTChieu;
                // Fixed protocol version, the same one DongGoiThongDiep writes into the XML
                // header.
                thongdiep.Info.PBan = "2.0.0";
                thongdiep.Info.SLuong = objThongDiep.SLuong;
                thongdiep.Data = ThongDiep;
                MsgResult Message = service.SendMessage(thongdiep);
                if (Message.Success) return 1;
                else
                {
                    error = "Lỗi gửi dữ liệu TVAN " + Message.MsgText;
                }
            }
            catch (Exception ex)
            {
                error = ex.Message + "_GuiThongDiep_Tvan";
            }
            return -1;
        }
        /// <summary>
        /// kiểm tra dữ liệu gửi hợp lệ trước khi gửi
        /// </summary>
        /// <param name="LoaiThongDiep"></param>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        /// <param name="DanhSachID"></param>
        /// <param name="error"></param>
        /// <param name="DanhSachLoi"></param>
        /// <returns></returns>
        public static int KiemTra_GuiDuLieu(EnumLoaiThongDiep LoaiThongDiep, string MaSoThue, SqlConnection connection, List<decimal> DanhSachID, ref string error, ref List<clsThongTinHoaDon> DanhSachLoi)
        {
            try
            {
                if (LoaiThongDiep == EnumLoaiThongDiep.ThongBaoSaiSot)
                {
                    if (connection.State != ConnectionState.Open)
                    {
                        connection.Open();
                    }

                    // Selects this seller's invoices already marked sent, optionally narrowed to
                    // the given ids.
                    string sJoin = string.Format(" Where BEN_BAN_MA_DV ='{0}' and  isnull(TRANG_THAI_TRUYEN_NHAN,0)=1 ", ChuanHoaSql(MaSoThue));
                    if (DanhSachID != null)
                    {
                        string sID = "";
                        for (int iC = 0; iC < DanhSachID.Count; iC++) sID += DanhSachID[iC].ToString() + ",";

                        sJoin += string.Format(" and hd.DHOADONID in ({0})", sID.Substring(0, sID.Length - 1));
                    }

                    string sSql = string.Format("SELECT DHOADONID FROM DHOADON hd {0} ", sJoin);
                    DataTable dt = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSql).Tables[0];
                   
                }
            }
            catch (Exception ex)
            {
                error = ex.Message + "_KiemTra_GuiDuLieu";
            }
            return 0;
        }
        #endregion
        #region Nhận thông điệp  

        /// <summary>
        /// lay danh sách thông điệp gửi
        /// </summary>
        /// <param name="LoaiThongDiep"></param>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        /// <param name="DanhSachID"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        public static List<string> LayDanhSachMaThongDiep(EnumLoaiThongDiep LoaiThongDiep, string MaSoThue, SqlConnection connection, List<decimal> DanhSachID, ref string error)
        {
            // Returns the codes of sent messages of one type that are still waiting for a final
            // reply, newest first. Returns null when none match or on error.
            string sSql = "";
            List<string> MaThongDiep = null;
            string sJoin = "";
            int iTrangThai = 9;
            // A reply status of 7 ends polling for summary tables and 203 data; other types wait
            // for 9. Only statuses above 0 and below this bound are selected. Example: a 200
            // message at 7 is still polled, but a 400 message at 7 is not.
            if (LoaiThongDiep == EnumLoaiThongDiep.BangDuLieuTongHop || LoaiThongDiep == EnumLoaiThongDiep.ChuyenDuLieuDHKhongMa) iTrangThai = 7;

            try
            {
                if (DanhSachID != null && DanhSachID.Count > 0)
                {
                    // sSql is reused here to collect the ids as a comma list.
                    for (int iC = 0; iC < DanhSachID.Count; iC++) sSql += DanhSachID[iC].ToString() + ",";
                    // With ids, the query takes messages whose detail rows hold one of the ids for
                    // this type and that were sent (send status 1 or above), with the reply status
                    // between 0 and the bound, exclusive at both ends. Without ids, the same
                    // status rules apply to all of this taxpayer's messages of the type.
                    sJoin = string.Format(" select MA_THONG_DIEP from TRUYEN_NHAN_THONG_BAO_GUI where TRUYEN_NHAN_THONG_BAO_GUIID in( SELECT  distinct TRUYEN_NHAN_THONG_BAO_GUIID from TRUYEN_NHAN_THONG_BAO_GUI_CHI_TIET where NGHIEP_VUID in ({0}) and MA_LOAI = {1}) and TRANG_THAI_GUI>=1 and TRANG_THAI_PHAN_HOI<{2} and TRANG_THAI_PHAN_HOI>0  order by THOI_GIAN_GUI desc", sSql.Substring(0, sSql.Length - 1), (int)LoaiThongDiep, iTrangThai);
                }
                else sJoin = string.Format(" select MA_THONG_DIEP from TRUYEN_NHAN_THONG_BAO_GUI where MA_LOAI = {0} and TRANG_THAI_GUI>=1 and  MA_DV='{1}' and TRANG_THAI_PHAN_HOI<{2} and TRANG_THAI_PHAN_HOI>0  order by THOI_GIAN_GUI desc", (int)LoaiThongDiep, ChuanHoaSql(MaSoThue), iTrangThai);

                if (connection.State != ConnectionState.Open) connection.Open();
                DataTable dt = SqlHelper.ExecuteDataset(connection, CommandType.Text, sJoin).Tables[0];
                if (dt.Rows.Count > 0)
                {
                    MaThongDiep = new List<string>();
                    int iL = 0;
                    for (int iC = 0; iC < dt.Rows.Count; iC++)
                    {
                        iL++;
                        MaThongDiep.Add(dt.Rows[iC]["MA_THONG_DIEP"].ToString());
                        // With ids, the loop stops after as many codes as there are ids; for
                        // example, two ids and five pending messages keep the two newest.
                        if (DanhSachID != null && iL >= DanhSachID.Count) break;
                    }
                }
                // Null means no rows matched and leaves error untouched; LayKetQuaThongDiep treats
                // that as nothing to poll.
                return MaThongDiep;
            }
            catch (Exception ex)
            {
                error = ex.Message + "_LayDanhSachMaThongDiep";
            }
            return null;
        }
        /// <summary>
        /// Kiểm tra logic gửi 
        /// </summary>
        /// <param name="LoaiThongDiep"></param>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        /// <param name="error"></param>
        public static bool TaoTransactionTruyenNhan(int LoaiThongDiep, string MaSoThue, SqlConnection connection, ref string error, string sNguoiXuLy = "")
        {
            try
            {
                // Database lock per taxpayer and message type. If the newest active lock row is
                // less than two minutes old, the call is refused with the holder's name; otherwise
                // a new active row is inserted. Older active rows are not closed here;
                // DongTransactionTruyenNhan closes all of them.
                if (_KhongSDTransaction == 1) return true;
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                // Only the newest active row of this taxpayer and type is read; its NGAY_XU_LY
                // decides.
                string sSQL = string.Format("SELECT top 1* FROM TRUYEN_NHAN_TRANSACTION WHERE MA_DV ='{0}' and MA_LOAI_THONG_DIEP={1} and TRANG_THAI=1 order by NGAY_XU_LY desc", ChuanHoaSql(MaSoThue), LoaiThongDiep);
                DataTable dt = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSQL).Tables[0];
                if (dt.Rows.Count > 0)
                {
                     DateTime t1 = DateTime.Now;
                    DateTime t2 = Convert.ToDateTime(dt.Rows[0]["NGAY_XU_LY"]);
                    // Example: a lock taken at 10:00:00 refuses a call at 10:01:30 (1.5 minutes)
                    // but allows one at 10:02:30. A run that ends without releasing its lock
                    // therefore blocks others for at most two minutes.
                    if ((t1 - t2).TotalMinutes< 2)
                    {
                        error = "Tài khoản " + dt.Rows[0]["NGUOI_XU_LY"].ToString() + " đang thực hiện đồng bộ thông báo lên thuế. Bạn cần đợi đến phiên đồng bộ!";
                        return false;
                    }
                }
                // Empty-schema query used to add and save the new lock row with status 1.
                sSQL = string.Format("SELECT * FROM TRUYEN_NHAN_TRANSACTION WHERE 1=0");
                DataSet ds = SqlHelper.ExecuteDataset(connection, sSQL, "TRUYEN_NHAN_TRANSACTION");
                DataRow dr = ds.Tables[0].Rows.Add();
                dr["MA_DV"] = MaSoThue;
                dr["MA_LOAI_THONG_DIEP"] = LoaiThongDiep;
                dr["NGUOI_XU_LY"] = sNguoiXuLy;
                dr["NGAY_XU_LY"] = DateTime.Now;
                dr["TRANG_THAI"] = 1;
                SqlHelper.UpdateDataSet(sSQL, ds, connection);
                return true;
            }
            catch (Exception ex)
            {
                error = ex.Message + "_TaoTransactionTruyenNhan";
            }
            return false;
        }
        /// <summary>
        /// Đóng transaction truyền nhận
        /// </summary>
        /// <param name="LoaiThongDiep"></param>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        public static bool DongTransactionTruyenNhan(int LoaiThongDiep, string MaSoThue, SqlConnection connection, ref string error)
        {
            try
            {
                // Sets every active lock row of this taxpayer and type to 0. It does not check the
                // bypass flag, so it also runs when no lock was taken. Returns false with error
                // set on an exception.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                string sSQL = string.Format("Update TRUYEN_NHAN_TRANSACTION set TRANG_THAI =0 WHERE MA_DV ='{0}' and MA_LOAI_THONG_DIEP={1} and TRANG_THAI=1", ChuanHoaSql(MaSoThue), LoaiThongDiep);
                SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sSQL);
                return true;
            }
            catch (Exception ex)
            {
                error = ex.Message + "_DongTransactionTruyenNhan";
            }
            return false;
        }
        public static int LayKetQuaThongDiep(EnumLoaiThongDiep LoaiThongDiep, string MaSoThue, SqlConnection connection, clsNhanThongDiepInput NhanTDInput, ref clsNhanThongDiepOutput NhanTDOutput)
        {
            // Polls replies for one message type and updates the database. Returns the status from
            // the last message processed, 1 when nothing is pending, or 0 with NhanTDOutput.error
            // set. NhanTDOutput is replaced first.
            NhanTDOutput = new clsNhanThongDiepOutput();
            string error = NhanTDOutput.error;
            int iTrangThaiVan = 0;
            try
            {
                // đọc cấu hình tvan và đọc cấu hình barqrcode
                if (NhanTDInput != null && !string.IsNullOrEmpty(NhanTDInput.UrlTVAN)) sUrl = NhanTDInput.UrlTVAN;
                // Non-empty input values replace the static URL and credentials, as in
                // GuiThongDiep, before the taxpayer's config is read.
                if (NhanTDInput != null && !string.IsNullOrEmpty(NhanTDInput.PasswordTVAN)) TVANT_Password = NhanTDInput.PasswordTVAN;
                if (NhanTDInput != null && !string.IsNullOrEmpty(NhanTDInput.UsernameTVAN)) TVANT_Username = NhanTDInput.UsernameTVAN;
                LayCauHinh_TVAN(MaSoThue, connection);
                // These are checked after the config read, so a failure means neither the input
                // nor the config supplied the value.
                if (string.IsNullOrEmpty(sUrl))
                {
                    NhanTDOutput.error = "Bạn phải nhập địa chỉ lấy phản hồi eTVAN";
                    return 0;
                }
                if (string.IsNullOrEmpty(TVANT_Username))
                {
                    NhanTDOutput.error = "Bạn phải nhập tên đăng nhập lấy phản hồi eTVAN";
                    return 0;
                }
                if (string.IsNullOrEmpty(TVANT_Password))
                {
                    NhanTDOutput.error = "Bạn phải nhập mật lấy phản hồi eTVAN";
                    return 0;
                }
                List<string> MaThongDiep = new List<string>();
                // A null input is replaced so that the property reads below work.
                if (NhanTDInput == null) NhanTDInput = new clsNhanThongDiepInput();
                // A caller-supplied list of codes is used as given, without the pending filter;
                // LayVaCapNhatThongDiep still skips messages that are already final.
                if (NhanTDInput.ListMaThongDiep != null) MaThongDiep = NhanTDInput.ListMaThongDiep;
                else MaThongDiep = LayDanhSachMaThongDiep(LoaiThongDiep, MaSoThue, connection, NhanTDInput.DanhSachID, ref error);
                // A null list without an error only means nothing is pending, so 1 is returned.
                if (MaThongDiep == null)
                {
                    NhanTDOutput.error = error;
                    if (String.IsNullOrEmpty(NhanTDOutput.error)) return 1;
                    return 0;
                }
                for (int iC = 0; iC < MaThongDiep.Count; iC++)
                {
                    // No ids are passed, so the business ids are looked up per message. error is
                    // shared across messages, so it ends up holding the last text written.
                    iTrangThaiVan = LayVaCapNhatThongDiep(LoaiThongDiep, MaSoThue, connection, MaThongDiep[iC], NhanTDInput.PhienBanXML, ref error, ref NhanTDOutput, null);
                    // Status 7 or above from a summary table response marks the table received,
                    // and the returned value is then reduced to 1. Without ids, the table is this
                    // taxpayer's whose period holds the invoices of the answered message.
                    if (LoaiThongDiep == EnumLoaiThongDiep.BangDuLieuTongHop && iTrangThaiVan >= 7)
                    {
                        string sSql = "";
                        // With ids, only DanhSachID[0] is marked; the two parameters serve the
                        // form without ids.
                        if (NhanTDInput.DanhSachID != null) sSql = string.Format("UPDATE TRUYEN_NHAN_BANG_TONG_HOP set TRANG_THAI_TRUYEN_NHAN =7 where TRUYEN_NHAN_BANG_TONG_HOPID in({0})", NhanTDInput.DanhSachID[0]);
                        else sSql = "UPDATE TRUYEN_NHAN_BANG_TONG_HOP set TRANG_THAI_TRUYEN_NHAN =7 where TRANG_THAI_XAC_NHAN_GUI=1 and MA_DV=@MST and exists(select 1 from DHOADON hd inner join TRUYEN_NHAN_THONG_BAO_GUI_CHI_TIET ct on ct.NGHIEP_VUID=hd.DHOADONID inner join TRUYEN_NHAN_THONG_BAO_GUI g on g.TRUYEN_NHAN_THONG_BAO_GUIID=ct.TRUYEN_NHAN_THONG_BAO_GUIID where g.MA_THONG_DIEP=@MaThongDiep and hd.NGAY_HOA_DON>=TRUYEN_NHAN_BANG_TONG_HOP.TU_NGAY and hd.NGAY_HOA_DON<=TRUYEN_NHAN_BANG_TONG_HOP.DEN_NGAY)";
                        SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sSql, new SqlParameter("@MST", MaSoThue), new SqlParameter("@MaThongDiep", MaThongDiep[iC]));
                        iTrangThaiVan = 1;
                    }
                    // For error notices, a reply of 7 or 9 is written to the combined notice row,
                    // found through the detail entry with GUID 350. Per-invoice notices have no
                    // such entry, so nothing is written for them.
                    if(LoaiThongDiep == EnumLoaiThongDiep.ThongBaoSaiSot && iTrangThaiVan >= 7)
                    {
                        string sJoin = "";
                        sJoin = string.Format("select NGHIEP_VUID from TRUYEN_NHAN_THONG_BAO_GUI_CHI_TIET where TRUYEN_NHAN_THONG_BAO_GUIID in (select TRUYEN_NHAN_THONG_BAO_GUIID from TRUYEN_NHAN_THONG_BAO_GUI where MA_THONG_DIEP ='{0}') and NGHIEP_VU_GUID='350'", ChuanHoaSql(MaThongDiep[iC]));
                        DataSet dsTD =SqlHelper.ExecuteDataset(connection, CommandType.Text, sJoin);
                        if (dsTD.Tables[0].Rows.Count >0)
                        {
                            // The notice row takes the reply status itself, 7 or 9.
                            sJoin = string.Format("update DTHONG_BAO_SAI_SOT set TRANG_THAI_TRUYEN_NHAN ={0} where DTHONG_BAO_SAI_SOTID ={1}", iTrangThaiVan,dsTD.Tables[0].Rows[0]["NGHIEP_VUID"].ToString());
                            SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sJoin);
                        }    
                    }    
                }
                // The follow-up hook runs once, after the loop, with the invoice ids that 202
                // replies accepted across all messages. It runs only when both the global setting
                // and the taxpayer's own setting are on. Its error stays in sError and does not
                // reach the output.
                if (LoaiThongDiep == EnumLoaiThongDiep.GuiHoaDonCapMa && XuLySauCapMa > 0)
                {
                    string sError = "";
                    if ( KiemTra_CauHinh_XuLy(EnumLoai_CauHinh.XuLySauCapMa, MaSoThue,ref sError)>0)
                    {
                        EventChangeAfter_GetMCQT(MaSoThue, NhanTDOutput.DanhSachIDThanhCong, connection, ref sError);
                    }
                }    
                // error holds the last text any step wrote, even when processing otherwise went
                // through.
                NhanTDOutput.error = error;
            }
            catch (Exception ex)
            {
                NhanTDOutput.error = ex.Message + "_LayKetQuaThongDiep";
                return 0;
            }
            // When the code list is empty, this stays 0.
            return iTrangThaiVan;
        }
        /// <summary>
        /// lấy và cập nhật trạng thái thông điệp
        /// </summary>
        /// <param name="LoaiThongDiep"></param>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        /// <param name="sMaThongDiep"></param>
        /// <param name="iPhienBan"></param>
        /// <param name="sError"></param>
        /// <param name="TDNhanOut"></param>
        /// <param name="DSNghiepVuID"></param>
        /// <returns></returns>
        private static int LayVaCapNhatThongDiep(EnumLoaiThongDiep LoaiThongDiep, string MaSoThue, SqlConnection connection, string sMaThongDiep, int iPhienBan, ref string sError, ref clsNhanThongDiepOutput TDNhanOut, List<decimal> DSNghiepVuID = null)
        {
            // Processes the reply to one message. It skips messages that are already final,
            // fetches the reply and checks that it refers to this message. Then, in one
            // transaction, it records the reply content and status and updates declaration,
            // invoice or notice rows. Returns 1 by default; 7 for error notices and accepted
            // summary tables at the 204 stage; 9 after a 301 reply; 0 for a rejected summary table
            // or on errors; and the fetch result when the service fails.
            int iTrangThai = 1;
            try
            {
                // A message code not found for this taxpayer makes Rows[0] throw, and the outer
                // catch returns 0.
                string sSql = string.Format("SELECT TRANG_THAI_PHAN_HOI FROM TRUYEN_NHAN_THONG_BAO_GUI where MA_DV='{0}' and MA_THONG_DIEP='{1}'", ChuanHoaSql(MaSoThue), ChuanHoaSql(sMaThongDiep));
                DataSet dsTD = SqlHelper.ExecuteDataset(connection, sSql, "TRUYEN_NHAN_THONG_BAO_GUI");
                int iTTThongDiep = Common.CheckNullInt(dsTD.Tables[0].Rows[0]["TRANG_THAI_PHAN_HOI"]);
                // Final replies are not fetched again: summary tables and 203 data stop at 7,
                // other types at 9. Example: a 200 message at 7 goes on to fetch, while one at 9
                // returns 1.
                if (iTTThongDiep >= 7)
                {
                    if (LoaiThongDiep == EnumLoaiThongDiep.BangDuLieuTongHop || LoaiThongDiep == EnumLoaiThongDiep.ChuyenDuLieuDHKhongMa || iTTThongDiep >= 9) return 1;
                }
                clsDanhSachThongDiepTraVe objNoiDung = new clsDanhSachThongDiepTraVe();
                int TrangThaiVAN = iTTThongDiep;
                // TrangThaiVAN starts at the stored status, so only a service error replaces it.
                int iSt = LayPhanHoiTVAN(LoaiThongDiep, MaSoThue, sMaThongDiep, ref sError, ref objNoiDung, ref TrangThaiVAN);
                // On a service error, the mapped service code goes into the response status. A
                // request that throws keeps the current status, so the message is polled again.
                if (iSt <= 0)
                {
                    CapNhatTrangThaiPhanHoi_ThongDiep(sMaThongDiep, TrangThaiVAN, sError, connection, ref sError);
                    return iSt;
                }
                // The first reply after sorting must refer to this message. If the reply could not
                // be parsed, objNoiDung is null here and the exception path returns 0.
                if (sMaThongDiep != objNoiDung.ThongDiep[0].MTDTChieu)
                {
                    sError = "Mã thông điệp tham chiếu khác mã thông điệp gửi";
                    return 0;
                }
                // The ids come from the detail rows saved when the message was sent, filtered by
                // type.
                if (DSNghiepVuID == null) DSNghiepVuID = LayDanhSachIDNghiepVu(LoaiThongDiep, MaSoThue, connection, sMaThongDiep);
                string IDPhanHoi = "";
                string sUpdate = "";
                for (int iC = 0; iC < DSNghiepVuID.Count; iC++) IDPhanHoi += DSNghiepVuID[iC].ToString() + ",";
                // A message with no detail rows leaves an empty list, and Substring throws into
                // the outer catch.
                IDPhanHoi = IDPhanHoi.Substring(0, IDPhanHoi.Length - 1);
                int TrangThaiLoi = 0;
                string sThongBao = "";
                string sLenhSql = "";
                string sGiaiTrinhHDiDK = "";
                List<clsThongTinHoaDon> DanhSachhHDOut = new List<clsThongTinHoaDon>();
                // sSoTB and sNgayTB hold the notice number and date from a 301 reply, used by the
                // final error-notice update. dtTB starts at the current time and takes each
                // reply's receive time.
                string sSoTB = "";
                string sNgayTB = "";
                DateTime dtTB = DateTime.Now;
                // All writes for this reply share one transaction. Any exception, or a failed bar
                // or QR image, rolls all of them back and leaves the stored status as it was.
                using (SqlTransaction tran = connection.BeginTransaction(IsolationLevel.RepeatableRead, "TRAN_LAY_KQ_TD"))
                {
                    try
                    {
                        sSql = string.Format("SELECT * FROM TRUYEN_NHAN_THONG_BAO_GUI where MA_DV='{0}' and MA_THONG_DIEP='{1}'", ChuanHoaSql(MaSoThue), ChuanHoaSql(sMaThongDiep));
                        // The message's header row, loaded inside the transaction and saved after
                        // the loop with the final status and note.
                        DataSet dsTDNhan = SqlHelper.ExecuteDataset(tran, sSql, "TRUYEN_NHAN_THONG_BAO_GUI");
                        for (int i = 0; i < objNoiDung.ThongDiep.Count; i++)
                        {
                            // At most 11 replies are handled: indexes 0 to 10 run, and 11 breaks.
                            if (i > 10) break;
                            // Cuts the XML from <TDiep> to the end of </TDiep> (8 characters).
                            // Both searches compare by culture, where the BOM is ignorable, so they
                            // find each tag with or without a BOM before it and give the position
                            // of its '<'; a leading BOM, which LoadXml refuses, is left out. If
                            // either tag is missing, Substring throws.
                            int iPos = objNoiDung.ThongDiep[i].XmlData.IndexOf("\uFEFF<TDiep>");
                            int iPos1 = objNoiDung.ThongDiep[i].XmlData.LastIndexOf("\uFEFF</TDiep>");
                            objNoiDung.ThongDiep[i].XmlData = objNoiDung.ThongDiep[i].XmlData.Substring(iPos, iPos1 - iPos + 8);
                            // Each reply's receive time overwrites dtTB, so later updates use the
                            // time of the last reply handled.
                            dtTB = objNoiDung.ThongDiep[i].NgayNhan;
                            // xử lý nội dung trả về
                            XmlDocument doc = new XmlDocument();
                            doc.LoadXml(objNoiDung.ThongDiep[i].XmlData);
                            // Format error reported by the service: status -3 and its description
                            // go to the declaration, error-notice or invoice columns, depending on
                            // the message type.
                            if (objNoiDung.ThongDiep[i].MLTDiep == -1)// Thông báo có lỗi về định dạng thông điệp
                            {
                                TrangThaiLoi = -3;// Thông báo có lỗi về định dạng thông điệp
                                dsTDNhan.Tables[0].Rows[0]["THOI_GIAN_PH_TVAN_NV"] = dtTB;
                                dsTDNhan.Tables[0].Rows[0]["NOI_DUNG_PH_TVAN"] = clsLZ4.NenDuLieu(System.Text.Encoding.UTF8.GetBytes(objNoiDung.ThongDiep[i].XmlData));
                                // A missing TDiep/DLieu/MTa node throws and rolls the transaction
                                // back.
                                sThongBao = doc.SelectSingleNode("TDiep/DLieu/MTa").InnerText;
                                if (LoaiThongDiep == EnumLoaiThongDiep.GuiToKhaiDangKy) sUpdate = string.Format("UPDATE DDKSD_VOI_CQTHUE set TRANG_THAI_TRUYEN_NHAN ={0} ,THONG_BAO_TRUYEN_NHAN=N'{1}' where DDKSD_VOI_CQTHUEID in ({2})", TrangThaiLoi, ChuanHoaSql(sThongBao), IDPhanHoi);
                                else if (LoaiThongDiep == EnumLoaiThongDiep.ThongBaoSaiSot) sUpdate = string.Format("UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN_SAI_SOT ={0} ,THONG_BAO_TRUYEN_NHAN_SAI_SOT=N'{1}',THOI_GIAN_TRUYEN_NHAN_SAI_SOT ='{2}' where DHOADONID in ({3})", TrangThaiLoi, ChuanHoaSql(sThongBao), dtTB.ToString("yyyy-MM-dd HH:mm:ss"), IDPhanHoi);
                                else sUpdate = string.Format("UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN ={0} ,THONG_BAO_TRUYEN_NHAN=N'{1}',THOI_GIAN_TRUYEN_NHAN ='{2}' where DHOADONID in ({3})", TrangThaiLoi, ChuanHoaSql(sThongBao), dtTB.ToString("yyyy-MM-dd HH:mm:ss"), IDPhanHoi);
                                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sUpdate);
                            }
                            else if (objNoiDung.ThongDiep[i].MLTDiep == 999) //thông điệp hệ thống
                            { 
                                // System message: status 5, unless TTTNhan is 1. That is the
                                // rejection case, which gives -5 and collects the reasons into the
                                // output error list.
                                TrangThaiLoi = 5;
                                dsTDNhan.Tables[0].Rows[0]["THOI_GIAN_PH_THUE_KT"] = objNoiDung.ThongDiep[i].NgayNhan;
                                dsTDNhan.Tables[0].Rows[0]["NOI_DUNG_PH_THUE_KT"] = clsLZ4.NenDuLieu(System.Text.Encoding.UTF8.GetBytes(objNoiDung.ThongDiep[i].XmlData));
                                XmlNode nodeText2 = doc.SelectSingleNode("TDiep/DLieu/TBao/TTTNhan");
                                // A missing TTTNhan node throws and rolls everything back.
                                if (Common.CheckNullInt(nodeText2.InnerText) == 1)// Từ chối tiếp nhận
                                {
                                    TrangThaiLoi = -5;// Thông báo có lỗi về định dạng thông điệp
                                    if(doc.SelectSingleNode("TDiep/DLieu/TBao/DSLDo")==null) sThongBao = "Lỗi không có lý do phản hồi từ cơ quan thuế";
                                    else
                                    {
                                        if (TDNhanOut.DanhSachLoi == null) TDNhanOut.DanhSachLoi = new List<clsThongTinLoi>();
                                        clsThongTinLoi objLoi = new clsThongTinLoi();
                                        objLoi.MaThongDiep = sMaThongDiep;
                                        objLoi.Chitiet = new List<clsChiTietLoi>();
                                        foreach (XmlNode node in doc.SelectSingleNode("TDiep/DLieu/TBao/DSLDo").ChildNodes)
                                        {
                                            clsChiTietLoi objCTLoi = new clsChiTietLoi();
                                            objCTLoi.MaLoi = node.SelectSingleNode("MLoi").InnerText;
                                            objCTLoi.MoTa = node.SelectSingleNode("MTa").InnerText;
                                            objLoi.Chitiet.Add(objCTLoi);
                                            // Reason texts are joined as "text-"; for example,
                                            // reasons A and B give "A-B-". sThongBao is not reset
                                            // between replies, so texts from earlier replies stay
                                            // in front.
                                            sThongBao += objCTLoi.MoTa + "-";
                                        }
                                        TDNhanOut.DanhSachLoi.Add(objLoi);
                                    }    
                                    
                                    // The rejection text and -5 go to the same columns as in the
                                    // format-error branch.
                                    if (LoaiThongDiep == EnumLoaiThongDiep.GuiToKhaiDangKy) sUpdate = string.Format("UPDATE DDKSD_VOI_CQTHUE set TRANG_THAI_TRUYEN_NHAN ={0} ,THONG_BAO_TRUYEN_NHAN=N'{1}' where DDKSD_VOI_CQTHUEID in ({2})", TrangThaiLoi, ChuanHoaSql(sThongBao), IDPhanHoi);
                                    else if (LoaiThongDiep == EnumLoaiThongDiep.ThongBaoSaiSot) sUpdate = string.Format("UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN_SAI_SOT ={0} ,THONG_BAO_TRUYEN_NHAN_SAI_SOT=N'{1}',THOI_GIAN_TRUYEN_NHAN_SAI_SOT ='{2}' where DHOADONID in ({3})", TrangThaiLoi, ChuanHoaSql(sThongBao), dtTB.ToString("yyyy-MM-dd HH:mm:ss"), IDPhanHoi);
                                    else sUpdate = string.Format("UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN ={0} ,THONG_BAO_TRUYEN_NHAN=N'{1}',THOI_GIAN_TRUYEN_NHAN ='{2}' where DHOADONID in ({3})", TrangThaiLoi, ChuanHoaSql(sThongBao), dtTB.ToString("yyyy-MM-dd HH:mm:ss"), IDPhanHoi);
                                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sUpdate);
                                }
                            }
                            else if (objNoiDung.ThongDiep[i].MLTDiep == 102)
                            {
                                // Reception notice for a registration declaration: 7 goes on the
                                // declaration row, along with the notice XML, number and date.
                                // THop values 1 and 3 keep 7; any other value gives -7 and the
                                // reasons from DSLDKCNhan.
                                TrangThaiLoi = 7;
                                dsTDNhan.Tables[0].Rows[0]["THOI_GIAN_PH_THUE_TIEP_NHAN"] = dtTB;
                                dsTDNhan.Tables[0].Rows[0]["NOI_DUNG_PH_THUE_TIEP_NHAN"] = clsLZ4.NenDuLieu(System.Text.Encoding.UTF8.GetBytes(objNoiDung.ThongDiep[i].XmlData));
                                sUpdate = string.Format("SELECT * FROM DDKSD_VOI_CQTHUE where DDKSD_VOI_CQTHUEID in( {0}) and MA_DV='{1}'", IDPhanHoi, ChuanHoaSql(MaSoThue));
                                DataSet dsHoaDon = SqlHelper.ExecuteDataset(tran, sUpdate, "DDKSD_VOI_CQTHUE");
                                XmlNode nodeText = doc.SelectSingleNode("TDiep/DLieu/TBao");
                                dsHoaDon.Tables[0].Rows[0]["NOI_DUNG_XML_THUE_TIEP_NHAN"] = nodeText.OuterXml;
                                dsHoaDon.Tables[0].Rows[0]["SO_THONG_BAO_THUE_TIEP_NHAN"] = nodeText.SelectSingleNode("DLTBao/So").InnerText;
                                dsHoaDon.Tables[0].Rows[0]["NGAY_THONG_BAO_THUE_TIEP_NHAN"] = Convert.ToDateTime(nodeText.SelectSingleNode("DLTBao/NTBao").InnerText);
                                string sNodeTrangThaiTN = nodeText.SelectSingleNode("DLTBao/THop").InnerText;
                                dsHoaDon.Tables[0].Rows[0]["TRANG_THAI_TRUYEN_NHAN"] = TrangThaiLoi;
                                if (sNodeTrangThaiTN != "1" && sNodeTrangThaiTN != "3")
                                {
                                    TrangThaiLoi = -7;
                                    dsHoaDon.Tables[0].Rows[0]["TRANG_THAI_TRUYEN_NHAN"] = TrangThaiLoi;
                                    if (TDNhanOut.DanhSachLoi == null) TDNhanOut.DanhSachLoi = new List<clsThongTinLoi>();
                                    clsThongTinLoi objLoi = new clsThongTinLoi();
                                    objLoi.MaThongDiep = sMaThongDiep;
                                    objLoi.Chitiet = new List<clsChiTietLoi>();
                                    // A rejection without DSLDKCNhan throws and rolls back.
                                    foreach (XmlNode node in nodeText.SelectSingleNode("DLTBao/DSLDKCNhan").ChildNodes)
                                    {
                                        clsChiTietLoi objCTLoi = new clsChiTietLoi();
                                        objCTLoi.MaLoi = node.SelectSingleNode("MLoi").InnerText;
                                        objCTLoi.MoTa = node.SelectSingleNode("MTa").InnerText;
                                        objLoi.Chitiet.Add(objCTLoi);
                                        sThongBao += objCTLoi.MoTa + "-";
                                    }
                                    TDNhanOut.DanhSachLoi.Add(objLoi);
                                    dsHoaDon.Tables[0].Rows[0]["THONG_BAO_TRUYEN_NHAN"] = sThongBao;
                                }
                                // Only the first declaration row is changed; any other rows
                                // selected by the ids are saved unchanged.
                                SqlHelper.UpdateDataSet(sUpdate, "DDKSD_VOI_CQTHUE", dsHoaDon, tran);
                            }
                            else if (objNoiDung.ThongDiep[i].MLTDiep == 204)
                            {
                                // Thang bo phan hoi hoa don
                                TrangThaiLoi = 7;
                                // Technical check reply: 7, unless a rejection applies. The
                                // exclusion list is reset here, so when a reply holds several 204
                                // messages, only the last one's exclusions reach the final update.
                                sLenhSql = "";
                                sGiaiTrinhHDiDK = "";
                                dsTDNhan.Tables[0].Rows[0]["THOI_GIAN_PH_THUE_TIEP_NHAN"] = objNoiDung.ThongDiep[i].NgayNhan;
                                dsTDNhan.Tables[0].Rows[0]["NOI_DUNG_PH_THUE_TIEP_NHAN"] = clsLZ4.NenDuLieu(System.Text.Encoding.UTF8.GetBytes(objNoiDung.ThongDiep[i].XmlData));
                                XmlNode nodeText = doc.SelectSingleNode("TDiep/DLieu/TBao");
                                // LTBao picks the case: 1 rejects a code-issued invoice, 3 lists
                                // faulty invoices for error notices and 203 data, and 4 rejects a
                                // summary table.
                                int iLoaibaoLoi = Common.CheckNullInt(nodeText.SelectSingleNode("DLTBao/LTBao").InnerText);
                                if ( LoaiThongDiep == EnumLoaiThongDiep.GuiHoaDonCapMa)
                                {
                                    if (iLoaibaoLoi == 1)  // hóa đơn không đủ điễu kiện cấp mã
                                    {
                                        // Code-issued invoice rejected: the reasons, with their
                                        // handling hints, go into the output list and the note. A
                                        // copy of the invoice goes into DHOADON_CAPMA_LOI, and the
                                        // invoice gets -7. No final update follows for this type.
                                        TrangThaiLoi = -7;
                                        if (TDNhanOut.DanhSachLoi == null) TDNhanOut.DanhSachLoi = new List<clsThongTinLoi>();
                                        clsThongTinLoi objLoi = new clsThongTinLoi();
                                        objLoi.MaThongDiep = sMaThongDiep;
                                        objLoi.Chitiet = new List<clsChiTietLoi>();
                                        foreach (XmlNode node in nodeText.SelectSingleNode("DLTBao/LCMa/DSLDo").ChildNodes)
                                        {
                                            clsChiTietLoi objCTLoi = new clsChiTietLoi();
                                            objCTLoi.MaLoi = node.SelectSingleNode("MLoi").InnerText;
                                            objCTLoi.MoTa = node.SelectSingleNode("MTLoi").InnerText;
                                            objCTLoi.HDXLy = node.SelectSingleNode("HDXLy") != null ? node.SelectSingleNode("HDXLy").InnerText : "";
                                            objLoi.Chitiet.Add(objCTLoi);
                                            sThongBao += objCTLoi.MoTa + "-" + objCTLoi.HDXLy;
                                        }
                                        TDNhanOut.DanhSachLoi.Add(objLoi);
                                        // Both statements run as one batch inside the transaction.
                                        // The error copy gets the server time, while the invoice
                                        // gets the reply time.
                                        sLenhSql = string.Format(" insert into DHOADON_CAPMA_LOI(DHOADONID,MAU_SO,KY_HIEU,BEN_BAN_MA_DV,SO_HOA_DON, NGAY_HOA_DON,NGAY_LOI,TRANG_THAI_TRUYEN_NHAN)\r\n                                             select DHOADONID,MAU_SO,KY_HIEU,BEN_BAN_MA_DV,SO_HOA_DON, NGAY_HOA_DON, getdate(),-7 from DHOADON where  DHOADONID in ({2}); UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN =-7,THONG_BAO_TRUYEN_NHAN=N'{0}',THOI_GIAN_TRUYEN_NHAN ='{1}' where DHOADONID in ({2}) ", ChuanHoaSql(sThongBao), dtTB.ToString("yyyy-MM-dd HH:mm:ss"), IDPhanHoi);
                                        SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sLenhSql);
                                    }
                                 }
                                else if ( LoaiThongDiep == EnumLoaiThongDiep.ThongBaoSaiSot)
                                {

                                    // For error notices the method returns 7 whatever LTBao says,
                                    // so LayKetQuaThongDiep writes 7 to a combined notice.
                                    iTrangThai = 7;
                                    if (iLoaibaoLoi == 3) // báo lỗi sản phẩm hóa đơn
                                    {
                                        foreach (XmlNode node in nodeText.SelectSingleNode("DLTBao/LHDKMa/DSHDon").ChildNodes)
                                        {
                                            string sLoi = "";
                                            foreach (XmlNode node1 in node.SelectSingleNode("DSLDo").ChildNodes)
                                            {
                                                sLoi += node1.SelectSingleNode("MTLoi").InnerText + "-" + (node1.SelectSingleNode("HDXLy") != null ? node1.SelectSingleNode("HDXLy").InnerText : "");
                                            }
                                            // Each listed invoice gets only its own reasons, as
                                            // "text-hint" pairs with no separator between the
                                            // pairs.
                                            sThongBao = sLoi;
                                            // Rejected invoices are matched by seller, form number,
                                            // symbol and invoice number, not by id. Only the first
                                            // match is updated.
                                            string sTaiHoaDon = string.Format(" SELECT DHOADONID from DHOADON WHERE  MAU_SO='{0}' AND KY_HIEU='{1}' AND SO_HOA_DON='{2}' AND BEN_BAN_MA_DV=@MST", ChuanHoaSql(node.SelectSingleNode("KHMSHDon").InnerText), ChuanHoaSql(node.SelectSingleNode("KHHDon").InnerText), ChuanHoaSql(node.SelectSingleNode("SHDon").InnerText));
                                            // The lookup runs inside the transaction, with the
                                            // taxpayer as a parameter. An invoice that is not
                                            // found is skipped and gets the status from the final
                                            // update.
                                            DataTable dtID = SqlHelper.ExecuteDataset(tran, CommandType.Text, sTaiHoaDon, new SqlParameter("@MST", MaSoThue)).Tables[0];
                                            if (dtID.Rows.Count > 0)
                                            {
                                                // Matched ids are collected here with a trailing
                                                // comma. The final update leaves them out, so they
                                                // keep -7.
                                                sGiaiTrinhHDiDK += dtID.Rows[0]["DHOADONID"].ToString()+",";
                                                sLenhSql = string.Format("UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN_SAI_SOT =-7 ,THONG_BAO_TRUYEN_NHAN_SAI_SOT=N'{0}',THOI_GIAN_TRUYEN_NHAN_SAI_SOT ='{1}', SO_THONG_BAO_TRUYEN_NHAN_SAI_SOT='{2}',NGAY_THONG_BAO_TRUYEN_NHAN_SAI_SOT='{3}' where DHOADONID in ({4})", ChuanHoaSql(sThongBao), dtTB.ToString("yyyy-MM-dd HH:mm:ss"), ChuanHoaSql(sSoTB), ChuanHoaSql(sNgayTB), dtID.Rows[0]["DHOADONID"].ToString());
                                                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sLenhSql);
                                            }                               
                                        }
                                    }
                                } 
                                else if (LoaiThongDiep == EnumLoaiThongDiep.ChuyenDuLieuDHKhongMa)
                                {
                                    // 203 data: invoices named in an LTBao 3 reply get -7 with
                                    // their reasons, and the rest get 7 in the final update.
                                    // Example: ids 1, 2 and 3 with invoice 2 listed leave invoice
                                    // 2 at -7 and invoices 1 and 3 at 7.
                                    TrangThaiLoi = 7;
                                    if (iLoaibaoLoi == 3) // báo lỗi sản phẩm hóa đơn
                                    {
                                        foreach (XmlNode node in nodeText.SelectSingleNode("DLTBao/LHDKMa/DSHDon").ChildNodes)
                                        {
                                            string sLoi = "";
                                            foreach (XmlNode node1 in node.SelectSingleNode("DSLDo").ChildNodes)
                                            {
                                                sLoi += node1.SelectSingleNode("MTLoi").InnerText + "-" + (node1.SelectSingleNode("HDXLy") ==null? "":node1.SelectSingleNode("HDXLy").InnerText);
                                            }
                                            sThongBao = sLoi;
                                            // A listed entry without KHMSHDon carries no invoice
                                            // identity, so all invoices of the message get -7 and
                                            // the status becomes -7.
                                            if (node.SelectSingleNode("KHMSHDon") != null)
                                            {
                                                string sTaiHoaDon = string.Format(" SELECT DHOADONID from DHOADON WHERE  MAU_SO='{0}' AND KY_HIEU='{1}' AND SO_HOA_DON='{2}' AND BEN_BAN_MA_DV=@MST", ChuanHoaSql(node.SelectSingleNode("KHMSHDon").InnerText), ChuanHoaSql(node.SelectSingleNode("KHHDon").InnerText), ChuanHoaSql(node.SelectSingleNode("SHDon").InnerText));

                                                DataTable dtID = SqlHelper.ExecuteDataset(tran, CommandType.Text, sTaiHoaDon, new SqlParameter("@MST", MaSoThue)).Tables[0];
                                                if (dtID.Rows.Count > 0)
                                                {
                                                    sGiaiTrinhHDiDK += dtID.Rows[0]["DHOADONID"].ToString() + ",";
                                                    sLenhSql = string.Format("UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN =-7 ,THONG_BAO_TRUYEN_NHAN=N'{0}',THOI_GIAN_TRUYEN_NHAN ='{1}' where DHOADONID in ({2})", ChuanHoaSql(sThongBao), dtTB.ToString("yyyy-MM-dd HH:mm:ss"), dtID.Rows[0]["DHOADONID"].ToString());
                                                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sLenhSql);
                                                }
                                            }
                                            else
                                            {
                                                // Trường hợp CQT không trả về thông tin hóa đơn (Lỗi đăng ký)
                                                TrangThaiLoi = -7;
                                                sLenhSql = string.Format("UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN =-7 ,THONG_BAO_TRUYEN_NHAN=N'{0}',THOI_GIAN_TRUYEN_NHAN ='{1}' where DHOADONID in ({2})", ChuanHoaSql(sThongBao), dtTB.ToString("yyyy-MM-dd HH:mm:ss"), IDPhanHoi);
                                                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sLenhSql);
                                                // All ids go into the exclusion list, so the final
                                                // update changes no row.
                                                sGiaiTrinhHDiDK = IDPhanHoi + ",";
                                            }
                                        }
                                    }
                                }
                                else if (LoaiThongDiep == EnumLoaiThongDiep.BangDuLieuTongHop)
                                {
                                    // load trạng thái khi nhận thành công
                                    TrangThaiLoi = 7;
                                    // Summary table: status 7 and a return of 7, unless LTBao is
                                    // 4.
                                    iTrangThai = 7;
                                    sLenhSql = "";
                                    if (iLoaibaoLoi == 4) // báo lỗi sản phẩm hóa đơn
                                    {
                                        // Rejection: the return is 0, so LayKetQuaThongDiep does
                                        // not mark the table received, and the status is -7. The
                                        // common reasons come from BTHop/DSLDTTChung.
                                        iTrangThai = 0;
                                        TrangThaiLoi = -7;
                                        string sNoiDungPH = "";
                                        // BTHop is taken as the first entry under DSBTHop; a
                                        // missing node throws and rolls back.
                                        XmlNode nodeSub = nodeText.SelectSingleNode("DLTBao/LBTHKXDau/DSBTHop/BTHop");
                                        foreach (XmlNode node in nodeSub.SelectSingleNode("DSLDTTChung").ChildNodes)
                                        {
                                            sNoiDungPH += node.SelectSingleNode("MTLoi").InnerText + "-" + node.SelectSingleNode("HDXLy").InnerText;
                                        }
                                        sThongBao = sNoiDungPH;
                                        // With a per-invoice list, matched invoices get -7 with
                                        // the common reasons plus their own. The final update then
                                        // sets the remaining invoices to -7 as well.
                                        if (nodeSub.SelectSingleNode("DSLHDon") != null)
                                        {
                                            foreach (XmlNode node in nodeSub.SelectSingleNode("DSLHDon").ChildNodes)
                                            {
                                                foreach (XmlNode node2 in node.SelectSingleNode("DSLDo").ChildNodes)
                                                {
                                                    sNoiDungPH += (node2.SelectSingleNode("MTLoi")!=null? node2.SelectSingleNode("MTLoi").InnerText:"") + "-" + (node2.SelectSingleNode("HDXLy")!= null ? node2.SelectSingleNode("HDXLy").InnerText : "");
                                                }

                                                string sTaiHoaDon = string.Format(" SELECT DHOADONID from DHOADON WHERE  MAU_SO='{0}' AND KY_HIEU='{1}' AND SO_HOA_DON='{2}' AND BEN_BAN_MA_DV=@MST", ChuanHoaSql(node.SelectSingleNode("KHMSHDon").InnerText), ChuanHoaSql(node.SelectSingleNode("KHHDon").InnerText), ChuanHoaSql(node.SelectSingleNode("SHDon").InnerText));
                                                DataTable dtID = SqlHelper.ExecuteDataset(tran, CommandType.Text, sTaiHoaDon, new SqlParameter("@MST", MaSoThue)).Tables[0];
                                                if (dtID.Rows.Count > 0)
                                                {
                                                    sGiaiTrinhHDiDK += dtID.Rows[0]["DHOADONID"].ToString() + ",";
                                                    sLenhSql = string.Format("UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN =-7 ,THONG_BAO_TRUYEN_NHAN=N'{0}',THOI_GIAN_TRUYEN_NHAN ='{1}' where DHOADONID in ({2})", ChuanHoaSql(sNoiDungPH), dtTB.ToString("yyyy-MM-dd HH:mm:ss"), dtID.Rows[0]["DHOADONID"].ToString());
                                                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sLenhSql);
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // Without a list, all invoices get -7 at once. After
                                            // trimming, the exclusion list then equals the id
                                            // list, which skips the final update.
                                            sGiaiTrinhHDiDK = IDPhanHoi;
                                            sLenhSql = string.Format("UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN =-7 ,THONG_BAO_TRUYEN_NHAN=N'{0}',THOI_GIAN_TRUYEN_NHAN ='{1}' where DHOADONID in ({2})", ChuanHoaSql(sNoiDungPH), objNoiDung.ThongDiep[i].NgayNhan, sGiaiTrinhHDiDK);
                                            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sLenhSql);
                                            sGiaiTrinhHDiDK += ",";
                                        }
                                    }
                                }
                            }
                            else if (objNoiDung.ThongDiep[i].MLTDiep == 103 ) //danh ký tờ khai thuế không có mã  //danh ký tờ khai thuế có mã 
                            {
                                // Acceptance of a registration declaration: 9, with the notice
                                // XML, number and date on the first declaration row. A TTXNCQT
                                // other than 1 gives -9 and the reasons from DSLDKCNhan.
                                TrangThaiLoi = 9;
                                dsTDNhan.Tables[0].Rows[0]["THOI_GIAN_PH_THUE_CHAP_NHAN"] = objNoiDung.ThongDiep[i].NgayNhan;
                                dsTDNhan.Tables[0].Rows[0]["NOI_DUNG_PH_THUE_CHAP_NHAN"] = clsLZ4.NenDuLieu(System.Text.Encoding.UTF8.GetBytes(objNoiDung.ThongDiep[i].XmlData));
                                sUpdate = string.Format("SELECT * FROM DDKSD_VOI_CQTHUE where DDKSD_VOI_CQTHUEID in( {0}) and MA_DV='{1}'", IDPhanHoi, ChuanHoaSql(MaSoThue));
                                DataSet dsHoaDon = SqlHelper.ExecuteDataset(tran, sUpdate, "DDKSD_VOI_CQTHUE");
                                XmlNode nodeText = doc.SelectSingleNode("TDiep/DLieu/TBao");
                                dsHoaDon.Tables[0].Rows[0]["NOI_DUNG_XML_THUE_CHAP_NHAN"] = nodeText.OuterXml;
                                dsHoaDon.Tables[0].Rows[0]["SO_THONG_BAO_THUE_CHAP_NHAN"] = nodeText.SelectSingleNode("STBao/So").InnerText;
                                dsHoaDon.Tables[0].Rows[0]["NGAY_THONG_BAO_THUE_CHAP_NHAN"] = Convert.ToDateTime(nodeText.SelectSingleNode("STBao/NTBao").InnerText);
                                int sNodeTrangThai = Common.CheckNullInt(nodeText.SelectSingleNode("DLTBao/TTXNCQT").InnerText);
                                dsHoaDon.Tables[0].Rows[0]["TRANG_THAI_TRUYEN_NHAN"] = TrangThaiLoi;

                                if (sNodeTrangThai != 1)
                                {
                                    TrangThaiLoi = -9;
                                    if (TDNhanOut.DanhSachLoi == null) TDNhanOut.DanhSachLoi = new List<clsThongTinLoi>();
                                    clsThongTinLoi objLoi = new clsThongTinLoi();
                                    objLoi.MaThongDiep = sMaThongDiep;
                                    objLoi.Chitiet = new List<clsChiTietLoi>();
                                    foreach (XmlNode node in nodeText.SelectSingleNode("DLTBao/DSLDKCNhan").ChildNodes)
                                    {
                                        clsChiTietLoi objCTLoi = new clsChiTietLoi();
                                        objCTLoi.MaLoi = node.SelectSingleNode("MLoi") != null? node.SelectSingleNode("MLoi").InnerText:"";
                                        objCTLoi.MoTa = node.SelectSingleNode("MTa")!= null?node.SelectSingleNode("MTa").InnerText:"";
                                        objLoi.Chitiet.Add(objCTLoi);
                                        sThongBao += objCTLoi.MoTa + "-";
                                    }
                                    TDNhanOut.DanhSachLoi.Add(objLoi);
                                    dsHoaDon.Tables[0].Rows[0]["TRANG_THAI_TRUYEN_NHAN"] = TrangThaiLoi;
                                    dsHoaDon.Tables[0].Rows[0]["THONG_BAO_TRUYEN_NHAN"] = sThongBao;
                                }
                                SqlHelper.UpdateDataSet(sUpdate, "DDKSD_VOI_CQTHUE", dsHoaDon, tran);
                            }
                            else if (objNoiDung.ThongDiep[i].MLTDiep == 202)
                            {//Nhận thông điệp chấp nhận từ cơ quan thuế

                                // Invoice accepted with a tax authority code (MCCQT): status 9,
                                // the code is written to the invoice, the invoice XML is stored,
                                // and the ids are added to DanhSachIDThanhCong. The writes differ
                                // by XML version. A version other than 1 or 2 updates no invoice
                                // table but still reports the ids.
                                TrangThaiLoi = 9;
                                dsTDNhan.Tables[0].Rows[0]["THOI_GIAN_PH_THUE_CHAP_NHAN"] = objNoiDung.ThongDiep[i].NgayNhan;
                                dsTDNhan.Tables[0].Rows[0]["NOI_DUNG_PH_THUE_CHAP_NHAN"] = clsLZ4.NenDuLieu(System.Text.Encoding.UTF8.GetBytes(objNoiDung.ThongDiep[i].XmlData));
                                XmlNode nodeText = doc.SelectSingleNode("TDiep/DLieu/HDon");
                                // Bar and QR images are added only when the global flag and the
                                // taxpayer's own setting are both on.
                                if (SuDungBarcode > 0)// Sử dụng bar/QR
                                {
                                    //Xử lý bổ sung qr code của cơ quan thuế
                                    string sTraLoi = "";
                                    if (KiemTra_CauHinh_XuLy(EnumLoai_CauHinh.BarCode, MaSoThue, ref sTraLoi) > 0)
                                    {
                                        XmlNode nodeThongTinKhac = nodeText.SelectSingleNode("DLHDon/TTKhac");
                                        if (nodeThongTinKhac != null)
                                        {
                                            XmlNode nodeGen = null;
                                            foreach (XmlNode node in nodeThongTinKhac.ChildNodes)
                                            {
                                                // Fields are chosen by name: a TTruong containing
                                                // BARCODE or QRCODE, in any case. One
                                                // QRBARCODE_IMAGE element gathers an image child,
                                                // named like its source child, for each non-empty
                                                // value. A name containing both words is handled by
                                                // both blocks.
                                                if (node.SelectSingleNode("TTruong").InnerText.ToUpper().IndexOf("BARCODE") >= 0)
                                                {
                                                    if (nodeGen == null) nodeGen = doc.CreateElement("QRBARCODE_IMAGE");
                                                    foreach (XmlNode node1 in node.SelectSingleNode("DLieu").ChildNodes)
                                                    {
                                                        if (!string.IsNullOrEmpty(node1.InnerText))
                                                        {
                                                            XmlNode nodeChild = doc.CreateElement(node1.Name);
                                                            string sLoiMa = "";
                                                            // An empty result counts as a failure, with sLoiMa
                                                            // as its reason.
                                                            nodeChild.InnerText = clsBarQRCode.GenBarcode(node1.InnerText, ref sLoiMa);
                                                            if (string.IsNullOrEmpty(nodeChild.InnerText))
                                                            {
                                                                sError = sLoiMa + "_LayVaCapNhatThongDiep_BarQr";
                                                                // A failed image rolls back the whole reply and
                                                                // returns 0, leaving the stored status as it was.
                                                                tran.Rollback("TRAN_LAY_KQ_TD");
                                                                return 0;
                                                            }
                                                            nodeGen.AppendChild(nodeChild);
                                                        }
                                                    }
                                                }
                                                if (node.SelectSingleNode("TTruong").InnerText.ToUpper().IndexOf("QRCODE") >= 0)
                                                {
                                                    if (nodeGen == null) nodeGen = doc.CreateElement("QRBARCODE_IMAGE");
                                                    foreach (XmlNode node1 in node.SelectSingleNode("DLieu").ChildNodes)
                                                    {
                                                        if (!string.IsNullOrEmpty(node1.InnerText))
                                                        {
                                                            XmlNode nodeChild = doc.CreateElement(node1.Name);
                                                            string sLoiMa = "";
                                                            nodeChild.InnerText = clsBarQRCode.GenQRCode(node1.InnerText, ref sLoiMa);
                                                            if (string.IsNullOrEmpty(nodeChild.InnerText))
                                                            {
                                                                sError = sLoiMa + "_LayVaCapNhatThongDiep_BarQr";
                                                                tran.Rollback("TRAN_LAY_KQ_TD");
                                                                return 0;
                                                            }
                                                            nodeGen.AppendChild(nodeChild);
                                                        }
                                                    }
                                                }
                                            }
                                            // The image element is appended to the HDon node, so
                                            // it becomes part of the XML stored below.
                                            if (nodeGen != null) nodeText.AppendChild(nodeGen);
                                        }
                                    }
                                    //Kết thúc bổ sung qr code của cơ quan thuế
                                }
                                // Version 2: only row 0 of DHOADON is changed, and IDPhanHoi is
                                // written as the file row's id, which fits a message holding one
                                // invoice.
                                if (iPhienBan == 2)
                                {
                                    // 2024/05/02: xử lý thống mới theo TT68
                                    sUpdate = string.Format("SELECT * FROM DHOADON WHERE DHOADONID in ({0}) ", IDPhanHoi);
                                    DataSet ds = SqlHelper.ExecuteDataset(tran, sUpdate, "DHOADON");
                                    ds.Tables[0].Rows[0]["TRANG_THAI_TRUYEN_NHAN"] = TrangThaiLoi;
                                    // The time is the local clock at processing, not the reply's
                                    // receive time.
                                    ds.Tables[0].Rows[0]["THOI_GIAN_TRUYEN_NHAN"] = DateTime.Now;
                                    ds.Tables[0].Rows[0]["IS_BEN_BAN_KY_SO"] = 1;
                                    // A reply without MCCQT throws and rolls back.
                                    ds.Tables[0].Rows[0]["SO_XAC_THUC"] = nodeText.SelectSingleNode("MCCQT").InnerText;
                                    TDNhanOut.MaCQTCap = nodeText.SelectSingleNode("MCCQT").InnerText;
                                    ds.Tables[0].Rows[0]["TRANG_THAI_HOA_DON"] = 3;
                                    SqlHelper.UpdateDataSet(sUpdate, "DHOADON", ds, tran);
                                    // bổ sung thông hóa đơn bị điều chỉnh - đã có ký số
                                    if (Common.CheckNullNumberD(ds.Tables[0].Rows[0]["DHOADONID_GOC"]) > 0)
                                    {
                                        int iTrangThaiDieuChinh = Common.CheckNullInt(ds.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"]);
                                        int trangThai = 0;
                                        int iTTDieuChinh = 1;// hóa đơn điều chỉnh
                                        // The original invoice is updated from the new invoice's
                                        // adjustment state: 3 gives the original 2 and TRANG_THAI
                                        // -2, 5 gives 4 and 0, and any other value gives 1 and 0.
                                        if (iTrangThaiDieuChinh == 3)
                                        {
                                            iTTDieuChinh = 2;// hóa đơn bị điều chỉnh
                                            trangThai = -2; // hóa đơn bị điều chỉnh
                                        }
                                        if (iTrangThaiDieuChinh == 5) iTTDieuChinh = 4;// hóa đơn thay thế
                                        string sDieuChinh = string.Format("UPDATE DHOADON set TRANG_THAI_DIEU_CHINH ={0},TRANG_THAI={1} where DHOADONID={2}", iTTDieuChinh, trangThai, ds.Tables[0].Rows[0]["DHOADONID_GOC"]);
                                        SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sDieuChinh);
                                    }
                                    sUpdate = string.Format("SELECT * FROM DHOADON_DIENTU_FILE WHERE DHOADONID in ({0} )", IDPhanHoi);
                                    ds = SqlHelper.ExecuteDataset(tran, sUpdate, "DHOADON_DIENTU_FILE");
                                    // A missing file row is added, so the accepted XML is stored
                                    // compressed either way.
                                    if (ds.Tables[0].Rows.Count == 0) ds.Tables[0].Rows.Add();
                                    ds.Tables[0].Rows[0]["DHOADONID"] = IDPhanHoi;
                                    ds.Tables[0].Rows[0]["NOI_DUNG"] = CommonFunction.ConvertCompress(nodeText.OuterXml);
                                    SqlHelper.UpdateDataSet(sUpdate, "DHOADON_DIENTU_FILE", ds, tran);
                                }
                                else if (iPhienBan == 1)
                                {
                                    // Version 1 keeps the code and the XML in DHOADON_DIEN_TU,
                                    // uncompressed, and marks the seller signature on DHOADON.
                                    sUpdate = string.Format("SELECT * FROM DHOADON WHERE DHOADONID in ({0}) ", IDPhanHoi);
                                    DataSet ds = SqlHelper.ExecuteDataset(tran, sUpdate, "DHOADON");
                                    ds.Tables[0].Rows[0]["TRANG_THAI_TRUYEN_NHAN"] = TrangThaiLoi;
                                    ds.Tables[0].Rows[0]["THOI_GIAN_TRUYEN_NHAN"] = DateTime.Now;
                                    ds.Tables[0].Rows[0]["SELLER_IS_SIGN"] = 1;
                                    SqlHelper.UpdateDataSet(sUpdate, "DHOADON", ds, tran);

                                    sUpdate = string.Format("SELECT * FROM DHOADON_DIEN_TU WHERE DHOADONID in ({0}) ", IDPhanHoi);
                                    ds = SqlHelper.ExecuteDataset(tran, sUpdate, "DHOADON_DIEN_TU");
                                    // Row 0 of DHOADON_DIEN_TU must exist; a missing row throws
                                    // and rolls back.
                                    ds.Tables[0].Rows[0]["SO_XAC_THUC"] = nodeText.SelectSingleNode("MCCQT").InnerText;
                                    TDNhanOut.MaCQTCap = nodeText.SelectSingleNode("MCCQT").InnerText;
                                    // bổ sung thông hóa đơn bị điều chỉnh - đã có ký số
                                    if (Common.CheckNullNumberD(ds.Tables[0].Rows[0]["DHOADONID_GOC"]) > 0)
                                    {
                                        int iTrangThaiDieuChinh = Common.CheckNullInt(ds.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"]);
                                        int trangThai = 0;
                                        int iTTDieuChinh = 1;// hóa đơn điều chỉnh
                                        if (iTrangThaiDieuChinh == 3)
                                        {
                                            iTTDieuChinh = 2;// hóa đơn bị điều chỉnh
                                            trangThai = -2; // hóa đơn bị điều chỉnh
                                        }
                                        if (iTrangThaiDieuChinh == 5) iTTDieuChinh = 4;// hóa đơn thay thế
                                        // Same adjustment mapping as in version 2, but the state
                                        // goes to DHOADON_DIEN_TU and TRANG_THAI goes to DHOADON.
                                        string sDieuChinh = string.Format("UPDATE DHOADON_DIEN_TU set TRANG_THAI_DIEU_CHINH ={0} where DHOADONID={1}; update dhoadon set TRANG_THAI ={2} where DHOADONID={1};", iTTDieuChinh, ds.Tables[0].Rows[0]["DHOADONID_GOC"], trangThai);
                                        SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sDieuChinh);
                                    }
                                    ds.Tables[0].Rows[0]["NOI_DUNG"] = nodeText.OuterXml;
                                    SqlHelper.UpdateDataSet(sUpdate, "DHOADON_DIEN_TU", ds, tran);
                                }
                                // Ids accumulate across the messages of one poll and feed
                                // EventChangeAfter_GetMCQT. XmlDuLieu keeps the last accepted
                                // invoice XML.
                                if (TDNhanOut.DanhSachIDThanhCong == null) TDNhanOut.DanhSachIDThanhCong = new List<decimal>();
                                for (int j = 0; j < DSNghiepVuID.Count; j++) TDNhanOut.DanhSachIDThanhCong.Add(DSNghiepVuID[j]);

                                TDNhanOut.XmlDuLieu = nodeText.OuterXml;
                            }
                            else if (objNoiDung.ThongDiep[i].MLTDiep == 301)
                            {

                                // Reply to an error notice: status 9 and a return of 9. The notice
                                // number and date also reach the final update.
                                TrangThaiLoi = 9;
                                iTrangThai = 9;
                                XmlNode nodeThongBao = doc.SelectSingleNode("TDiep/DLieu/TBao");
                                // A 301 reply without STBao/So or STBao/NTBao throws and rolls
                                // back.
                                sSoTB = nodeThongBao.SelectSingleNode("STBao/So").InnerText;
                                sNgayTB = nodeThongBao.SelectSingleNode("STBao/NTBao").InnerText;
                                XmlNode nodeDMLOi = nodeThongBao.SelectSingleNode("DSLDKTNhan");
                                if (nodeDMLOi != null)
                                {
                                    // A notice-level DSLDKTNhan means rejection: the status
                                    // becomes -9, and each listed invoice, matched by form, symbol
                                    // and number, gets -9 with the notice number and date.
                                    TrangThaiLoi = -9;// CQT từ chối
                                    string sNoiDungPH = "";
                                    sNoiDungPH = nodeDMLOi.SelectSingleNode("LDo/MTLoi")!=null? nodeDMLOi.SelectSingleNode("LDo/MTLoi").InnerText:"";
                                    sNoiDungPH += "-" + (nodeDMLOi.SelectSingleNode("LDo/HDXLy") != null ? nodeDMLOi.SelectSingleNode("LDo/HDXLy").InnerText : "");
                                    foreach (XmlNode node in nodeThongBao.SelectSingleNode("DLTBao/DSHDon").ChildNodes)
                                    {
                                        foreach (XmlNode node1 in node.SelectSingleNode("DSLDKTNhan").ChildNodes)
                                        {
                                            sNoiDungPH += node1.SelectSingleNode("MTa").InnerText;
                                        }
                                        sThongBao = sNoiDungPH;
                                        string sTaiHoaDon = string.Format(" SELECT DHOADONID from DHOADON WHERE  MAU_SO='{0}' AND KY_HIEU='{1}' AND SO_HOA_DON='{2}' AND BEN_BAN_MA_DV=@MST", ChuanHoaSql(node.SelectSingleNode("KHMSHDon").InnerText), ChuanHoaSql(node.SelectSingleNode("KHHDon").InnerText), ChuanHoaSql(node.SelectSingleNode("SHDon").InnerText));

                                        DataTable dtID = SqlHelper.ExecuteDataset(tran, CommandType.Text, sTaiHoaDon, new SqlParameter("@MST", MaSoThue)).Tables[0];
                                        if (dtID.Rows.Count > 0)
                                        {
                                            // Matched invoices are left out of the final update.
                                            sGiaiTrinhHDiDK += dtID.Rows[0]["DHOADONID"].ToString() + ",";
                                            sLenhSql = string.Format("UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN =-9 ,THONG_BAO_TRUYEN_NHAN=N'{0}',THOI_GIAN_TRUYEN_NHAN ='{1}',SO_THONG_BAO_TRUYEN_NHAN_SAI_SOT='{2}',NGAY_THONG_BAO_TRUYEN_NHAN_SAI_SOT='{3}' where DHOADONID in ({4})", ChuanHoaSql(sNoiDungPH), dtTB.ToString("yyyy-MM-dd HH:mm:ss"), ChuanHoaSql(sSoTB), ChuanHoaSql(sNgayTB), dtID.Rows[0]["DHOADONID"].ToString());
                                            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sLenhSql);
                                        }
                                    }
                                }
                            }
                        }
                        // The header takes the status of the last reply handled, so after the sort
                        // by STT a later-stage reply wins. Example: a 204 reply (7) followed by a
                        // 202 reply (9) leaves 9.
                        dsTDNhan.Tables[0].Rows[0]["TRANG_THAI_PHAN_HOI"] = TrangThaiLoi;
                        dsTDNhan.Tables[0].Rows[0]["THONG_BAO_PHAN_HOI"] = sThongBao;
                        SqlHelper.UpdateDataSet(sSql, "TRUYEN_NHAN_THONG_BAO_GUI", dsTDNhan, tran);
                        sSql = "";
                        string sConGiaiTrinh = "";
                        if (sGiaiTrinhHDiDK != "")
                        {
                            // The trailing comma is removed; for example, "2,5," becomes the
                            // filter AND DHOADONID not in(2,5).
                            sGiaiTrinhHDiDK = sGiaiTrinhHDiDK.Substring(0, sGiaiTrinhHDiDK.Length - 1);
                            sConGiaiTrinh = string.Format(" AND DHOADONID not in({0})", sGiaiTrinhHDiDK);
                        }
                        // Final status for the message's other invoices: 203 data always gets it,
                        // summary tables only when not every invoice was already excluded, and
                        // error notices get it in their own columns. Declarations and code-issued
                        // invoices have no final update.
                        if (LoaiThongDiep == EnumLoaiThongDiep.ChuyenDuLieuDHKhongMa) sSql = string.Format("UPDATE DHOADON SET TRANG_THAI_TRUYEN_NHAN ={0},THOI_GIAN_TRUYEN_NHAN='{1}' where DHOADONID in({2}) {3} ", TrangThaiLoi, dtTB.ToString("yyyy-MM-dd HH:mm:ss"), IDPhanHoi, sConGiaiTrinh);
                        else if (LoaiThongDiep == EnumLoaiThongDiep.BangDuLieuTongHop && IDPhanHoi != sGiaiTrinhHDiDK) sSql = string.Format("UPDATE DHOADON SET TRANG_THAI_TRUYEN_NHAN ={0},THOI_GIAN_TRUYEN_NHAN='{1}' where DHOADONID in({2}) {3} ", TrangThaiLoi, dtTB.ToString("yyyy-MM-dd HH:mm:ss"), IDPhanHoi, sConGiaiTrinh);
                        else if (LoaiThongDiep == EnumLoaiThongDiep.ThongBaoSaiSot)
                        {
                            sSql = string.Format("UPDATE DHOADON SET TRANG_THAI_TRUYEN_NHAN_SAI_SOT ={0},THOI_GIAN_TRUYEN_NHAN_SAI_SOT='{1}' where DHOADONID in({2}) {3} ", TrangThaiLoi, dtTB.ToString("yyyy-MM-dd HH:mm:ss"), IDPhanHoi, sConGiaiTrinh);
                            // When a 301 reply gave a notice number, that number and the date are
                            // stored too.
                            if (sSoTB != "") sSql = string.Format("UPDATE DHOADON SET TRANG_THAI_TRUYEN_NHAN_SAI_SOT ={0},THOI_GIAN_TRUYEN_NHAN_SAI_SOT='{1}',SO_THONG_BAO_TRUYEN_NHAN_SAI_SOT='{2}',NGAY_THONG_BAO_TRUYEN_NHAN_SAI_SOT='{3}' where DHOADONID in({4}) {5} ", TrangThaiLoi, dtTB.ToString("yyyy-MM-dd HH:mm:ss"), ChuanHoaSql(sSoTB), ChuanHoaSql(sNgayTB), IDPhanHoi, sConGiaiTrinh);
                        }
                        if (sSql != "") SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sSql);
                        // The commit covers the header, the business rows and any error copies
                        // together.
                        tran.Commit();
                    }
                    catch (Exception ex)
                    {
                        sError = ex.Message + "_LayVaCapNhatThongDiep";
                        iTrangThai = 0;
                        // The rollback undoes every write for this reply, and 0 is returned.
                        tran.Rollback("TRAN_LAY_KQ_TD");
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors before the transaction, such as in the lookup, the fetch or the id list,
                // also return 0.
                sError = ex.Message + "_LayVaCapNhatThongDiep";
                iTrangThai = 0;
            }
            return iTrangThai;
        }
        /// <summary>
        /// lay phản hồi từ TVAN
        /// </summary>
        /// <param name="LoaiThongDiep"></param>
        /// <param name="MaSoThue"></param>
        /// <param name="sMaThongDiep"></param>
        /// <param name="error"></param>
        /// <param name="objNoiDung"></param>
        /// <returns></returns>
        public static int LayPhanHoiTVAN(EnumLoaiThongDiep LoaiThongDiep, string MaSoThue, string sMaThongDiep, ref string error, ref clsDanhSachThongDiepTraVe objNoiDung,ref int TrangThaiVAN)
        {
            // Requests the replies to one message code. On success the LZ4 data is unpacked, read
            // as UTF-8 and parsed, and 1 is returned even if parsing gave null. On a service
            // error, TrangThaiVAN takes the service code, remapping 5 to 3 and 3 to 1 and leaving
            // others unchanged. The return is then 0 for an empty text and -1 otherwise. An
            // exception also returns -1.
            try
            {
                Service service = new Service(sUrl);
                EnvelopeAuthorize sEnvelopeAuthorize = new EnvelopeAuthorize();
                sEnvelopeAuthorize.UserName = TVANT_Username;
                sEnvelopeAuthorize.Password = TVANT_Password;
                sEnvelopeAuthorize.UserNameNCC = NhaCungCap;
                sEnvelopeAuthorize.PasswordNCC = NhaCungCap_Pas;
                sEnvelopeAuthorize.AppSendCode = TenPhanMem;
                service.EnvelopeAuthorizeValue = sEnvelopeAuthorize;
                MsgResult Message = service.RequestMessage(sMaThongDiep);
                if (Message.Success)
                {
                    // Message.TDiep is LZ4-compressed; the unpacked bytes are read as UTF-8.
                    byte[] result = clsLZ4.GiaiNenDuLieu(Message.TDiep);
                    objNoiDung = DocDanhSachThongDiepTraVe(System.Text.Encoding.UTF8.GetString(result), ref error);
                    return 1;
                }
                else
                {
                    // Example: code 5 is stored as 3, which is above 0 and below 7, so the message
                    // is polled again.
                    TrangThaiVAN = Message.MsgCode;
                    if (TrangThaiVAN == 5) TrangThaiVAN = 3;// Gửi thông điệp mã số thuế không hợp lệ
                    else if (TrangThaiVAN == 3) TrangThaiVAN = 1;// Gửi sản phẩm thành công (3)
                    error = Message.MsgText;
                    // An empty service text returns 0, and a non-empty one falls through to -1.
                    // Both lead LayVaCapNhatThongDiep to store TrangThaiVAN.
                    if (string.IsNullOrEmpty(error))
                    {
                        return 0;
                    }
                }
            }
            catch (Exception ex)
            {
                error = ex.Message + "_LayPhanHoiTVAN";
            }
            return -1;
        }
        /// <summary>
        /// đọc thông tin trả về
        /// </summary>
        /// <param name="sXMLNoiDung"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        private static clsDanhSachThongDiepTraVe DocDanhSachThongDiepTraVe(string sXMLNoiDung, ref string error)
        {
            // Parses the service's TDiepTraVe list into reply objects, decoding each base64
            // XmlData as UTF-8. STT ranks the replies: -1 and 999 first, 102 and 204 second, all
            // others third. The stable sort keeps arrival order within a rank. Returns null with
            // error set when a required node is missing or the data is invalid.
            try
            {
                // The XML declaration is removed before loading, as in TaoXMLGui.
                int iPos = sXMLNoiDung.IndexOf("?>");
                if (iPos > 0) sXMLNoiDung = sXMLNoiDung.Remove(0, iPos+2);
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(sXMLNoiDung);
                clsDanhSachThongDiepTraVe objThongDiep = new clsDanhSachThongDiepTraVe();
                objThongDiep.ThongDiep = new List<clsThongDiepNhan>();
                XmlNode dlieu = xmlDoc.SelectSingleNode("TDiepTraVe");
                foreach (XmlNode node in dlieu.ChildNodes)
                {
                    clsThongDiepNhan objTDNhan = new clsThongDiepNhan();
                    objTDNhan.MLTDiep = Common.CheckNullInt(node.SelectSingleNode("MLTDiep").InnerText);
                    // Example: replies 202, 204 and 999 arriving in that order are handled as 999,
                    // then 204, then 202.
                    if (objTDNhan.MLTDiep == -1 || objTDNhan.MLTDiep == 999) objTDNhan.STT = 1;
                    else if (objTDNhan.MLTDiep == 102 || objTDNhan.MLTDiep == 204) objTDNhan.STT = 2;
                    else objTDNhan.STT = 3;
                    objTDNhan.MNGui = node.SelectSingleNode("MNGui").InnerText;
                    objTDNhan.MNNhan = node.SelectSingleNode("MNNhan").InnerText;
                    objTDNhan.MTDiep = node.SelectSingleNode("MTDiep").InnerText;
                    // The referenced code is read from MTDTChieuDNToTVAN; LayVaCapNhatThongDiep
                    // compares it with the sent message code.
                    objTDNhan.MTDTChieu = node.SelectSingleNode("MTDTChieuDNToTVAN").InnerText;
                    // An empty or unparsable receive time falls back to the current local time.
                    if (!string.IsNullOrEmpty(node.SelectSingleNode("NgayNhan").InnerText))
                    {
                        try
                        {
                            objTDNhan.NgayNhan = Convert.ToDateTime(node.SelectSingleNode("NgayNhan").InnerText);
                        }
                        catch (Exception ex)
                        {
                            objTDNhan.NgayNhan = DateTime.Now;
                        }
                    }
                    else objTDNhan.NgayNhan = DateTime.Now;
                    // XmlData is base64. Invalid base64 throws and fails the whole parse.
                    byte[] data = Convert.FromBase64String(node.SelectSingleNode("XmlData").InnerText);
                    objTDNhan.XmlData = System.Text.Encoding.UTF8.GetString(data);
                    objThongDiep.ThongDiep.Add(objTDNhan);
                }
                // sắp xếp thông điệp 
                objThongDiep.ThongDiep = objThongDiep.ThongDiep.OrderBy(x => x.STT).ToList();
                return objThongDiep;
            }
            catch (Exception ex)
            {
                error = ex.Message + "_DocDanhSachThongDiepTraVe";
            }
            return null;
        }
        /// <summary>
        /// Lấy danh sách id nghiepvu
        /// </summary>
        /// <param name="LoaiThongDiep"></param>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        /// <param name="sMaThongDiep"></param>
        /// <returns></returns>
        public static List<decimal> LayDanhSachIDNghiepVu(EnumLoaiThongDiep LoaiThongDiep, string MaSoThue, SqlConnection connection, string sMaThongDiep)
        {
            // Returns the business ids stored for this message and type, or an empty list.
            // Exceptions are not caught here.
            string sSql = string.Format("SELECT NGHIEP_VUID from TRUYEN_NHAN_THONG_BAO_GUI_CHI_TIET  where MA_LOAI ={0} AND TRUYEN_NHAN_THONG_BAO_GUIID in(select TRUYEN_NHAN_THONG_BAO_GUIID from TRUYEN_NHAN_THONG_BAO_GUI where MA_DV='{1}' and MA_THONG_DIEP='{2}')", (int)LoaiThongDiep, ChuanHoaSql(MaSoThue), ChuanHoaSql(sMaThongDiep));
            DataTable dt = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSql).Tables[0];
            List<decimal> DSIDNghiepVu = new List<decimal>();
            if (dt.Rows.Count > 0)
            {
                for (int j = 0; j < dt.Rows.Count; j++) DSIDNghiepVu.Add(Common.CheckNullNumberD(dt.Rows[j]["NGHIEP_VUID"]));
            }
            return DSIDNghiepVu;
        }
        #endregion
        #region Tương tác tổng cục thuế
        /// <summary>
        /// Sends caller content as a package with a caller-given code and type, a fixed receiver
        /// and a count of 1. It returns 1 on every path; error is set only when an exception
        /// occurs.
        /// </summary>
        public static int GuiThongDiep_TVAN_FAKE(string sNoiDung, string MaSoThue, string sMaTD,int iMaLoaiTD, ref string error)
        {
            try
            {
                byte[] MsgString = NenThongDiepLZ4(sNoiDung, ref error);
                Service service = new Service(sUrl);
                EnvelopeAuthorize sEnvelopeAuthorize = new EnvelopeAuthorize();
                sEnvelopeAuthorize.UserName = TVANT_Username;
                sEnvelopeAuthorize.Password = TVANT_Password;
                sEnvelopeAuthorize.UserNameNCC = NhaCungCap;
                sEnvelopeAuthorize.PasswordNCC = NhaCungCap_Pas;
                sEnvelopeAuthorize.AppSendCode = TenPhanMem;
                service.EnvelopeAuthorizeValue = sEnvelopeAuthorize;
                Envelope thongdiep = new Envelope();
                thongdiep.Info = new EnvelopeInfo();
                thongdiep.Info.MLTDiep = iMaLoaiTD;
                thongdiep.Info.MNGui = "P" + MaSoThue.Replace("-", "");
                // The receiver code is a literal here rather than built from TVANT_MST.
                thongdiep.Info.MNNhan = "V0101300842";
                thongdiep.Info.MST = MaSoThue;
                thongdiep.Info.MTDiep = sMaTD;
                thongdiep.Info.MTDTChieu = "";
                thongdiep.Info.PBan = "2.0.0";
                thongdiep.Info.SLuong = 1;
                thongdiep.Data = MsgString;
                MsgResult Message = service.SendMessage(thongdiep);
            }
            catch (Exception ex)
            {
                error = ex.Message;
            }
            return 1;
        }

        /// <summary>
        /// Builds an envelope like DongGoiThongDiep, but from the receiver side: the code and the
        /// sender use V plus the receiver tax code, the receiver is TCT, and the body is wrapped in
        /// DLieu here. Returns an empty string with the bare exception message on failure.
        /// </summary>
        public static string DongGoiThongDiep_TVAN_FAKE(int LoaiThongDiep, int SoLuongBG, string MaSoThueGui, string MaSoThueNhan, string XmlDuLieu, ref clsThongTinThongDiep objThongDiep, ref string error, string sMaTDThamChieu = "")
        {
            try
            {
                objThongDiep = new clsThongTinThongDiep();
                objThongDiep.MST = MaSoThueGui;
                objThongDiep.MTDiep = "V" + MaSoThueNhan.Replace("-", "") + System.Guid.NewGuid().ToString().Replace("-", "").ToUpper();
                objThongDiep.SLuong = SoLuongBG;
                objThongDiep.MTDTChieu = sMaTDThamChieu;
                objThongDiep.MLTDiep = LoaiThongDiep;
                objThongDiep.MNGui = "V" + MaSoThueNhan.Replace("-", "");
                objThongDiep.MNNhan = "TCT";
                StringBuilder XmlThongDiep = new StringBuilder("");
                XmlThongDiep.Append("<TDiep><TTChung>");
                XmlThongDiep.Append("<PBan>2.0.0</PBan>");
                XmlThongDiep.Append("<MNGui>" + objThongDiep.MNGui + "</MNGui>");
                XmlThongDiep.Append("<MNNhan>" + objThongDiep.MNNhan + "</MNNhan>");
                XmlThongDiep.Append("<MLTDiep>" + LoaiThongDiep.ToString() + "</MLTDiep>");
                XmlThongDiep.Append("<MTDiep>" + objThongDiep.MTDiep + "</MTDiep>");
                XmlThongDiep.Append("<MTDTChieu>" + objThongDiep.MTDTChieu + "</MTDTChieu>");
                XmlThongDiep.Append("<MST>" + objThongDiep.MST + "</MST>");
                XmlThongDiep.Append("<SLuong>" + SoLuongBG.ToString() + "</SLuong>");
                XmlThongDiep.Append("</TTChung>");
                // Unlike DongGoiThongDiep, the caller passes bare content, and DLieu is added
                // here.
                XmlThongDiep.Append("<DLieu>");
                XmlThongDiep.Append(XmlDuLieu);
                XmlThongDiep.Append("</DLieu>");
                XmlThongDiep.Append("</TDiep>");
                return XmlThongDiep.ToString();
            }
            catch (Exception ex)
            {
                error = ex.Message;
            }
            return "";
        }
        #endregion
        // tạo xml cho từng tờ khai riêng biệt_20230425
        private static string TaoXMLGui_203One(int LoaiThongDiep,  ref string error, ref List<clsChiTietThongDiep> DanhSachOut, clsGuiThongDiepInput GuiTDInput = null, bool isHoaDonGoc = true)
        {
            // Builds a DLieu body from all caller XML items not yet flagged, with no count limit.
            // It removes only the XML declaration and flags each item DaGui. An exception, such as
            // one caused by a null input, returns an empty string with error set.
            try
            {
                DanhSachOut = new List<clsChiTietThongDiep>();
                StringBuilder XmlDuLieu = new StringBuilder("");
                XmlDuLieu.Append("<DLieu>");
                    if (GuiTDInput.DanhSachXML != null && GuiTDInput.DanhSachXML.Count > 0)
                    {
                        for (int iD = 0; iD < GuiTDInput.DanhSachXML.Count; iD++)
                        {
                            if (GuiTDInput.DanhSachXML[iD].DaGui == 1) continue;

                            string strAppendContext = GuiTDInput.DanhSachXML[iD].NoiDungXML;
                            int ipop = strAppendContext.IndexOf("?>");
                            if (ipop > 0) strAppendContext = strAppendContext.Remove(0, ipop+2);
                            XmlDuLieu.Append(strAppendContext);
                            clsChiTietThongDiep dtCT = new clsChiTietThongDiep();
                            dtCT.IDNghiepVu = GuiTDInput.DanhSachXML[iD].DHOADONID;
                            DanhSachOut.Add(dtCT);
                            GuiTDInput.DanhSachXML[iD].DaGui = 1;
                        }
                        
                    }
                XmlDuLieu.Append("</DLieu>");
                return XmlDuLieu.ToString();
            }
            catch (Exception ex)
            {
                error = ex.Message + "_TaoXMLGui_203One";
            }
            return "";
        }

        /// <summary>
        /// kiểm tra trước khi sự kiện gửi sau khi lấy thành công mã cơ quan thuế
        /// </summary>
        /// <param name="sMaSoThue"></param>
        /// <param name="sListID"></param>
        /// <param name="connection"></param>
        /// <param name="sError"></param>
        /// <returns></returns>
        public static bool EventChangeAfter_GetMCQT(string sMaSoThue, List<decimal> sListID, SqlConnection connection, ref string sError)
        {
            // Runs the taxpayer's customization hook after tax authority codes were received. The
            // hook object is cached in Common and rebuilt when the taxpayer changes. Without an
            // object, nothing runs and true is returned.
            try
            {
                // Null and empty lists both return true at once.
                if (sListID == null || (sListID != null && sListID.Count == 0)) return true;
                // tạo đối tượng 
                if (Common.objCustomize == null || Common.MaSoThue != sMaSoThue) Common.objCustomize = Common.GetInstanceObject(sMaSoThue, ref sError);// kiểm tra tên đơn vị
                // When no object is obtained, no hook runs, and the method goes on to return true.
                if (Common.objCustomize != null)
                {
                    // A false from the hook is returned as is, with sError from the hook, and
                    // Common.MaSoThue is not updated.
                    if (!Common.objCustomize.EventChangeAfter_GetMCQT(sMaSoThue, sListID, connection, ref sError)) return false;
                }
                // Recording the taxpayer lets the next call for the same taxpayer reuse the cached
                // object.
                Common.MaSoThue = sMaSoThue;
            }
            catch (Exception ex)
            {
                sError = ex.Message + "_EventChangeAfter_GetMCQT";
                return false;
            }
            return true;
        }
    }
}
