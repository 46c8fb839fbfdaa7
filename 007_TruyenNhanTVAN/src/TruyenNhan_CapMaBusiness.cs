/*
 * Sends a batch of invoice XML documents to the TVAN service as one envelope message, then polls
 * for responses and writes the outcome back into the invoice tables. On the send side,
 * TheoLo_GuiThongDiep_CapMa applies TVAN settings to static members of TruyenNhanBusiness and
 * calls TaoTransactionTruyenNhan. It then builds the envelope in TaoThongDiep_CapMa, stores a
 * parent row plus one child row per invoice in TheoLo_CapNhatDuLieuGui, sends, and marks rows and
 * invoices as sent. On the receive side, TheoLo_NhanThongDiep polls by parent code and
 * CapMa_LayPhanHoi by single message code. Both reach TheoLo_CapNhatThongDiep, which reads each
 * response by its MLTDiep and updates DHOADON in one transaction; the
 * TRUYEN_NHAN_THONG_BAO_GUI_CHAID column written at send time links a parent to its children.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using System.Runtime.InteropServices;
using System.Data;
using EVTARO.InvoiceEinvoiceVIP;
using System.Data.SqlClient;
using TruyenNhanTVAN;
using System.Xml.Linq;

namespace TruyenNhanTVAN
{
    /// <summary>
    /// The class holds no fields of its own; every setting it reads comes from the inputs or from
    /// static members of TruyenNhanBusiness.
    /// </summary>
    public static class TruyenNhan_CapMaBusiness
    {
        /// <summary>
        /// Gửi thông điệp cấp mã
        /// </summary>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        /// <param name="GuiTDOutput"></param>
        /// <param name="GuiTDInput"></param>
        /// <returns></returns>
        public static int TheoLo_GuiThongDiep_CapMa(string MaSoThue, SqlConnection connection, ref clsGuiThongDiepOutput GuiTDOutput, clsGuiThongDiepInput GuiTDInput = null)
        {
            // The output object is replaced at entry, so whatever the caller passed by ref is
            // discarded; error text and the parent message code are written to this new instance.
            GuiTDOutput = new clsGuiThongDiepOutput();
            // sError is handed by ref to each helper below and carries their messages; it is
            // copied into GuiTDOutput.error only on the failing paths.
            string sError = GuiTDOutput.error;
            try
            {
                // Input values replace the static TVAN settings only when non-empty, so a null
                // input or a blank field keeps the current value; LayCauHinh_TVAN then runs, and
                // the checks below test the values as they stand after both steps.
                if (GuiTDInput != null && !string.IsNullOrEmpty(GuiTDInput.UrlTVAN)) TruyenNhanBusiness.sUrl = GuiTDInput.UrlTVAN;
                if (GuiTDInput != null && !string.IsNullOrEmpty(GuiTDInput.PasswordTVAN)) TruyenNhanBusiness.TVANT_Password = GuiTDInput.PasswordTVAN;
                if (GuiTDInput != null && !string.IsNullOrEmpty(GuiTDInput.UsernameTVAN)) TruyenNhanBusiness.TVANT_Username = GuiTDInput.UsernameTVAN;
                
                /// Lấy địa chỉ gửi dữ liệu tvan
                TruyenNhanBusiness.LayCauHinh_TVAN(MaSoThue, connection);
                // The checks run in the order URL, user name, password, so only the first missing
                // setting is reported, and each returns 0 before TaoTransactionTruyenNhan is
                // called.
                if (string.IsNullOrEmpty(TruyenNhanBusiness.sUrl))
                {
                    GuiTDOutput.error = "Bạn phải nhập địa chỉ  gửi dữ liệu eTVAN";
                    return 0;
                }
                if (string.IsNullOrEmpty(TruyenNhanBusiness.TVANT_Username))
                {
                    GuiTDOutput.error = "Bạn phải nhập tên đăng nhập gửi dữ liệu eTVAN";
                    return 0;
                }
                if (string.IsNullOrEmpty(TruyenNhanBusiness.TVANT_Password))
                {
                    GuiTDOutput.error = "Bạn phải nhập mật khẩu gửi dữ liệu eTVAN";
                    return 0;
                }
                // DocCauHinhFile_Gui runs before anything is stored; TheoLo_CapNhatDuLieuGui later
                // reads TruyenNhanBusiness.LuiFile_Gui and LuiFile_DuongDan to decide where
                // message content is saved.
                TruyenNhanBusiness.DocCauHinhFile_Gui(MaSoThue, connection);
                // objThongDiep and DanhSachTDCon stay null until TaoThongDiep_CapMa fills them;
                // they are read only after it has returned bytes, and objThongDiep is always set
                // by then because it is created before compression.
                clsThongTinThongDiep objThongDiep = null;
                // GuiTDInput.NguoiXuLy is read here, so a null GuiTDInput throws at this point and
                // ends in the catch with 0. When TaoTransactionTruyenNhan returns false, its
                // message is returned without calling DongTransactionTruyenNhan; from here on
                // every exit path calls DongTransactionTruyenNhan for the same message type.
                if (!TruyenNhanBusiness.TaoTransactionTruyenNhan((int)EnumLoaiThongDiep.GuiHoaDonCapMa_TheoLo, MaSoThue, connection, ref sError, GuiTDInput.NguoiXuLy))
                {
                    GuiTDOutput.error = sError;
                    return 0;
                }
                string sThongDiep = "";
                List<clsThongTinThongDiep> DanhSachTDCon = null;
                // Returns the compressed envelope bytes and, through the ref arguments, fills the
                // parent message details, one child entry per invoice and the uncompressed XML
                // text that is stored in the database.
                byte[] pThongDiepp = TaoThongDiep_CapMa(MaSoThue, connection, ref objThongDiep, ref DanhSachTDCon, ref sError, ref sThongDiep, GuiTDInput);
                // Null means no input list, an empty list, no invoice still eligible, or a build
                // failure; only the build failures set sError, so the generic message covers the
                // other cases.
                if (pThongDiepp == null)
                {
                    if (string.IsNullOrEmpty(sError)) sError = "Không tạo được thông điệp";
                    GuiTDOutput.error = sError;
                    TruyenNhanBusiness.DongTransactionTruyenNhan((int)EnumLoaiThongDiep.GuiHoaDonCapMa_TheoLo, MaSoThue, connection, ref sError);
                    return 0;
                }
                // Only the parent envelope code is returned; TheoLo_NhanThongDiep works from such
                // a code, since it reaches the child rows through the parent row.
                GuiTDOutput.MaThongDiep = new List<string>();
                GuiTDOutput.MaThongDiep.Add(objThongDiep.MTDiep);
                // Rows are written with TRANG_THAI_GUI 0 before the network call, so any message
                // that is sent already has a stored record, and a storage failure stops the method
                // before anything is sent.
                int iResult = TheoLo_CapNhatDuLieuGui(objThongDiep, connection, sThongDiep, DanhSachTDCon, ref sError);
                if (iResult <= 0)
                {
                    GuiTDOutput.error = sError;
                    TruyenNhanBusiness.DongTransactionTruyenNhan((int)EnumLoaiThongDiep.GuiHoaDonCapMa_TheoLo, MaSoThue, connection, ref sError);
                    return 0;
                }
                /// Gửi xuống tvan
                iResult = TruyenNhanBusiness.GuiThongDiep_Tvan(pThongDiepp, MaSoThue, objThongDiep, ref sError);
                if (iResult <= 0)
                {
                    GuiTDOutput.error = sError;
                    TruyenNhanBusiness.DongTransactionTruyenNhan((int)EnumLoaiThongDiep.GuiHoaDonCapMa_TheoLo, MaSoThue, connection, ref sError);
                    // Only the parent row is marked -1 here; child rows keep TRANG_THAI_GUI 0. The
                    // text passed is GuiTDOutput.error, taken before DongTransactionTruyenNhan
                    // could overwrite sError.
                    TruyenNhanBusiness.CapNhatTrangThaiGuiThongDiep(objThongDiep.MTDiep, -1, GuiTDOutput.error, connection, ref sError);
                    return 0;
                }
                /// Update trạng thái gửi dữ liệu
                iResult = TheoLo_CapNhatTrangThaiGuiThongDiep(objThongDiep.MTDiep, 1, "", connection, DanhSachTDCon, ref sError);
                if (iResult <= 0)
                {
                    GuiTDOutput.error = sError;
                    TruyenNhanBusiness.DongTransactionTruyenNhan((int)EnumLoaiThongDiep.GuiHoaDonCapMa_TheoLo, MaSoThue, connection, ref sError);
                    return 0;
                }
                // Setting the invoices to TRANG_THAI_TRUYEN_NHAN 1 removes them from the
                // eligibility query in TaoThongDiep_CapMa, so a repeated call does not pack them
                // again.
                iResult = TheoLo_CapNhatGuiDuLieuNghiepVu(DanhSachTDCon, connection, ref sError);//cập nhật khi cp và lý do sai
                if (iResult <= 0)
                {
                    GuiTDOutput.error = sError;
                    TruyenNhanBusiness.DongTransactionTruyenNhan((int)EnumLoaiThongDiep.GuiHoaDonCapMa_TheoLo, MaSoThue, connection, ref sError);
                    return 0;
                }
                // 1 is returned only when storing, sending and both status updates all succeeded.
                TruyenNhanBusiness.DongTransactionTruyenNhan((int)EnumLoaiThongDiep.GuiHoaDonCapMa_TheoLo, MaSoThue, connection, ref sError);
                return 1;
            }
            catch (Exception ex)
            {
                // The catch also runs DongTransactionTruyenNhan, even when the exception came
                // before TaoTransactionTruyenNhan was reached, and appends the method name to the
                // exception text.
                TruyenNhanBusiness.DongTransactionTruyenNhan((int)EnumLoaiThongDiep.GuiHoaDonCapMa_TheoLo, MaSoThue, connection, ref sError);
                GuiTDOutput.error = ex.Message + "_TheoLo_GuiThongDiep_CapMa";
            }
            return 0;
        }

        /// <summary>
        /// Nhân đôi dấu nháy đơn để đưa chuỗi vào câu lệnh SQL
        /// </summary>
        /// <param name="sGiaTri"></param>
        /// <returns></returns>
        private static string ChuanHoaChuoiSql(string sGiaTri)
        {
            // Null passes through as null; otherwise each single quote is doubled so the value can
            // sit inside a quoted SQL literal, e.g. a'b becomes a''b, and no other character is
            // touched.
            return sGiaTri == null ? null : sGiaTri.Replace("'", "''");
        }

        /// <summary>
        /// Cập nhật trạng thái gửi thông điệp
        /// </summary>
        /// <param name="sMaThongDiep"></param>
        /// <param name="iTrangThaiGui"></param>
        /// <param name="sThongBao"></param>
        /// <param name="connection"></param>
        /// <param name="DanhSachTDCon"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        private static int TheoLo_CapNhatTrangThaiGuiThongDiep(string sMaThongDiep, int iTrangThaiGui, string sThongBao, SqlConnection connection, List<clsThongTinThongDiep> DanhSachTDCon, ref string error)
        {
            // sSql is declared outside the try so that the catch block can run the same statement
            // a second time.
            string sSql = "";
            try
            {
                // The connection is opened when needed and left open afterwards.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                /// Update trạng thái gửi dữ liệu
                string sInMaThongDiep = "'" + ChuanHoaChuoiSql(sMaThongDiep) + "',";
                for (int i = 0; i < DanhSachTDCon.Count; i++) sInMaThongDiep = sInMaThongDiep + "'" + ChuanHoaChuoiSql(DanhSachTDCon[i].MTDiep) + "',";
                sInMaThongDiep = sInMaThongDiep.Substring(0, sInMaThongDiep.Length - 1);
                // The same value goes into TRANG_THAI_GUI and TRANG_THAI_PHAN_HOI, so after a
                // successful send both read 1; the notice is written into an N-prefixed Unicode
                // literal.
                sSql = string.Format("UPDATE TRUYEN_NHAN_THONG_BAO_GUI set TRANG_THAI_GUI={0},TRANG_THAI_PHAN_HOI={0}, THONG_BAO_PHAN_HOI=N'{1}' where MA_THONG_DIEP in ({2})", iTrangThaiGui, ChuanHoaChuoiSql(sThongBao), sInMaThongDiep);
                SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sSql);
                return 1;
            }
            catch (Exception ex)
            {
                // When the UPDATE fails, it is run once more. Only an error from the second
                // attempt is reported, and the method returns 0 only when that attempt fails.
                try
                {
                    SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sSql);
                    return 1;
                }
                catch (Exception ex1)
                {
                    error = ex1.Message + "_TheoLo_CapNhatTrangThaiGuiThongDiep";
                }
            }
            return 0;
        }

        /// <summary>
        /// Cập nhật thông tin vào bảng thông điệp
        /// </summary>
        /// <param name="objThongDiep"></param>
        /// <param name="connection"></param>
        /// <param name="sThongDiep"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        private static int TheoLo_CapNhatDuLieuGui(clsThongTinThongDiep objThongDiep, SqlConnection connection, string sThongDiep, List<clsThongTinThongDiep> DanhSachTDCon, ref string error)
        {
            // BeginTransaction needs an open connection, so it is opened here when closed.
            if (connection.State != ConnectionState.Open)
            {
                connection.Open();
            }
            // Every insert below runs in one RepeatableRead transaction named TaoThongDiep, and
            // the same name is given to Rollback, so parent, child and detail rows and the
            // stored-procedure writes persist together or not at all.
            using (SqlTransaction tran = connection.BeginTransaction(IsolationLevel.RepeatableRead, "TaoThongDiep"))
            {
                try
                {
                    /// lưu ý trong bảng này không cần quan tâm đến id_import vì truyền theo lô
                    string sSql = string.Format("SELECT * FROM TRUYEN_NHAN_THONG_BAO_GUI where 1=0");
                    DataSet _dataset = SqlHelper.ExecuteDataset(tran, sSql, "TRUYEN_NHAN_THONG_BAO_GUI");
                    DataRow R = _dataset.Tables[0].Rows.Add();
                    R["MA_DV"] = objThongDiep.MST;
                    // The parent row is typed GuiHoaDonCapMa_TheoLo and the child rows
                    // GuiHoaDonCapMa; polling finds the children through the CHAID column, not
                    // through this type.
                    R["MA_LOAI"] = EnumLoaiThongDiep.GuiHoaDonCapMa_TheoLo;
                    R["MA_THONG_DIEP"] = objThongDiep.MTDiep;
                    R["MA_THONG_DIEP_THAM_CHIEU"] = objThongDiep.MTDTChieu;
                    R["SO_LUONG"] = objThongDiep.SLuong;
                    R["DUNG_LUONG"] = objThongDiep.DungLuong;
                    R["THOI_GIAN_GUI"] = DateTime.Now;
                    // Status 0 marks a row as stored but not yet sent;
                    // TheoLo_CapNhatTrangThaiGuiThongDiep sets it to 1 after a successful send.
                    R["TRANG_THAI_GUI"] = 0;
                    // With LuiFile_Gui 0 the compressed XML is kept in NOI_DUNG_GUI_THUE; with 1
                    // it is handed to SP_TRUYEN_NHAN_LUU_FILE further down; any other value stores
                    // the content in neither place.
                    if (TruyenNhanBusiness.LuiFile_Gui == 0) R["NOI_DUNG_GUI_THUE"] = clsLZ4.NenDuLieu(Encoding.UTF8.GetBytes(sThongDiep));
                    // UpdateDataSetGetID saves the row, and the code then reads
                    // TRUYEN_NHAN_THONG_BAO_GUIID from that same row, relying on the helper to
                    // have filled it with the new identity.
                    SqlHelper.UpdateDataSetGetID(sSql, "TRUYEN_NHAN_THONG_BAO_GUI", _dataset, tran);
                    decimal IDGocHD = Common.CheckNullNumberD(_dataset.Tables[0].Rows[0]["TRUYEN_NHAN_THONG_BAO_GUIID"]);
                    // One child row per packed invoice message, each pointing to the parent
                    // through TRUYEN_NHAN_THONG_BAO_GUI_CHAID; TheoLo_LayVaCapNhatThongDiep later
                    // selects the children by exactly that column.
                    for (int i = 0; i < DanhSachTDCon.Count; i++)
                    {
                        // A fresh empty DataSet is fetched for each child, so every save inserts a
                        // single row and the new ID is always at row 0.
                        sSql = string.Format("SELECT * FROM TRUYEN_NHAN_THONG_BAO_GUI where 1=0");
                        DataSet _datasetCon = SqlHelper.ExecuteDataset(tran, sSql, "TRUYEN_NHAN_THONG_BAO_GUI");
                        DataRow R1 = _datasetCon.Tables[0].Rows.Add();
                        R1["MA_DV"] = DanhSachTDCon[i].MST;
                        R1["MA_LOAI"] = EnumLoaiThongDiep.GuiHoaDonCapMa;
                        R1["MA_THONG_DIEP"] = DanhSachTDCon[i].MTDiep;
                        R1["MA_THONG_DIEP_THAM_CHIEU"] = DanhSachTDCon[i].MTDTChieu;
                        R1["SO_LUONG"] = DanhSachTDCon[i].SLuong;
                        R1["DUNG_LUONG"] = DanhSachTDCon[i].DungLuong;
                        R1["THOI_GIAN_GUI"] = DateTime.Now;
                        R1["TRANG_THAI_GUI"] = 0;
                        R1["TRUYEN_NHAN_THONG_BAO_GUI_CHAID"] = IDGocHD;
                        // Each child stores its own packed XML, set in TaoThongDiep_CapMa, rather
                        // than the whole envelope.
                        if (TruyenNhanBusiness.LuiFile_Gui == 0) R1["NOI_DUNG_GUI_THUE"] = clsLZ4.NenDuLieu(Encoding.UTF8.GetBytes(DanhSachTDCon[i].NoiDungXML));
                        SqlHelper.UpdateDataSetGetID(sSql, "TRUYEN_NHAN_THONG_BAO_GUI", _datasetCon, tran);
                        decimal IDHD = Common.CheckNullNumberD(_datasetCon.Tables[0].Rows[0]["TRUYEN_NHAN_THONG_BAO_GUIID"]);
                        /// cập nhật bảng chi tiết
                        sSql = string.Format("SELECT * FROM TRUYEN_NHAN_THONG_BAO_GUI_CHI_TIET where 1=0");
                        _dataset = SqlHelper.ExecuteDataset(tran, sSql, "TRUYEN_NHAN_THONG_BAO_GUI_CHI_TIET");
                        R1 = _dataset.Tables[0].Rows.Add();
                        R1["TRUYEN_NHAN_THONG_BAO_GUIID"] = IDHD;
                        R1["NGHIEP_VUID"] = DanhSachTDCon[i].IDNghiepVu;
                        R1["MA_LOAI"] = EnumLoaiThongDiep.GuiHoaDonCapMa;
                        SqlHelper.UpdateDataSet(sSql, "TRUYEN_NHAN_THONG_BAO_GUI_CHI_TIET", _dataset, tran);
                        // In file mode the procedure is called once per child with the compressed
                        // full envelope sThongDiep and a path made from LuiFile_DuongDan and the
                        // child code, e.g. folder X and code PX1 give X\PX1.txt.
                        if (TruyenNhanBusiness.LuiFile_Gui == 1)
                        {
                            SqlParameter p1 = new SqlParameter("@File_NoiDung", SqlDbType.VarBinary), p2 = new SqlParameter("@File_Path", SqlDbType.NVarChar);
                            p1.Value = clsLZ4.NenDuLieu(Encoding.UTF8.GetBytes(sThongDiep));
                            p2.Value = TruyenNhanBusiness.LuiFile_DuongDan + "\\" + DanhSachTDCon[i].MTDiep + ".txt";
                            SqlParameter[] pcollection = new SqlParameter[] { p1, p2 };
                            SqlHelper.ExecuteNonQuery(tran, CommandType.StoredProcedure, "SP_TRUYEN_NHAN_LUU_FILE", pcollection);
                        }
                    }
                    // Commit happens once, after all children; on an exception the catch rolls
                    // everything back by name and returns 0 with the method name appended to the
                    // message.
                    tran.Commit();
                    return 1;
                }
                catch (Exception ex)
                {
                    tran.Rollback("TaoThongDiep");
                    error = ex.Message + "_TheoLo_CapNhatDuLieuGui";
                }
            }
            return 0;
        }

        /// <summary>
        /// Cập nhật trạng thái đã gửi bên nghiệp vụ
        /// </summary>
        /// <param name="DanhSachTDCon"></param>
        /// <param name="connection"></param>
        private static int TheoLo_CapNhatGuiDuLieuNghiepVu(List<clsThongTinThongDiep> DanhSachTDCon, SqlConnection connection, ref string error)
        {
            string sSql = "";
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                // Joins the invoice ids into a numeric IN list, e.g. 101 and 102 give 101,102 once
                // the trailing comma is cut. In the send flow the list is not empty, because bytes
                // are produced only when the eligibility query found rows, and each found row
                // yields a child.
                string InIDNghiepVu = "";
                for (int i = 0; i < DanhSachTDCon.Count; i++) InIDNghiepVu = InIDNghiepVu + (DanhSachTDCon[i].IDNghiepVu.ToString()) + ",";
                InIDNghiepVu = InIDNghiepVu.Substring(0, InIDNghiepVu.Length - 1);
                // The time is written as a yyyy-MM-dd HH:mm:ss literal of local time, next to
                // status 1.
                sSql = string.Format("UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN =1,THOI_GIAN_TRUYEN_NHAN ='{0}' where DHOADONID in ({1})", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), InIDNghiepVu);
                SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sSql);
            }
            catch (Exception ex)
            {
                // As in TheoLo_CapNhatTrangThaiGuiThongDiep, any failure triggers one retry of the
                // same statement; 0 is returned only when the retry throws as well, otherwise the
                // method falls through to 1.
                try
                {
                    SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sSql);
                }
                catch (Exception ex1)
                {
                    error = ex1.Message + "_TheoLo_CapNhatGuiDuLieuNghiepVu";
                    return 0;
                }
            }
            return 1;
        }

        /// <summary>
        /// Tạo nội dung thông điệp gửi
        /// He thông chỉ set cứng nội dung đóng gói 1 lần ký
        /// </summary>
        /// <param name="objThongDiep"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        private static byte[] TaoThongDiep_CapMa(string MaSoThue, SqlConnection connection, ref clsThongTinThongDiep objThongDiep, ref List<clsThongTinThongDiep> DanhSachTDCon, ref string error, ref string sThongDiep, clsGuiThongDiepInput GuiTDInput = null)
        {
            // Stays null until compression succeeds, so every early exit and an exception during
            // building give the caller null.
            byte[] arrThongDipGZIP = null;
            try
            {
                // Tạo nội dung thông điệp gửi lưu vào DB và sẽ xử lý cho lần gửi tiếp theo
                // Chỉ cho phép xử lý khác cái này mới thay đổi
                if (GuiTDInput == null || (GuiTDInput != null && GuiTDInput.DanhSachXML == null)) return null;
                if (GuiTDInput.DanhSachXML.Count == 0) return null;
                string sInID = "";
                // Joins the requested ids, e.g. 7, 8 and 9 give 7,8,9.
                for (int i = 0; i < GuiTDInput.DanhSachXML.Count; i++) sInID = sInID + (GuiTDInput.DanhSachXML[i].DHOADONID.ToString()) + ",";
                sInID = sInID.Substring(0, sInID.Length - 1);
                // Keeps only invoices whose seller code is MaSoThue and whose
                // TRANG_THAI_TRUYEN_NHAN is null or 0; invoices already marked 1 by an earlier
                // send, or holding any other status, are left out.
                string sSql = string.Format("SELECT DHOADONID FROM DHOADON where DHOADONID in({0}) and BEN_BAN_MA_DV='{1}' and isnull(TRANG_THAI_TRUYEN_NHAN,0)=0 ", sInID, ChuanHoaChuoiSql(MaSoThue));
                DataSet d = SqlHelper.ExecuteDataset(connection, CommandType.Text, sSql);
                // When nothing is eligible, null goes back with error unset and the caller reports
                // its generic message.
                if (d.Tables[0].Rows.Count == 0)
                {
                    return null;
                }
                objThongDiep = new clsThongTinThongDiep();
                objThongDiep.MST = MaSoThue;
                objThongDiep.MLTDiep = (int)EnumLoaiThongDiep.GuiHoaDonCapMa_TheoLo;
                // The code is P, the tax code without dashes, then a new GUID as 32 uppercase hex
                // digits; e.g. tax code 12-34 gives P1234 followed by those 32 characters, so each
                // call gets a new code even for the same invoices.
                objThongDiep.MTDiep = "P" + MaSoThue.Replace("-", "") + Guid.NewGuid().ToString().Replace("-", "").ToUpper();
                // SLuong counts the rows the query returned; an id listed twice in the input gets
                // two child messages below but is counted once here.
                objThongDiep.SLuong = d.Tables[0].Rows.Count;
                objThongDiep.MTDTChieu = "";
                objThongDiep.MNGui = "P" + MaSoThue.Replace("-", "");
                // Sender is P and receiver is V, each followed by a tax code with dashes removed;
                // TVANT_MST must not be null or Replace throws and the catch returns null.
                objThongDiep.MNNhan = "V" + TruyenNhanBusiness.TVANT_MST.Replace("-", "");
                StringBuilder xmlThongDiep = new StringBuilder("");
                // The envelope is assembled as text: a TTChung header with the values set above,
                // then a TDieps block holding each packed child message.
                xmlThongDiep.Append("<Envelope><TTChung>");
                // PBan is fixed at 2.0.0.
                xmlThongDiep.Append("<PBan>2.0.0</PBan>");
                xmlThongDiep.Append("<MNGui>" + objThongDiep.MNGui + "</MNGui>");
                xmlThongDiep.Append("<MNNhan>" + objThongDiep.MNNhan + "</MNNhan>");
                xmlThongDiep.Append("<MLTDiep>" + objThongDiep.MLTDiep.ToString() + "</MLTDiep>");
                xmlThongDiep.Append("<MTDiep>" + objThongDiep.MTDiep + "</MTDiep>");
                xmlThongDiep.Append("<MTDTChieu>" + objThongDiep.MTDTChieu + "</MTDTChieu>");
                xmlThongDiep.Append("<MST>" + objThongDiep.MST + "</MST>");
                xmlThongDiep.Append("<SLuong>" + objThongDiep.SLuong.ToString() + "</SLuong>");
                xmlThongDiep.Append("</TTChung>");
                xmlThongDiep.Append("<TDieps>");
                DanhSachTDCon = new List<clsThongTinThongDiep>();
                for (int i = 0; i < GuiTDInput.DanhSachXML.Count; i++)
                {
                    // Each requested id is looked up in the query result; ids the query dropped
                    // find no row.
                    DataRow[] arrHD = d.Tables[0].Select("DHOADONID=" + GuiTDInput.DanhSachXML[i].DHOADONID.ToString());
                    // Ids that the query filtered out get no child message. SLuong holds the
                    // count of invoices kept by the query.
                    if (arrHD.Length == 0) continue;
                    clsThongTinThongDiep objThongDiepCon = new clsThongTinThongDiep();
                    /// Bỏ đi khai báo thừa
                    int i1 = GuiTDInput.DanhSachXML[i].NoiDungXML.IndexOf("?>");
                    if (i1 > 0) GuiTDInput.DanhSachXML[i].NoiDungXML = GuiTDInput.DanhSachXML[i].NoiDungXML.Remove(0, i1 + 2);
                    // The invoice XML is wrapped in DLieu before DongGoiThongDiep packs it as a
                    // GuiHoaDonCapMa message.
                    GuiTDInput.DanhSachXML[i].NoiDungXML = "<DLieu>" + GuiTDInput.DanhSachXML[i].NoiDungXML + "</DLieu>";
                    // DongGoiThongDiep returns the packed child XML and fills objThongDiepCon by
                    // ref; the fields TheoLo_CapNhatDuLieuGui stores for a child, such as MTDiep,
                    // SLuong and DungLuong, are not set anywhere else in this method.
                    string sTDCon = TruyenNhanBusiness.DongGoiThongDiep((int)EnumLoaiThongDiep.GuiHoaDonCapMa, 1, MaSoThue, TruyenNhanBusiness.TVANT_MST, GuiTDInput.DanhSachXML[i].NoiDungXML, ref objThongDiepCon, ref error, "");
                    xmlThongDiep.Append(sTDCon);
                    objThongDiepCon.NoiDungXML = sTDCon;// Cái này phải luu ra để khi cần truy thông đtiep thì ra
                    // IDNghiepVu carries the invoice id, which the send step uses to link the
                    // child to DHOADON and to mark the invoice as sent.
                    objThongDiepCon.IDNghiepVu = GuiTDInput.DanhSachXML[i].DHOADONID;
                    DanhSachTDCon.Add(objThongDiepCon);
                }
                xmlThongDiep.Append("</TDieps>");
                xmlThongDiep.Append("</Envelope>");
                sThongDiep = xmlThongDiep.ToString();
                // NenThongDiepLZ4 compresses the finished envelope; a null result is passed on as
                // null.
                arrThongDipGZIP = TruyenNhanBusiness.NenThongDiepLZ4(sThongDiep, ref error);
                if (arrThongDipGZIP == null) return null;
                // DungLuong is the compressed length divided by 1026 and rounded to three
                // decimals; e.g. 5130 bytes give 5.000 and 1000 bytes give 0.975.
                objThongDiep.DungLuong = Math.Round((decimal)arrThongDipGZIP.Length / 1026m, 3);
            }
            catch (Exception ex)
            {
                error = ex.Message + "_TaoThongDiep_CapMa";
            }

            return arrThongDipGZIP;
        }


        /// <summary>
        /// Trong bất kì kiểu tạo đối tượng nào gửi đến thì gọi hàm này lấy về up ghi dữ liệu vào DB
        /// 
        /// </summary>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        /// <param name="NhanTDInput">Thông tin đầu vào</param>
        /// <param name="NhanTDOutput">Thông tin trả về</param>
        /// <returns></returns>
        public static int TheoLo_NhanThongDiep(string MaSoThue, SqlConnection connection, clsNhanThongDiepInput NhanTDInput, ref clsNhanThongDiepOutput NhanTDOutput)
        {
            // The output is replaced at entry; sError is shared by all per-code calls and ends up
            // holding the last message written.
            NhanTDOutput = new clsNhanThongDiepOutput();
            string sError = NhanTDOutput.error;
            int iKetQua = 0;
            try
            {
                // Same override-then-LayCauHinh_TVAN sequence as the send path; the three checks
                // report the first missing setting and return 0.
                if (NhanTDInput != null && !string.IsNullOrEmpty(NhanTDInput.UrlTVAN)) TruyenNhanBusiness.sUrl = NhanTDInput.UrlTVAN;
                if (NhanTDInput != null && !string.IsNullOrEmpty(NhanTDInput.PasswordTVAN)) TruyenNhanBusiness.TVANT_Password = NhanTDInput.PasswordTVAN;
                if (NhanTDInput != null && !string.IsNullOrEmpty(NhanTDInput.UsernameTVAN)) TruyenNhanBusiness.TVANT_Username = NhanTDInput.UsernameTVAN;

                /// Lấy địa chỉ gửi dữ liệu tvan
                TruyenNhanBusiness.LayCauHinh_TVAN(MaSoThue, connection);
                if (string.IsNullOrEmpty(TruyenNhanBusiness.sUrl))
                {
                    NhanTDOutput.error = "Bạn phải nhập địa chỉ lấy phản hồi eTVAN";
                    return 0;
                }
                if (string.IsNullOrEmpty(TruyenNhanBusiness.TVANT_Username))
                {
                    NhanTDOutput.error = "Bạn phải nhập tên đăng nhập lấy phản hồi eTVAN";
                    return 0;
                }
                if (string.IsNullOrEmpty(TruyenNhanBusiness.TVANT_Password))
                {
                    NhanTDOutput.error = "Bạn phải nhập mật lấy phản hồi eTVAN";
                    return 0;
                }
                // Unlike CapMa_LayPhanHoi, this path needs explicit codes and looks none up.
                // NhanTDInput is used here without a null check, so a null input throws and the
                // catch returns 0.
                if (NhanTDInput.ListMaThongDiep == null || (NhanTDInput.ListMaThongDiep != null && NhanTDInput.ListMaThongDiep.Count == 0))
                {
                    NhanTDOutput.error = "Không có mã thông điệp";
                    return 0;
                }
                // Each code is handled on its own and the return values are ignored; a failing
                // code only leaves text in sError, which a later code can overwrite.
                for (int i = 0; i < NhanTDInput.ListMaThongDiep.Count; i++)
                {
                    TheoLo_LayVaCapNhatThongDiep(MaSoThue, connection, NhanTDInput.ListMaThongDiep[i], NhanTDInput.PhienBanXML, ref sError, ref NhanTDOutput);
                }
                // Post-processing runs once after all codes, only when XuLySauCapMa > 0 and
                // KiemTra_CauHinh_XuLy approves for this tax code. It receives
                // DanhSachIDThanhCong, the invoice ids gathered from type-202 responses, which is
                // null when none arrived; its xError text is not reported.
                if (TruyenNhanBusiness.XuLySauCapMa > 0)
                {
                    string xError = "";
                    if (TruyenNhanBusiness.KiemTra_CauHinh_XuLy(EnumLoai_CauHinh.XuLySauCapMa, MaSoThue, ref xError) > 0)
                    {
                        TruyenNhanBusiness.EventChangeAfter_GetMCQT(MaSoThue, NhanTDOutput.DanhSachIDThanhCong, connection, ref xError);
                    }
                }
                // Failures of individual codes do not change the result; only sError and the
                // output lists show them.
                NhanTDOutput.error = sError;
                iKetQua = 1;
            }
            catch (Exception ex)
            {
                NhanTDOutput.error = ex.Message + "_TheoLo_NhanThongDiep";
                return 0;
            }
            // iKetQua is set to 1 once processing goes through.
            return iKetQua;
        }

        /// <summary>
        ///     /// Kiểm tra đkí xem có hóa có cấp mã hay chưa
        ///     // Có chạy theo danh sách gửi đi(Lấy tất cả nếu nó chưa lấy lần nào)
        ///     // Hoặc lấy mã thông điệp truyền vào
        ///     // Có truyền vào danh sách ID
        /// Lấy ra nếu trạng thái chưa nhận và lỗi thì gọi lại.Không kiểm tra trùng lặp ở đây phải kiểm tra theo xml(khác tvan 3pdg)
        /// </summary>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        /// <param name="NhanTDInput"></param>
        /// <param name="NhanTDOutput"></param>
        /// <returns></returns>
        public static int CapMa_LayPhanHoi(string MaSoThue, SqlConnection connection, clsNhanThongDiepInput NhanTDInput, ref clsNhanThongDiepOutput NhanTDOutput)
        {
            // The output is replaced at entry; sError collects per-message text.
            NhanTDOutput = new clsNhanThongDiepOutput();
            string sError = NhanTDOutput.error;
            int iKetQua = 0;
            try
            {
                if (NhanTDInput != null && !string.IsNullOrEmpty(NhanTDInput.UrlTVAN)) TruyenNhanBusiness.sUrl = NhanTDInput.UrlTVAN;
                if (NhanTDInput != null && !string.IsNullOrEmpty(NhanTDInput.PasswordTVAN)) TruyenNhanBusiness.TVANT_Password = NhanTDInput.PasswordTVAN;
                if (NhanTDInput != null && !string.IsNullOrEmpty(NhanTDInput.UsernameTVAN)) TruyenNhanBusiness.TVANT_Username = NhanTDInput.UsernameTVAN;

                /// Lấy địa chỉ gửi dữ liệu tvan
                TruyenNhanBusiness.LayCauHinh_TVAN(MaSoThue, connection);
                if (string.IsNullOrEmpty(TruyenNhanBusiness.sUrl))
                {
                    NhanTDOutput.error = "Bạn phải nhập địa chỉ lấy phản hồi eTVAN";
                    return 0;
                }
                if (string.IsNullOrEmpty(TruyenNhanBusiness.TVANT_Username))
                {
                    NhanTDOutput.error = "Bạn phải nhập tên đăng nhập lấy phản hồi eTVAN";
                    return 0;
                }
                if (string.IsNullOrEmpty(TruyenNhanBusiness.TVANT_Password))
                {
                    NhanTDOutput.error = "Bạn phải nhập mật lấy phản hồi eTVAN";
                    return 0;
                }

                // Kiểm tra đăng kí có cấp mã hay chưa lấy ra theo loại thông điệp
                List<string> ListThongDiep = new List<string>();
                // A null input is replaced by an empty one, so the lookup below runs with no
                // explicit codes and no id list.
                if (NhanTDInput == null) NhanTDInput = new clsNhanThongDiepInput();
                // Explicit codes take precedence; otherwise LayDanhSachMaThongDiep supplies
                // GuiHoaDonCapMa codes for this tax code, with DanhSachID passed along.
                if (NhanTDInput.ListMaThongDiep != null) ListThongDiep = NhanTDInput.ListMaThongDiep;
                else ListThongDiep = TruyenNhanBusiness.LayDanhSachMaThongDiep(EnumLoaiThongDiep.GuiHoaDonCapMa, MaSoThue, connection, NhanTDInput.DanhSachID, ref sError);
                // A null list with no error text counts as nothing to poll and returns 1; with
                // error text it returns 0.
                if (ListThongDiep == null)
                {
                    NhanTDOutput.error = sError;
                    if (string.IsNullOrEmpty(NhanTDOutput.error)) return 1;
                    return 0;
                }

                // iKetQua is overwritten on each pass, so the result is that of the last code, and
                // 0 for an empty list; e.g. codes returning 9 then -5 yield -5.
                for (int i = 0; i < ListThongDiep.Count; i++)
                {
                    iKetQua = CapMa_LayVaCapNhatThongDiep(MaSoThue, connection, ListThongDiep[i], NhanTDInput.PhienBanXML, ref sError, ref NhanTDOutput);
                }
                NhanTDOutput.error = sError;
            }
            catch (Exception ex)
            {
                // An exception here returns -1, whereas TheoLo_NhanThongDiep returns 0 in the same
                // case.
                NhanTDOutput.error = ex.Message + "_CapMa_LayPhanHoi";
                return -1;
            }
            return iKetQua;
        }

        /// <summary>
        /// Polls one batch by its parent code and settles the parent status from its children.
        /// Returns 1 when processed or already finished, -1 when the parent row is missing or an
        /// exception occurs, and the LayPhanHoiTVAN result when that call fails.
        /// </summary>
        private static int TheoLo_LayVaCapNhatThongDiep(string MaSoThue, SqlConnection connection, string sMaThongDiep, int iPhienBan, ref string sError, ref clsNhanThongDiepOutput TDNhanOut)
        {
            int iKetQua = 1;
            try
            {
                // Với cấp mã thì tách nó ra để xử lý
                string sSql = string.Format("SELECT * FROM TRUYEN_NHAN_THONG_BAO_GUI where MA_DV='{0}' and MA_THONG_DIEP='{1}'", ChuanHoaChuoiSql(MaSoThue), ChuanHoaChuoiSql(sMaThongDiep));
                DataSet _dataset = SqlHelper.ExecuteDataset(connection, sSql, "TRUYEN_NHAN_THONG_BAO_GUI");
                if (_dataset.Tables[0].Rows.Count == 0)
                {
                    sError = "Không có mã thông điệp: " + sMaThongDiep + " của MST: " + MaSoThue;
                    iKetQua = -1;
                    return iKetQua;
                }
                int iTrangThaiPhanHoi = Common.CheckNullInt(_dataset.Tables[0].Rows[0]["TRANG_THAI_PHAN_HOI"]);
                // A parent at 9 or above is finished and is not polled again.
                if (iTrangThaiPhanHoi >= 9) return 1;
                clsDanhSachThongDiepTraVe objDanhSachTD = new clsDanhSachThongDiepTraVe();
                int iHTTPStatus = 0;
                // One request with the batch type fills objDanhSachTD for the whole batch; each
                // child later picks the responses whose MTDTChieu equals its own code. iHTTPStatus
                // starts at 0.
                int iResult = TruyenNhanBusiness.LayPhanHoiTVAN(EnumLoaiThongDiep.GuiHoaDonCapMa_TheoLo, MaSoThue, sMaThongDiep, ref sError, ref objDanhSachTD, ref iHTTPStatus);
                if (iResult <= 0)
                {
                    // On failure the HTTP status and the error text are written to the parent row
                    // through CapNhatTrangThaiPhanHoi_ThongDiep before the failing result is
                    // returned.
                    TruyenNhanBusiness.CapNhatTrangThaiPhanHoi_ThongDiep(sMaThongDiep, iHTTPStatus, sError, connection, ref sError);
                    return iResult;
                }
                // Child rows are found through the CHAID link written by TheoLo_CapNhatDuLieuGui.
                sSql = string.Format("SELECT TRUYEN_NHAN_THONG_BAO_GUIID,MA_LOAI,MA_THONG_DIEP,TRANG_THAI_PHAN_HOI FROM TRUYEN_NHAN_THONG_BAO_GUI where MA_DV='{0}' and TRUYEN_NHAN_THONG_BAO_GUI_CHAID={1}", ChuanHoaChuoiSql(MaSoThue), _dataset.Tables[0].Rows[0]["TRUYEN_NHAN_THONG_BAO_GUIID"]);
                DataTable dTdieps = SqlHelper.ExecuteDataset(connection, sSql, "TRUYEN_NHAN_THONG_BAO_GUI").Tables[0];
                int iSoLuongTDConXuLyLoi = 0;
                for (int i = 0; i < dTdieps.Rows.Count; i++)
                {
                    /// Nếu là OK tức tất cả đã được xử lý xong rồi thì không kiểm tra nữa luôn
                    int iConTrangThaiPhanHoi = Common.CheckNullInt(dTdieps.Rows[i]["TRANG_THAI_PHAN_HOI"]);
                    // A child whose stored status is negative or at least 9 counts as settled and
                    // is skipped, so its responses are not applied a second time.
                    if (iConTrangThaiPhanHoi < 0 || iConTrangThaiPhanHoi >= 9)
                    {
                        iSoLuongTDConXuLyLoi++;
                        continue;
                    }
                    int iResultCap = TheoLo_CapNhatThongDiep(MaSoThue, connection,
                        Common.CheckNullNumberD(dTdieps.Rows[i]["TRUYEN_NHAN_THONG_BAO_GUIID"]), iPhienBan, objDanhSachTD, ref sError, ref TDNhanOut);
                    // A child reaching 9 in this pass counts as settled; negative results such as
                    // -3, -5 or -7 are not counted now, but they are saved on the child row and
                    // the check above counts them on the next poll.
                    if (iResultCap >= 9) iSoLuongTDConXuLyLoi++;
                }
                // Parent status is 9 when every child is settled, 5 when some are, otherwise 1;
                // e.g. three children with one settled give 5, with all three give 9. With no
                // child rows 0 >= 0 holds and the parent becomes 9.
                int iTrangThaiPhanHoiChung = 1;
                if (iSoLuongTDConXuLyLoi >= dTdieps.Rows.Count) iTrangThaiPhanHoiChung = 9;
                else if (iSoLuongTDConXuLyLoi > 0) iTrangThaiPhanHoiChung = 5;// Có lỗi thì cũng là nhận được phản hồi

                // The parent status is written outside any transaction, after each child has been
                // handled in its own transaction.
                sSql = string.Format("update TRUYEN_NHAN_THONG_BAO_GUI set TRANG_THAI_PHAN_HOI={0} where MA_DV='{1}' and MA_THONG_DIEP='{2}'", iTrangThaiPhanHoiChung, ChuanHoaChuoiSql(MaSoThue), ChuanHoaChuoiSql(sMaThongDiep));
                SqlHelper.ExecuteNonQuery(connection, CommandType.Text, sSql);
            }
            catch (Exception ex)
            {
                sError = ex.Message + "_TheoLo_LayVaCapNhatThongDiep";
                iKetQua = -1;
            }
            return iKetQua;
        }

        /// <summary>
        /// Polls a single message code and applies its responses to that same row; returns the
        /// value of TheoLo_CapNhatThongDiep, 1 when already finished, or -1 on an exception.
        /// </summary>
        private static int CapMa_LayVaCapNhatThongDiep(string MaSoThue, SqlConnection connection, string sMaThongDiep, int iPhienBan, ref string sError, ref clsNhanThongDiepOutput TDNhanOut)
        {
            int iKetQua = 1;
            try
            {
                // Thông điệp cấp xong phải kiểm tra ký, check hóa đơn nguồn đủ hay không
                // Vì nghiệp vụ trách nhiệm cung cấp
                string sSql = string.Format("SELECT * FROM TRUYEN_NHAN_THONG_BAO_GUI where MA_DV='{0}' and MA_THONG_DIEP='{1}'", ChuanHoaChuoiSql(MaSoThue), ChuanHoaChuoiSql(sMaThongDiep));
                DataSet _dataset = SqlHelper.ExecuteDataset(connection, sSql, "TRUYEN_NHAN_THONG_BAO_GUI");
                // When no row matches, Rows[0] throws and the catch returns -1.
                int iTrangThaiPhanHoi = Common.CheckNullInt(_dataset.Tables[0].Rows[0]["TRANG_THAI_PHAN_HOI"]);
                // A row at 9 or above returns 1 without a request.
                if (iTrangThaiPhanHoi >= 9) return 1;
                clsDanhSachThongDiepTraVe objDanhSachTD = new clsDanhSachThongDiepTraVe();
                // A request that throws keeps the current status, so the message is polled again.
                int iHTTPStatus = iTrangThaiPhanHoi;
                int iResult = TruyenNhanBusiness.LayPhanHoiTVAN(EnumLoaiThongDiep.GuiHoaDonCapMa, MaSoThue, sMaThongDiep, ref sError, ref objDanhSachTD, ref iHTTPStatus);
                if (iResult <= 0)
                {
                    TruyenNhanBusiness.CapNhatTrangThaiPhanHoi_ThongDiep(sMaThongDiep, iHTTPStatus, sError, connection, ref sError);
                    return iResult;
                }
                // The row's own id is passed, so TheoLo_CapNhatThongDiep matches responses against
                // this message code.
                iKetQua = TheoLo_CapNhatThongDiep(MaSoThue, connection, Common.CheckNullNumberD(_dataset.Tables[0].Rows[0]["TRUYEN_NHAN_THONG_BAO_GUIID"]), iPhienBan, objDanhSachTD, ref sError, ref TDNhanOut);
            }
            catch (Exception ex)
            {
                sError = ex.Message + "_CapMa_LayVaCapNhatThongDiep";
                iKetQua = -1;
            }
            return iKetQua;
        }

        /// <summary>
        /// update kết quả sau cấp mã lên DB
        /// </summary>
        /// <param name="MaSoThue"></param>
        /// <param name="connection"></param>
        /// <param name="IDThongDiep"></param>
        /// <param name="iPhienBan"></param>
        /// <param name="objDanhSachTD"></param>
        /// <param name="sError"></param>
        /// <param name="TDNhanOut"></param>
        /// <returns></returns>
        private static int TheoLo_CapNhatThongDiep(string MaSoThue, SqlConnection connection, decimal IDThongDiep, int iPhienBan, clsDanhSachThongDiepTraVe objDanhSachTD, ref string sError, ref clsNhanThongDiepOutput TDNhanOut)
        {
            int iKetQua = 1;
            try
            {
                // Reads the row's message code, scoped to this tax code; a missing row makes
                // Rows[0] throw, and the outer catch returns -1.
                string sSql = string.Format("SELECT TRUYEN_NHAN_THONG_BAO_GUIID,MA_THONG_DIEP FROM TRUYEN_NHAN_THONG_BAO_GUI where MA_DV='{0}' and TRUYEN_NHAN_THONG_BAO_GUIID={1}", ChuanHoaChuoiSql(MaSoThue), IDThongDiep);
                DataSet _dataset = SqlHelper.ExecuteDataset(connection, sSql, "TRUYEN_NHAN_THONG_BAO_GUI");
                // Kiem tra là có thông điệp nào đó phản hồi về hợp lệ hay không, nếu có phải xử lý hóa đơn điện tử theo đúng quy trình
                string sMaThongDiep = _dataset.Tables[0].Rows[0]["MA_THONG_DIEP"].ToString();
                // Only responses whose MTDTChieu equals this row's code apply; with none, 0 is
                // returned and nothing is written.
                List<clsThongDiepNhan> ItemsThongDiepNhan = objDanhSachTD.ThongDiep.Where(a => a.MTDTChieu == sMaThongDiep).ToList();
                if (ItemsThongDiepNhan.Count == 0) return 0;
                /// Lấy ID nghiệp vụ
                List<decimal> ListID = TruyenNhanBusiness.LayDanhSachIDNghiepVu(EnumLoaiThongDiep.GuiHoaDonCapMa, MaSoThue, connection, sMaThongDiep);
                if (ListID.Count == 0)
                {
                    sError = "Không lấy được danh sách nghiệp vụ";
                    return 0;
                }
                string sIDList = "", sSqlHoaDon = "";
                for (int r = 0; r < ListID.Count; r++) sIDList = sIDList + ListID[r].ToString() + ",";
                sIDList = sIDList.Substring(0, sIDList.Length - 1);
                // TrangThaiPhanHoi and sThongDiepPhanHoi keep whatever the last processed response
                // set, and that pair is saved on the send row after the loop; e.g. a 204 followed
                // by a 202 leaves 9.
                int TrangThaiPhanHoi = 0;
                string sThongDiepPhanHoi = "";
                string sSqlCapNhat = "";
                List<clsThongTinHoaDon> ListIDDaNhan = new List<clsThongTinHoaDon>();
                /// Bắt đầu xử lý
                DateTime dNgayNhan = DateTime.Now;
                // All writes for this row share one RepeatableRead transaction named
                // TRAN_LAY_KQ_TD_LO; BeginTransaction needs an open connection, and this method
                // does not open it.
                using (SqlTransaction tran = connection.BeginTransaction(IsolationLevel.RepeatableRead, "TRAN_LAY_KQ_TD_LO"))
                {
                    try
                    {
                        // The full send row is read again inside the transaction so the response
                        // times, contents and final status can be saved through the DataSet.
                        sSql = string.Format("SELECT * FROM TRUYEN_NHAN_THONG_BAO_GUI where MA_DV='{0}' and TRUYEN_NHAN_THONG_BAO_GUIID={1}", ChuanHoaChuoiSql(MaSoThue), IDThongDiep);
                        DataSet d = SqlHelper.ExecuteDataset(tran, sSql, "TRUYEN_NHAN_THONG_BAO_GUI");

                        for (int i = 0; i < ItemsThongDiepNhan.Count; i++)
                        {
                            //Update bảng gửi
                            int iIndexStart = ItemsThongDiepNhan[i].XmlData.IndexOf("<TDiep>");
                            int iIndexEnd = ItemsThongDiepNhan[i].XmlData.LastIndexOf("</TDiep>");
                            /// Cắt lấy </TDiep>
                            ItemsThongDiepNhan[i].XmlData = ItemsThongDiepNhan[i].XmlData.Substring(iIndexStart, iIndexEnd - iIndexStart + 8);

                            // The response date is used for THOI_GIAN_TRUYEN_NHAN in the SQL
                            // below; DateTime.Now is only the starting value before the first
                            // response.
                            dNgayNhan = ItemsThongDiepNhan[i].NgayNhan;
                            XmlDocument xmldoc = new XmlDocument();
                            xmldoc.LoadXml(ItemsThongDiepNhan[i].XmlData);
                            // Type -1 sets status -3; the MTa text becomes the notice for every
                            // listed invoice, each invoice is copied into DHOADON_CAPMA_LOI with
                            // -3, and DHOADON gets -3. A missing MTa node throws and rolls back.
                            if (ItemsThongDiepNhan[i].MLTDiep == -1)
                            {
                                TrangThaiPhanHoi = -3;
                                d.Tables[0].Rows[0]["THOI_GIAN_PH_TVAN_NV"] = dNgayNhan;
                                d.Tables[0].Rows[0]["NOI_DUNG_PH_TVAN"] = clsLZ4.NenDuLieu(Encoding.UTF8.GetBytes(ItemsThongDiepNhan[i].XmlData));
                                // Trường hợp này không tách được từung ID thành list thì đành update 1 luôn
                                sThongDiepPhanHoi = xmldoc.SelectSingleNode("TDiep/DLieu/MTa").InnerText;
                                sSqlCapNhat = string.Format(" insert into DHOADON_CAPMA_LOI(DHOADONID,MAU_SO,KY_HIEU,BEN_BAN_MA_DV,SO_HOA_DON, NGAY_HOA_DON,NGAY_LOI,TRANG_THAI_TRUYEN_NHAN)\r\n                            select DHOADONID,MAU_SO,KY_HIEU,BEN_BAN_MA_DV,SO_HOA_DON, NGAY_HOA_DON, getdate(),-3 from DHOADON where  DHOADONID in ({2}); UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN =-3,THONG_BAO_TRUYEN_NHAN=N'{0}',THOI_GIAN_TRUYEN_NHAN ='{1}' where DHOADONID in ({2}) ", ChuanHoaChuoiSql(sThongDiepPhanHoi), dNgayNhan.ToString("yyyy-MM-dd HH:mm:ss"), sIDList);
                                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sSqlCapNhat);
                                iKetQua = -3;
                            }
                            else if (ItemsThongDiepNhan[i].MLTDiep == 999)
                            {
                                TrangThaiPhanHoi = 5;
                                iKetQua = 5;
                                d.Tables[0].Rows[0]["THOI_GIAN_PH_THUE_KT"] = ItemsThongDiepNhan[i].NgayNhan;
                                d.Tables[0].Rows[0]["NOI_DUNG_PH_THUE_KT"] = clsLZ4.NenDuLieu(Encoding.UTF8.GetBytes(ItemsThongDiepNhan[i].XmlData));
                                XmlNode nodeInfoInvoice = xmldoc.SelectSingleNode("TDiep/DLieu/TBao/TTTNhan");
                                // TTTNhan must exist, otherwise InnerText throws and the
                                // transaction is rolled back.
                                if (Common.CheckNullInt(nodeInfoInvoice.InnerText) == 1)
                                {
                                    TrangThaiPhanHoi = -5;
                                    // Without DSLDo a fixed notice is used and no entry is added
                                    // to DanhSachLoi.
                                    if (xmldoc.SelectSingleNode("TDiep/DLieu/TBao/DSLDo") == null) sThongDiepPhanHoi = "Lỗi không có lý do phản hồi từ cơ quan thuế";
                                    else
                                    {
                                        if (TDNhanOut.DanhSachLoi == null) TDNhanOut.DanhSachLoi = new List<clsThongTinLoi>();
                                        clsThongTinLoi objThongTinLoi = new clsThongTinLoi();
                                        objThongTinLoi.MaThongDiep = sMaThongDiep;
                                        objThongTinLoi.Chitiet = new List<clsChiTietLoi>();
                                        // Each reason adds MLoi and MTa to the error list and MTa
                                        // plus a dash to the notice; e.g. reasons A and B give
                                        // A-B-.
                                        foreach (XmlNode _node in xmldoc.SelectSingleNode("TDiep/DLieu/TBao/DSLDo").ChildNodes)
                                        {
                                            clsChiTietLoi rs = new clsChiTietLoi();
                                            rs.MaLoi = _node.SelectSingleNode("MLoi").InnerText;
                                            rs.MoTa = _node.SelectSingleNode("MTa").InnerText;
                                            objThongTinLoi.Chitiet.Add(rs);
                                            sThongDiepPhanHoi = sThongDiepPhanHoi + rs.MoTa + "-";
                                        }
                                        TDNhanOut.DanhSachLoi.Add(objThongTinLoi);
                                    }
                                    // Same copy-then-update pair as the -1 branch, with status -5
                                    // and the collected notice.
                                    sSqlCapNhat = string.Format(" insert into DHOADON_CAPMA_LOI(DHOADONID,MAU_SO,KY_HIEU,BEN_BAN_MA_DV,SO_HOA_DON, NGAY_HOA_DON,NGAY_LOI,TRANG_THAI_TRUYEN_NHAN)\r\n                            select DHOADONID,MAU_SO,KY_HIEU,BEN_BAN_MA_DV,SO_HOA_DON, NGAY_HOA_DON, getdate(),-5 from DHOADON where  DHOADONID in ({2}); UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN =-5,THONG_BAO_TRUYEN_NHAN=N'{0}',THOI_GIAN_TRUYEN_NHAN ='{1}' where DHOADONID in ({2}) ", ChuanHoaChuoiSql(sThongDiepPhanHoi), dNgayNhan.ToString("yyyy-MM-dd HH:mm:ss"), sIDList);
                                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sSqlCapNhat);
                                    iKetQua = -5;
                                }

                            }
                            else if (ItemsThongDiepNhan[i].MLTDiep == 204)
                            {
                                TrangThaiPhanHoi = 7;
                                iKetQua = 7;
                                d.Tables[0].Rows[0]["THOI_GIAN_PH_THUE_TIEP_NHAN"] = ItemsThongDiepNhan[i].NgayNhan;
                                d.Tables[0].Rows[0]["NOI_DUNG_PH_THUE_TIEP_NHAN"] = clsLZ4.NenDuLieu(Encoding.UTF8.GetBytes(ItemsThongDiepNhan[i].XmlData));
                                XmlNode xmlNodeThongBao = xmldoc.SelectSingleNode("TDiep/DLieu/TBao");
                                int loaiThongBao = Common.CheckNullInt(xmlNodeThongBao.SelectSingleNode("DLTBao/LTBao").InnerText);
                                // Nếu là lỗi thì update xuống và dừng quá trình
                                if (loaiThongBao == 1)
                                {
                                    TrangThaiPhanHoi = -7;
                                    if (TDNhanOut.DanhSachLoi == null) TDNhanOut.DanhSachLoi = new List<clsThongTinLoi>();
                                    clsThongTinLoi objThongTinLoi = new clsThongTinLoi();
                                    objThongTinLoi.MaThongDiep = sMaThongDiep;
                                    objThongTinLoi.Chitiet = new List<clsChiTietLoi>();
                                    // DSLDo must exist here, unlike in the 999 branch; each reason
                                    // appends MTLoi, a dash and HDXLy with no separator between
                                    // reasons, e.g. (A, x) and (B, empty) give A-xB-.
                                    foreach (XmlNode _node in xmlNodeThongBao.SelectSingleNode("DLTBao/LCMa/DSLDo").ChildNodes)
                                    {
                                        clsChiTietLoi rs = new clsChiTietLoi();
                                        rs.MaLoi = _node.SelectSingleNode("MLoi").InnerText;
                                        rs.MoTa = _node.SelectSingleNode("MTLoi").InnerText;
                                        rs.HDXLy = _node.SelectSingleNode("HDXLy") != null ? _node.SelectSingleNode("HDXLy").InnerText : "";
                                        objThongTinLoi.Chitiet.Add(rs);
                                        sThongDiepPhanHoi = sThongDiepPhanHoi + rs.MoTa + "-" + rs.HDXLy;
                                    }
                                    TDNhanOut.DanhSachLoi.Add(objThongTinLoi);
                                    sSqlCapNhat = string.Format(" insert into DHOADON_CAPMA_LOI(DHOADONID,MAU_SO,KY_HIEU,BEN_BAN_MA_DV,SO_HOA_DON, NGAY_HOA_DON,NGAY_LOI,TRANG_THAI_TRUYEN_NHAN)\r\n                                 select DHOADONID,MAU_SO,KY_HIEU,BEN_BAN_MA_DV,SO_HOA_DON, NGAY_HOA_DON, getdate(),-7 from DHOADON where  DHOADONID in ({2}); UPDATE DHOADON set TRANG_THAI_TRUYEN_NHAN =-7,THONG_BAO_TRUYEN_NHAN=N'{0}',THOI_GIAN_TRUYEN_NHAN ='{1}' where DHOADONID in ({2}) ", ChuanHoaChuoiSql(sThongDiepPhanHoi), dNgayNhan.ToString("yyyy-MM-dd HH:mm:ss"), sIDList);
                                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sSqlCapNhat);
                                    iKetQua = -7;
                                }
                            }
                            else if (ItemsThongDiepNhan[i].MLTDiep == 202)
                            {
                                TrangThaiPhanHoi = 9;
                                iKetQua = 9;
                                d.Tables[0].Rows[0]["THOI_GIAN_PH_THUE_CHAP_NHAN"] = ItemsThongDiepNhan[i].NgayNhan;
                                d.Tables[0].Rows[0]["NOI_DUNG_PH_THUE_CHAP_NHAN"] = clsLZ4.NenDuLieu(Encoding.UTF8.GetBytes(ItemsThongDiepNhan[i].XmlData));
                                XmlNode nodeHoaDon = xmldoc.SelectSingleNode("TDiep/DLieu/HDon");
                                // Images are made only when SuDungBarcode > 0 and
                                // KiemTra_CauHinh_XuLy approves BarCode for this tax code.
                                if (TruyenNhanBusiness.SuDungBarcode > 0)
                                {
                                    string xError = "";
                                    if (TruyenNhanBusiness.KiemTra_CauHinh_XuLy(EnumLoai_CauHinh.BarCode, MaSoThue, ref xError) > 0)
                                    {
                                        XmlNode xmlNodettkhac = nodeHoaDon.SelectSingleNode("DLHDon/TTKhac");
                                        if (xmlNodettkhac != null)
                                        {
                                            XmlNode xmlQRCode = null;
                                            foreach (XmlNode xmlNodettk in xmlNodettkhac.ChildNodes)
                                            {
                                                // TTruong is matched by substring after ToUpper, so
                                                // the match ignores case, and a name containing both
                                                // BARCODE and QRCODE passes through both blocks.
                                                // Every TTKhac child needs TTruong and DLieu nodes,
                                                // or the access throws.
                                                if (xmlNodettk.SelectSingleNode("TTruong").InnerText.ToUpper().IndexOf("BARCODE") >= 0)
                                                {// Có chứa chuỗi barcode
                                                    #region Lưu barcode
                                                    // All images share one QRBARCODE_IMAGE element,
                                                    // created when first needed; each non-empty DLieu
                                                    // child becomes an element of the same name holding
                                                    // the GenBarcode output.
                                                    if (xmlQRCode == null) xmlQRCode = xmldoc.CreateElement("QRBARCODE_IMAGE");
                                                    foreach (XmlNode xmlNodek in xmlNodettk.SelectSingleNode("DLieu").ChildNodes)
                                                    {
                                                        if (!string.IsNullOrEmpty(xmlNodek.InnerText))
                                                        {
                                                            XmlNode xmlDLieuTheHien = xmldoc.CreateElement(xmlNodek.Name);
                                                            string sError1 = "";
                                                            xmlDLieuTheHien.InnerText = clsBarQRCode.GenBarcode(xmlNodek.InnerText, ref sError1);
                                                            // An empty result rolls back everything done for
                                                            // this row and returns 0 at once, so none of its
                                                            // responses are saved.
                                                            if (string.IsNullOrEmpty(xmlDLieuTheHien.InnerText))
                                                            {
                                                                sError = sError1 + "_LayVaCapNhatThongDiep_Lo_BarQr";
                                                                tran.Rollback("TRAN_LAY_KQ_TD_LO");
                                                                return 0;
                                                            }
                                                            xmlQRCode.AppendChild(xmlDLieuTheHien);
                                                        }
                                                    }
                                                    #endregion
                                                }
                                                if (xmlNodettk.SelectSingleNode("TTruong").InnerText.ToUpper().IndexOf("QRCODE") >= 0)
                                                {// Có chứa chuỗi qrcode
                                                    #region Lưu qrcode
                                                    if (xmlQRCode == null) xmlQRCode = xmldoc.CreateElement("QRBARCODE_IMAGE");
                                                    foreach (XmlNode xmlNodek in xmlNodettk.SelectSingleNode("DLieu").ChildNodes)
                                                    {
                                                        if (!string.IsNullOrEmpty(xmlNodek.InnerText))
                                                        {
                                                            XmlNode xmlDLieuTheHien = xmldoc.CreateElement(xmlNodek.Name);
                                                            string sError1 = "";
                                                            // Same handling as the barcode block, with GenQRCode
                                                            // producing the content.
                                                            xmlDLieuTheHien.InnerText = clsBarQRCode.GenQRCode(xmlNodek.InnerText, ref sError1);
                                                            if (string.IsNullOrEmpty(xmlDLieuTheHien.InnerText))
                                                            {
                                                                sError = sError1 + "_LayVaCapNhatThongDiep_Lo_BarQr";
                                                                tran.Rollback("TRAN_LAY_KQ_TD_LO");
                                                                return 0;
                                                            }
                                                            xmlQRCode.AppendChild(xmlDLieuTheHien);
                                                        }
                                                    }
                                                    #endregion
                                                }
                                            }
                                            // The image element is appended to HDon, so it becomes
                                            // part of the invoice XML stored below.
                                            if (xmlQRCode != null) nodeHoaDon.AppendChild(xmlQRCode);
                                        }
                                    }
                                }
                                // With iPhienBan 2 the results go to DHOADON and
                                // DHOADON_DIENTU_FILE, with 1 to DHOADON and DHOADON_DIEN_TU; any
                                // other value updates no invoice table but still reports the ids
                                // as successful.
                                if (iPhienBan == 2)
                                {
                                    sSqlHoaDon = string.Format("SELECT * FROM DHOADON WHERE DHOADONID in ({0}) ", sIDList);
                                    DataSet dHoaDon = SqlHelper.ExecuteDataset(tran, sSqlHoaDon, "DHOADON");
                                    // Only Rows[0] of the returned invoices is changed.
                                    dHoaDon.Tables[0].Rows[0]["TRANG_THAI_TRUYEN_NHAN"] = TrangThaiPhanHoi;
                                    dHoaDon.Tables[0].Rows[0]["THOI_GIAN_TRUYEN_NHAN"] = DateTime.Now;
                                    dHoaDon.Tables[0].Rows[0]["IS_BEN_BAN_KY_SO"] = 1;
                                    // MCCQT must be present under HDon, or this throws and the
                                    // transaction is rolled back.
                                    dHoaDon.Tables[0].Rows[0]["SO_XAC_THUC"] = nodeHoaDon.SelectSingleNode("MCCQT").InnerText;
                                    dHoaDon.Tables[0].Rows[0]["TRANG_THAI_HOA_DON"] = (int)EnumInvoiceStatus.AdjustInvoice;
                                    SqlHelper.UpdateDataSet(sSqlHoaDon, "DHOADON", dHoaDon, tran);
                                    // When the invoice has an original (DHOADONID_GOC > 0), the
                                    // original is updated: AdjustDelete gives Adjust with
                                    // NotSendTVAN, AdjustDeleteReplace gives AdjustCoupon with
                                    // TRANG_THAI 0, and any other value gives 1 with 0.
                                    if (Common.CheckNullNumberD(dHoaDon.Tables[0].Rows[0]["DHOADONID_GOC"]) > 0)
                                    {
                                        int iTrangThaiDC = Common.CheckNullInt(dHoaDon.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"]);
                                        int iTrangThai = 0, iTrangThaiDieuChinhGoc = 1;
                                        if (iTrangThaiDC == (int)EnumAdjustType.AdjustDelete)
                                        {
                                            iTrangThaiDieuChinhGoc = (int)EnumAdjustType.Adjust;
                                            iTrangThai = (int)EnumInvoiceStatus.NotSendTVAN;
                                        }
                                        if (iTrangThaiDC == (int)EnumAdjustType.AdjustDeleteReplace) iTrangThaiDieuChinhGoc = (int)EnumAdjustType.AdjustCoupon;
                                        string sSqlDieuChinh = string.Format("UPDATE DHOADON set TRANG_THAI_DIEU_CHINH ={0},TRANG_THAI={1} where DHOADONID={2}", iTrangThaiDieuChinhGoc, iTrangThai, dHoaDon.Tables[0].Rows[0]["DHOADONID_GOC"]);
                                        SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sSqlDieuChinh);
                                    }
                                    sSqlHoaDon = string.Format("SELECT * FROM DHOADON_DIENTU_FILE WHERE DHOADONID in ({0} )", sIDList);
                                    dHoaDon = SqlHelper.ExecuteDataset(tran, sSqlHoaDon, "DHOADON_DIENTU_FILE");
                                    // Updates the existing file row or adds one; DHOADONID is set
                                    // from the id list text, which is a single id when only one
                                    // invoice is listed, and the content is the HDon XML
                                    // compressed by ConvertCompress.
                                    if (dHoaDon.Tables[0].Rows.Count == 0) dHoaDon.Tables[0].Rows.Add();
                                    dHoaDon.Tables[0].Rows[0]["DHOADONID"] = sIDList;
                                    dHoaDon.Tables[0].Rows[0]["NOI_DUNG"] = CommonFunction.ConvertCompress(nodeHoaDon.OuterXml);
                                    SqlHelper.UpdateDataSet(sSqlHoaDon, "DHOADON_DIENTU_FILE", dHoaDon, tran);
                                }
                                else if (iPhienBan == 1)
                                {
                                    // Version 1 sets SELLER_IS_SIGN on DHOADON and keeps MCCQT,
                                    // the adjustment data and the uncompressed HDon XML on
                                    // DHOADON_DIEN_TU, which must already hold a row for the
                                    // invoice or Rows[0] throws.
                                    sSqlHoaDon = string.Format("SELECT * FROM DHOADON WHERE DHOADONID in ({0}) ", sIDList);
                                    DataSet dHoaDon = SqlHelper.ExecuteDataset(tran, sSqlHoaDon, "DHOADON");
                                    dHoaDon.Tables[0].Rows[0]["TRANG_THAI_TRUYEN_NHAN"] = TrangThaiPhanHoi;
                                    dHoaDon.Tables[0].Rows[0]["THOI_GIAN_TRUYEN_NHAN"] = DateTime.Now;
                                    dHoaDon.Tables[0].Rows[0]["SELLER_IS_SIGN"] = 1;
                                    SqlHelper.UpdateDataSet(sSqlHoaDon, "DHOADON", dHoaDon, tran);
                                    sSqlHoaDon = string.Format("SELECT * FROM DHOADON_DIEN_TU WHERE DHOADONID in ({0}) ", sIDList);
                                    dHoaDon = SqlHelper.ExecuteDataset(tran, sSqlHoaDon, "DHOADON_DIEN_TU");
                                    dHoaDon.Tables[0].Rows[0]["SO_XAC_THUC"] = nodeHoaDon.SelectSingleNode("MCCQT").InnerText;
                                    if (Common.CheckNullNumberD(dHoaDon.Tables[0].Rows[0]["DHOADONID_GOC"]) > 0)
                                    {
                                        int iTrangThaiDC = Common.CheckNullInt(dHoaDon.Tables[0].Rows[0]["TRANG_THAI_DIEU_CHINH"]);
                                        int iTrangThai = 0, iTrangThaiDieuChinhGoc = 1;
                                        if (iTrangThaiDC == (int)EnumAdjustType.AdjustDelete)
                                        {
                                            iTrangThaiDieuChinhGoc = (int)EnumAdjustType.Adjust;
                                            iTrangThai = (int)EnumInvoiceStatus.NotSendTVAN;
                                        }
                                        if (iTrangThaiDC == (int)EnumAdjustType.AdjustDeleteReplace) iTrangThaiDieuChinhGoc = (int)EnumAdjustType.AdjustCoupon;
                                        // Here the original's adjustment status goes to
                                        // DHOADON_DIEN_TU and TRANG_THAI to DHOADON in one batch,
                                        // using the same mapping as version 2.
                                        string sSqlDieuChinh = string.Format("UPDATE DHOADON_DIEN_TU set TRANG_THAI_DIEU_CHINH ={0} where DHOADONID={1}; update dhoadon set TRANG_THAI ={2} where DHOADONID={1};", iTrangThaiDieuChinhGoc, dHoaDon.Tables[0].Rows[0]["DHOADONID_GOC"], iTrangThai);
                                        SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sSqlDieuChinh);
                                    }
                                    dHoaDon.Tables[0].Rows[0]["NOI_DUNG"] = nodeHoaDon.OuterXml;
                                    SqlHelper.UpdateDataSet(sSqlHoaDon, "DHOADON_DIEN_TU", dHoaDon, tran);
                                }
                                /// Lưu lại danh sách thông điệp phản hồi thành công
                                if (TDNhanOut.DanhSachIDThanhCong == null) TDNhanOut.DanhSachIDThanhCong = new List<decimal>();
                                for (int h = 0; h < ListID.Count; h++) TDNhanOut.DanhSachIDThanhCong.Add(ListID[h]);
                            }
                        }
                        /// Update trạng thái hóa đơn lên dữ liệu gửi
                        d.Tables[0].Rows[0]["TRANG_THAI_PHAN_HOI"] = TrangThaiPhanHoi;
                        d.Tables[0].Rows[0]["THONG_BAO_PHAN_HOI"] = sThongDiepPhanHoi;
                        SqlHelper.UpdateDataSet(sSql, "TRUYEN_NHAN_THONG_BAO_GUI", d, tran);
                        // The commit covers the send-row update and every invoice change made
                        // above.
                        tran.Commit();
                    }
                    catch (Exception ex)
                    {
                        sError = ex.Message + "_TheoLo_CapNhatThongDiep";
                        // On a failure inside the transaction, the error is set and everything is
                        // rolled back. -1 is returned.
                        tran.Rollback("TRAN_LAY_KQ_TD_LO");
                        iKetQua = -1;
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures before the transaction, such as a missing send row, return -1 with the
                // bare exception message.
                sError = ex.Message;
                iKetQua = -1;
            }
            return iKetQua;
        }
    }
}
