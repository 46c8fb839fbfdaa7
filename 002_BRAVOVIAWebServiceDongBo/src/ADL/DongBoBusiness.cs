/*
 * Writes invoice data into SQL Server and reads back pending sync work, using static methods only.
 * The data covers DHOADON with its file and attachment tables, templates, DHOADON_BIENBAN records,
 * imported bills and branches. Most save methods share one shape: build an IN list of GUIDs from
 * the incoming DataSet with SqlEscape, load the matching rows inside a RepeatableRead transaction,
 * pass incoming and loaded data to the Common fill helpers, write back through SqlHelper, then
 * read the key from the first row. SaveDongBoHoaDon and SaveDongBoBill then copy that key into
 * child rows. Methods in the CONNECTION DES region work on a connection the caller passes in, not
 * one from Common.CreateSqlConnection. The flag updaters and list readers run single statements
 * without a transaction and turn errors into a logged 0, an empty object or "E".
 */
using System;
using System.Data;
using System.Data.SqlClient;
using BRAVOVIA.ServiceDongBo;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Web;

namespace BRAVOVIA.WebServiceDongBo.ADL
{
    /// <summary>
    /// Holds no per-call state; each database method gets its connection from
    /// Common.CreateSqlConnection or from its connDes argument.
    /// </summary>
    public class DongBoBusiness
    {
        #region SQL

        /// <summary>
        /// Writes incoming invoice header rows, matched to stored ones by GUID_DHOADON, then their
        /// DHOADON_FILE rows and, when DataCT is set, DHOADON_CT_KEM rows, all in one transaction.
        /// Returns the DHOADONID of the first header row, or 0 when UpdateDatasetGetID reports no
        /// rows written; exceptions are logged, rolled back and rethrown.
        /// </summary>
        public static decimal SaveDongBoHoaDon(DongBoHoaDonRequest obj)
        {
            var proName = "SaveDongBoHoaDon";
            var dHoaDonId = new decimal(0);
            var whereClause = "";
            // Builds a quoted, comma-separated list: GUIDs a and b give "'a','b',", and the
            // trailing comma is cut below to make " WHERE GUID_DHOADON in('a','b')".
            for (var i = 0; i < obj.DataHoaDon.Tables[0].Rows.Count; i++)
            {
                whereClause += "'" + SqlEscape(obj.DataHoaDon.Tables[0].Rows[i]["GUID_DHOADON"]) + "',";
            }
            if (whereClause.Length > 0)
            {
                whereClause = whereClause.Substring(0, whereClause.Length - 1);
                whereClause = " WHERE GUID_DHOADON in(" + whereClause + ")";
            }
            else
            {
                // With no incoming rows the query still runs but returns an empty table, so the
                // fill helper still gets the DHOADON column layout.
                whereClause = " where 1=0";
            }
            var sql = "Select * from DHOADON " + whereClause;
            // BeginTransaction is called on the result at once, so the connection must come back
            // already open; the finally block below closes it.
            var conn = ServiceDongBo.Common.CreateSqlConnection();
            // RepeatableRead keeps the rows read by the SELECT locked until the transaction ends,
            // so no other session can update them between the read and the write back.
            using (var tran = conn.BeginTransaction(IsolationLevel.RepeatableRead, proName))
            {
                {
                    try
                    {
                        var ds = SqlHelper.ExecuteDataset(tran, sql, "DHOADON");
                        var insert = false;
                        // The flag must be taken before the fill call, because afterwards the
                        // table holds the incoming rows and the count no longer shows whether the
                        // invoice was already stored.
                        if (ds.Tables[0].Rows.Count == 0) insert = true;
                        ServiceDongBo.Common.FillDataSetOnly_ExistData(obj.DataHoaDon, ref ds, "GUID_DHOADON");
                        // For a new invoice, the DHOADONID of the first row is set to 0 before
                        // UpdateDatasetGetID writes it, replacing whatever the sender's row
                        // carried. If the incoming table is empty too, Rows[0] throws and the
                        // catch rolls back.
                        if (insert)
                            ds.Tables[0].Rows[0]["DHOADONID"] = 0;
                        // The key is read from the first row after this call, so that row must
                        // hold the stored DHOADONID once the call returns.
                        var iUpdate = SqlHelper.UpdateDatasetGetID(sql, "DHOADON", ds, tran);
                        // When nothing was written, no commit happens: the finally block closes
                        // the connection with the transaction still pending, which rolls it back,
                        // and 0 is returned.
                        if (iUpdate > 0)
                        {
                            dHoaDonId = Common.CheckNullNumberD(ds.Tables[0].Rows[0]["DHOADONID"]);
                            // Reuses the same GUID filter, so DHOADON_FILE rows are matched to the
                            // request by GUID_DHOADON, not by the new ID.
                            sql = "Select * from DHOADON_FILE " + whereClause;
                            var d2 = SqlHelper.ExecuteDataset(tran, sql, "DHOADON_FILE");
                            ServiceDongBo.Common.FillDataSetOnly_ExistData(obj.DataFile, ref d2, "GUID_DHOADON");
                            // Every file row, loaded or incoming, gets the header's key: with two
                            // file rows and header ID 57, both end up with DHOADONID 57.
                            foreach (DataRow r in d2.Tables[0].Rows)
                            {
                                r["DHOADONID"] = dHoaDonId;
                            }
                            SqlHelper.UpdateDataset(sql, "DHOADON_FILE", d2, tran);

                            if (obj.DataCT != null)
                            {
                                // Clears every DHOADON_CT_KEM row under this invoice first,
                                // including any that dongBoFile added, so the attachment set after
                                // this block comes only from DataCT.
                                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, @"delete DHOADON_CT_KEM where dhoadonid = " + dHoaDonId );
                                // Because of the delete above, this SELECT only returns rows with
                                // these GUIDs whose DHOADONID is not this invoice's.
                                sql = "Select * from DHOADON_CT_KEM " + whereClause;
                                var d3 = SqlHelper.ExecuteDataset(tran, sql, "DHOADON_CT_KEM");
                                ServiceDongBo.Common.FillDataSetOnly_ExistData(obj.DataCT, ref d3, "GUID_DHOADON");
                                foreach (DataRow r in d3.Tables[0].Rows)
                                {
                                    r["DHOADONID"] = dHoaDonId;
                                    // Clears DHOADON_CT_KEMID on every row, so no key value from
                                    // the sender or from a loaded row goes into the write.
                                    r["DHOADON_CT_KEMID"] = DBNull.Value;
                                }
                                SqlHelper.UpdateDataset(sql, "DHOADON_CT_KEM", d3, tran);
                                // After the write, removes this invoice's rows whose da_ky is 0 or
                                // NULL. If DataCT had three rows and one had DA_KY 1, only that
                                // one remains.
                                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, @"delete DHOADON_CT_KEM where dhoadonid = " + dHoaDonId + " and ISNULL(da_ky,0) = 0");
                            }
                            
                            // The commit is inside the iUpdate check, so a header write that
                            // reports 0 rows skips the file and attachment steps and commits
                            // nothing.
                            tran.Commit();
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggerUtil.Error("SaveDongBoHoaDon", ex.Message + "-" + ex.StackTrace);
                        tran.Rollback(proName);
                        throw ex;
                    }
                    finally
                    {
                        conn.Close();
                    }
                }
            }
            // Returns 0 when nothing was written; any exception escapes instead of a return value.
            return dHoaDonId;
        }


        /// <summary>
        /// Adds one attachment row for the invoice with the given GUID. The file is stored as a
        /// Base64 string, its raw byte length goes into DUNG_LUONG, and DA_KY starts at 0. Returns
        /// true after commit and false on any exception, for example an unknown GUID or a null
        /// noidung.
        /// </summary>
        public static bool dongBoFile(string guid_dhoadon, string filename, string loai, string duongdan, byte[] noidung,string nguoitao)
        {
            try
            {
                using (var conn = ServiceDongBo.Common.CreateSqlConnection())
                using (var tran = conn.BeginTransaction(IsolationLevel.RepeatableRead, "CreateFile"))
                {
                    // Rows[0] on the next lines throws when no invoice has this GUID; the catch
                    // turns that into false.
                    var dsHd = SqlHelper.ExecuteDataset(tran, "select * from dhoadon where guid_dhoadon = '" + SqlEscape(guid_dhoadon) + "'", "dhoadon");
                    // 1=0 loads only the column layout, giving an empty table to add the new row
                    // to.
                    var ds = SqlHelper.ExecuteDataset(tran, "select * from dhoadon_ct_kem where 1=0 ", "dhoadon_ct_kem");

                    ds.Tables[0].Rows.Add();
                    ds.Tables[0].Rows[0]["dhoadonid"] = dsHd.Tables[0].Rows[0]["dhoadonid"];
                    ds.Tables[0].Rows[0]["LOAI_CT"] = loai;
                    ds.Tables[0].Rows[0]["TEN_FILE"] = filename;
                    ds.Tables[0].Rows[0]["DUONG_DAN"] = duongdan;
                    // For noidung of 3 bytes, DUNG_LUONG is 3 while NOI_DUNG holds 4 Base64
                    // characters.
                    ds.Tables[0].Rows[0]["DUNG_LUONG"] = noidung.Length;
                    ds.Tables[0].Rows[0]["NOI_DUNG"] = Convert.ToBase64String(noidung);
                    ds.Tables[0].Rows[0]["NGAY_TAO"] = DateTime.Now;
                    ds.Tables[0].Rows[0]["GUID_DHOADON"] = guid_dhoadon;
                    // A row added here with DA_KY 0 is deleted the next time SaveDongBoHoaDon runs
                    // for this invoice with DataCT set.
                    ds.Tables[0].Rows[0]["DA_KY"] = 0;

                    SqlHelper.UpdateDataset("select * from dhoadon_ct_kem where 1=0", "DHOADON_CT_KEM", ds, tran);
                    tran.Commit();
                }


                return true;
            }
            catch (Exception)
            {
                return false;
            }

        }

        /// <summary>
        /// Writes template rows matched by GUID_DPHATHANH_KHOITAO and returns the
        /// DPHATHANH_KHOITAO_TMPLATEID of the first row. Unlike SaveDongBoHoaDon, it has no new-row
        /// reset and uses UpdateDataset, not UpdateDatasetGetID. It also commits even when the
        /// write reports 0 rows, returning 0 in that case.
        /// </summary>
        public static decimal SaveDongBoHoaDonTemplate(DongBoHoaDonRequest obj)
        {
            var proName = "SaveDongBoHoaDonTemplate";
            var templateId = new decimal(0);
            var whereClause = "";
            var i = 0;
            // Same GUID list as in SaveDongBoHoaDon, built over GUID_DPHATHANH_KHOITAO; with no
            // rows the filter becomes where 1=0.
            for (; i < obj.DataHoaDon.Tables[0].Rows.Count; i++)
            {
                whereClause += "'" + SqlEscape(obj.DataHoaDon.Tables[0].Rows[i]["GUID_DPHATHANH_KHOITAO"]) + "',";
            }
            if (whereClause.Length > 0)
            {
                whereClause = whereClause.Substring(0, whereClause.Length - 1);
                whereClause = " WHERE GUID_DPHATHANH_KHOITAO in(" + whereClause + ")";
            }
            else
            {
                whereClause = " where 1=0";
            }
            var sql = "Select * from DPHATHANH_KHOITAO_TEMPLATE " + whereClause;
            var conn = ServiceDongBo.Common.CreateSqlConnection();
            using (var tran = conn.BeginTransaction(IsolationLevel.RepeatableRead, proName))
            {
                {
                    try
                    {
                        var ds = SqlHelper.ExecuteDataset(tran, sql, "DPHATHANH_KHOITAO_TEMPLATE");
                        ServiceDongBo.Common.FillDataSetOnly_ExistData(obj.DataHoaDon, ref ds, "GUID_DPHATHANH_KHOITAO");
                        var iUpdate = SqlHelper.UpdateDataset(sql, "DPHATHANH_KHOITAO_TEMPLATE", ds, tran);
                        if (iUpdate > 0)
                        {
                            // The ID is whatever the first row holds once UpdateDataset returns.
                            templateId = Common.CheckNullNumberD(ds.Tables[0].Rows[0]["DPHATHANH_KHOITAO_TMPLATEID"]);
                        }
                        // Commits whether or not rows were written; only the returned ID shows the
                        // difference.
                        tran.Commit();
                    }
                    catch (Exception ex)
                    {
                        LoggerUtil.Error("SaveDongBoHoaDonTemplate", ex.Message + "-" + ex.StackTrace);
                        tran.Rollback(proName);
                        throw ex;
                    }
                    finally
                    {
                        conn.Close();
                    }
                }
            }
            return templateId;
        }

        /// <summary>
        /// Sets IS_DONG_BO to 1 for one invoice and returns the affected row count. That is 1 for a
        /// single match and 0 when the GUID matches nothing, but also 0 after a logged error, so
        /// callers cannot tell these apart.
        /// </summary>
        public static int CapNhatTrangThaiDongBo(string GUID_DHOADON)
        {
            try
            {
                using (SqlConnection sqlConn = ServiceDongBo.Common.CreateSqlConnection())
                {
                    // SqlEscape doubles any quote in the GUID before it is placed between the
                    // quotes of the literal.
                    string sql = string.Format("UPDATE DHOADON set IS_DONG_BO=1 WHERE GUID_DHOADON='{0}'", SqlEscape(GUID_DHOADON));
                    int chk = SqlHelper.ExecuteNonQuery(sqlConn, CommandType.Text, sql);
                    return chk;
                }

            }
            catch (Exception ex)
            {
                LoggerUtil.Error("CapNhatTrangThaiDongBo", ex);
                return 0;
            }
        }

        /// <summary>
        /// Same as CapNhatTrangThaiDongBo but for IS_VIEW_DONG_BO, the flag
        /// LayDanhSachKhachHangDaXem filters on. Calling this for an invoice read there keeps it
        /// from being returned again.
        /// </summary>
        public static int CapNhatTrangThaiDongBo_DaXem(string GUID_DHOADON)
        {
            try
            {
                using (SqlConnection sqlConn = ServiceDongBo.Common.CreateSqlConnection())
                {
                    string sql = string.Format("UPDATE DHOADON set IS_VIEW_DONG_BO=1 WHERE GUID_DHOADON='{0}'", SqlEscape(GUID_DHOADON));
                    int chk = SqlHelper.ExecuteNonQuery(sqlConn, CommandType.Text, sql);
                    return chk;
                }

            }
            catch (Exception ex)
            {
                LoggerUtil.Error("CapNhatTrangThaiDongBo_DaXem", ex);
                return 0;
            }
        }

        /// <summary>
        /// Sets TRANG_THAI_THANH_TOAN to 1 for one invoice and returns the affected rows, with 0
        /// for both no match and a logged error.
        /// </summary>
        public static int CapNhatTrangThanhToan(string GUID_DHOADON)
        {
            try
            {
                using (SqlConnection sqlConn = ServiceDongBo.Common.CreateSqlConnection())
                {
                    string sql = string.Format("UPDATE DHOADON set TRANG_THAI_THANH_TOAN=1 WHERE GUID_DHOADON='{0}'", SqlEscape(GUID_DHOADON));
                    int chk = SqlHelper.ExecuteNonQuery(sqlConn, CommandType.Text, sql);
                    return chk;
                }

            }
            catch (Exception ex)
            {
                LoggerUtil.Error("CapNhatTrangThanhToan", ex);
                return 0;
            }
        }

        /// <summary>
        /// Lấy hóa đơn điện tử bên mua đã ký mà chưa đồng bộ
        /// </summary>
        public static int LayDanhSachKhachHangDaKy(ref DongBoHoaDon_KhachHangKyResponse dongBoResponse)
        {
            // Fills dongBoResponse from the first row of a join between DHOADON and DHOADON_FILE,
            // for invoices with BUYER_ISSIGN above 0 and IS_DONG_BO 0 or NULL. Returns 1 when the
            // query ran, even with no rows, and 0 after a logged error.
            try
            {
                using (SqlConnection sqlConn = ServiceDongBo.Common.CreateSqlConnection())
                {
                    // TOP 2 has no ORDER BY, so which row comes first is not fixed. A second row
                    // only means another match exists, which may be another DHOADON_FILE row of
                    // the same invoice.
                    string sql  = string.Format(
      @"SELECT top 2 A.GUID_DHOADON,B.XML_DATA,B.PDF_DATA,B.IS_PDF FROM dbo.DHOADON A INNER JOIN dbo.DHOADON_FILE B ON A.DHOADONID = B.DHOADONID where isnull(a.BUYER_ISSIGN,0)>0 and isnull(A.IS_DONG_BO,0)=0");
                    DataSet ds = SqlHelper.ExecuteDataset(sqlConn, CommandType.Text, sql);
                    dongBoResponse.SoBG = 0;
                    if (ds.Tables[0].Rows.Count > 0)
                    {
                        dongBoResponse.GUID_DHOADON = ds.Tables[0].Rows[0]["GUID_DHOADON"].ToString();
                        // IS_PDF picks the column that becomes ContentHD; a NULL IS_PDF makes
                        // Convert.ToBoolean throw, which ends in the catch with return 0.
                        if (Convert.ToBoolean(ds.Tables[0].Rows[0]["IS_PDF"]))
                        {
                            dongBoResponse.ContentHD =ds.Tables[0].Rows[0]["PDF_DATA"].ToString();
                            dongBoResponse.IsPDF = true;
                        }
                        else { 
                            dongBoResponse.ContentHD =ds.Tables[0].Rows[0]["XML_DATA"].ToString();
                            dongBoResponse.IsPDF = false;
                        }
                        // SoBG is 1 or 2 here, but only the first row's GUID and content are
                        // returned. Running CapNhatTrangThaiDongBo for that GUID sets IS_DONG_BO
                        // to 1, so the next call skips it.
                        dongBoResponse.SoBG = ds.Tables[0].Rows.Count;
                    }
                    else
                    {
                        dongBoResponse.SoBG = 0;
                    }
                }
                return 1;
            }
            catch (Exception ex)
            {
                LoggerUtil.Error("DangKyChiNhanh", ex);
                return 0;
            }
        }

        /// <summary>
        /// Reports one invoice with IS_VIEW_CLIENT above 0 and IS_VIEW_DONG_BO 0 or NULL: SoBG 1
        /// and its GUID when one is found, SoBG 0 otherwise. Returns 1 when the query ran and 0
        /// after a logged error.
        /// </summary>
        public static int LayDanhSachKhachHangDaXem(ref DongBoHoaDon_KhachHangDaXemResponse dongBoResponse)
        {
            try
            {
                using (SqlConnection sqlConn = ServiceDongBo.Common.CreateSqlConnection())
                {
                    string sql = string.Format(
      @"SELECT top 1 GUID_DHOADON,IS_VIEW_CLIENT,IS_LOCK FROM dbo.DHOADON where isnull(IS_VIEW_CLIENT,0)>0 and isnull(IS_VIEW_DONG_BO,0)=0");
                    DataSet ds =
                        SqlHelper.ExecuteDataset(sqlConn, CommandType.Text, sql);
                    if (ds.Tables[0].Rows.Count > 0)
                    {
                        dongBoResponse.GUID_DHOADON= ds.Tables[0].Rows[0]["GUID_DHOADON"].ToString();
                        // Set to the constant 1, not read from the row; the WHERE clause already
                        // requires the column to be above 0.
                        dongBoResponse.IS_VIEW_CLIENT = 1; 
                        dongBoResponse.SoBG = 1;
                    }
                    else
                    {
                        dongBoResponse.SoBG = 0;
                    }
                }
                return 1;
            }
            catch (Exception ex)
            {
                LoggerUtil.Error("DangKyChiNhanh", ex);
                return 0;
            }
        }

        /// <summary>
        /// Looks up SDOITAC by tax code and maps the first match, passing each column through
        /// CheckNullString. No match and a logged error both give an empty KhachHangResponse.
        /// </summary>
        public static KhachHangResponse GetKhachHangByMST(string maSoThueKhachHang)
        {
            try
            {
                using (SqlConnection sqlConn = ServiceDongBo.Common.CreateSqlConnection())
                {
                    // If several rows share MA_SO_THUE, only the first one returned is used below.
                    string sql = string.Format("SELECT MA_DV, TEN_DV,DIA_CHI,MA_SO_THUE,NGUOI_GIAO_DICH FROM SDOITAC WHERE MA_SO_THUE='{0}'", SqlEscape(maSoThueKhachHang));
                    DataSet ds = SqlHelper.ExecuteDataset(sqlConn, CommandType.Text, sql);
                    if (ds.Tables[0].Rows.Count > 0)
                    {
                        return new KhachHangResponse()
                       {
                           MaKhachHang = ServiceDongBo.Common.CheckNullString(ds.Tables[0].Rows[0]["MA_DV"]),
                           MaSoThue = ServiceDongBo.Common.CheckNullString(ds.Tables[0].Rows[0]["MA_SO_THUE"]),
                           DiaChi = ServiceDongBo.Common.CheckNullString(ds.Tables[0].Rows[0]["DIA_CHI"]),
                           NguoiMuaHang = ServiceDongBo.Common.CheckNullString(ds.Tables[0].Rows[0]["NGUOI_GIAO_DICH"]),
                           TenDonVi = ServiceDongBo.Common.CheckNullString(ds.Tables[0].Rows[0]["TEN_DV"])
                       };
                    }
                }
                return new KhachHangResponse();
            }
            catch (Exception ex)
            {
                LoggerUtil.Error("DangKyChiNhanh", ex);
                return new KhachHangResponse();
            }
        }

        /// <summary>
        /// Registers a branch keyed by MA_CN and MA_DV, with maSoThue stored as MA_DV. Returns "A"
        /// after setting an existing branch to status A, "P" after inserting a new one with status
        /// P, and "E" after a logged error. The count, update and insert run as separate statements
        /// on one connection, without a transaction.
        /// </summary>
        public static string DangKyChiNhanh(string maChiNhanh, string tenChiNhanh, string maSoThue, string diaChi, string soDienThoai, string soFax)
        {
            try
            {
                using (SqlConnection sqlConn = ServiceDongBo.Common.CreateSqlConnection())
                {
                    string sql = string.Format("SELECT COUNT(*) FROM SCHI_NHANH WHERE MA_CN='{0}' AND MA_DV='{1}'", SqlEscape(maChiNhanh), SqlEscape(maSoThue));
                    // CheckNullNumberD turns the COUNT(*) scalar into a decimal for the comparison
                    // below.
                    decimal ret = ServiceDongBo.Common.CheckNullNumberD(SqlHelper.ExecuteScalar(sqlConn, CommandType.Text, sql));
                    if (ret > 0)
                    {
                        // The UPDATE's row count goes into result but does not affect the outcome:
                        // "A" is returned whenever the count was above 0.
                        sql = string.Format("UPDATE SCHI_NHANH SET TRANG_THAI ='A' WHERE MA_CN='{0}' AND MA_DV='{1}'", SqlEscape(maChiNhanh), SqlEscape(maSoThue));
                        int result = SqlHelper.ExecuteNonQuery(sqlConn, CommandType.Text, sql);
                        return "A";
                    }
                    // 0=1 returns the SCHI_NHANH layout with no rows, giving an empty table for
                    // the single new row.
                    sql = "SELECT * FROM SCHI_NHANH WHERE 0=1";
                    DataSet ds = SqlHelper.ExecuteDataset(sqlConn, sql, "SCHI_NHANH");
                    ds.Tables[0].Rows.Add();
                    ds.Tables[0].Rows[0]["MA_DV"] = maSoThue;
                    ds.Tables[0].Rows[0]["MA_CN"] = maChiNhanh;
                    ds.Tables[0].Rows[0]["TEN_CN"] = tenChiNhanh;
                    ds.Tables[0].Rows[0]["DIA_CHI"] = diaChi;
                    ds.Tables[0].Rows[0]["DIEN_THOAI"] = soDienThoai;
                    ds.Tables[0].Rows[0]["FAX"] = soFax;
                    ds.Tables[0].Rows[0]["TRANG_THAI"] = "P";


                    // This overload takes the connection, not a transaction, so the insert stands
                    // on its own once it runs.
                    SqlHelper.UpdateDataset(sql, "SCHI_NHANH", ds, sqlConn);
                    return "P";


                }


            }
            catch (Exception ex)
            {
                LoggerUtil.Error("DangKyChiNhanh", ex);
                return "E";
            }
        }



        #endregion

        #region Import Hoa don
        /// <summary>
        /// Inserts imported bill headers into DHOADON_IMPORT_XML_DONG_BO and their goods rows into
        /// DHOADON_IMPORT_XML_HANG_DONG_BO in one transaction. Returns the first header's ID, or 0
        /// when the header write reports no rows. There is no GUID lookup: both SELECTs use 1=0, so
        /// each call adds rows instead of matching stored ones.
        /// </summary>
        public static decimal SaveDongBoBill(DongBoBillRequest obj)
        {
            var proName = "SaveDongBoBill";
            var dHoaDonId = new decimal(0);
            var sql = "Select * from DHOADON_IMPORT_XML_DONG_BO where 1=0";


            var conn = ServiceDongBo.Common.CreateSqlConnection();
            using (var tran = conn.BeginTransaction(IsolationLevel.RepeatableRead, proName))
            {
                {
                    try
                    {
                        var ds = SqlHelper.ExecuteDataset(tran, sql, "DHOADON_IMPORT_XML_DONG_BO");
                        // FillDataSet takes no key column, unlike FillDataSetOnly_ExistData; the
                        // target table starts empty, so there is nothing to match against.
                        BRAVOVIA.ServiceDongBo.Common.FillDataSet(obj.DataHoaDon, ref ds);
                        int iUpdate = SqlHelper.UpdateDatasetGetID(sql, "DHOADON_IMPORT_XML_DONG_BO", ds, tran);
                        if (iUpdate > 0)
                        {
                            dHoaDonId = Common.CheckNullNumberD(ds.Tables[0].Rows[0]["DHOADON_IMPORT_XML_DONG_BOID"]);

                            sql = "Select * from DHOADON_IMPORT_XML_HANG_DONG_BO where 1=0";
                            var ds2 = SqlHelper.ExecuteDataset(tran, sql, "DHOADON_IMPORT_XML_HANG_DONG_BO");
                            ServiceDongBo.Common.FillDataSet(obj.DataHangHoa, ref ds2);
                            // Every goods row is linked to the first header's ID: if DataHoaDon
                            // held headers that got IDs 10 and 11, all goods rows would get 10.
                            foreach (DataRow row in ds2.Tables[0].Rows)
                            {
                                row["DHOADON_IMPORT_XML_DONG_BOID"] = dHoaDonId;
                            }
                            SqlHelper.UpdateDataset("Select * from DHOADON_IMPORT_XML_HANG_DONG_BO where 1=0", "DHOADON_IMPORT_XML_HANG_DONG_BO", ds2, tran);

                            // The commit comes only after both writes; an exception in either
                            // rolls back both.
                            tran.Commit();
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggerUtil.Error("SaveDongBoBill", ex);
                        tran.Rollback(proName);
                        throw ex;
                    }
                    finally
                    {
                        conn.Close();
                    }
                }
            }
            return dHoaDonId;
        }



        /// <summary>
        /// Checks one invoice entity in a fixed order and stops at the first failure, putting a
        /// message into msgError and returning false; most messages start with the field name. It
        /// also changes the entity: a blank currency becomes "VND", a rate of 0 or less becomes 1,
        /// and each goods unit is replaced by the name GetDonViTinh resolves. Any exception, such
        /// as a null HangHoas list, ends in false with the exception message.
        /// </summary>
        public static bool ValidHoaDon(HoaDonEntity hoaDonEntity, ref string msgError)
        {
            try
            {
                #region Valid thong tin hoa don
                if (string.IsNullOrEmpty(hoaDonEntity.BenBanMaSoThue))
                {
                    msgError = "BenbanMaSoThue-Mã số thuế bên bán phải được nhập";
                    return false;
                }

                // This is a substring test: with Common.MaSoThue "0101", a seller code "0101-001"
                // passes, as does any code containing those characters.
                if (!(hoaDonEntity.BenBanMaSoThue.Contains(Common.MaSoThue)))
                {
                    msgError = "BenBanMaSoThue-Mã số thuế bên bán không được cấu hình để thực hiện chức năng này";
                    return false;
                }

                // An unset DateTime equals DateTime.MinValue, so this catches a date that was
                // never assigned.
                if (hoaDonEntity.NgayXuatHoaDon == DateTime.MinValue)
                {
                    msgError = "NgayXuatHoaDon-Ngày xuất hóa đơn phải được nhập";
                    return false;
                }
                
                // Taken with the next block: a buyer with a tax code needs BenMuaTenDonVi, and one
                // without needs BenMuaHoTen. So a buyer giving only BenMuaTenDonVi and no tax code
                // passes here but fails below.
                if (string.IsNullOrEmpty(hoaDonEntity.BenMuaTenDonVi) && string.IsNullOrEmpty(hoaDonEntity.BenMuaHoTen))
                {
                    msgError = "BenMuaHoTen hoặc BenMuaTenDonVi phải được nhập";
                    return false;
                }
                if (!string.IsNullOrEmpty(hoaDonEntity.BenMuaMaSoThue))
                {
                    if (string.IsNullOrEmpty(hoaDonEntity.BenMuaTenDonVi))
                    {
                        msgError = "BenMuaTenDonVi phải được nhập";
                        return false;
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(hoaDonEntity.BenMuaHoTen))
                    {
                        msgError = "BenMuaHoTen-phải được nhập";
                        return false;
                    }
                }
                if (string.IsNullOrEmpty(hoaDonEntity.DongTienThanhToan))
                {
                    hoaDonEntity.DongTienThanhToan = "VND";
                }
                // These defaults are written into the entity before HinhThucThanhToan is checked,
                // so they stay even when validation then fails.
                if (hoaDonEntity.TyGia <= new decimal(0)) hoaDonEntity.TyGia = new decimal(1);

                if (string.IsNullOrEmpty(hoaDonEntity.HinhThucThanhToan))
                {
                    msgError = "HinhThucThanhToan- phải được nhập";
                    return false;
                }
                

                foreach (HangHoaEntity hangHoa in hoaDonEntity.HangHoas)
                {
                    string donViTinh="", maDonViTinh="";
                    // Goods lines with a blank or null unit are skipped without error.
                    if ((ServiceDongBo.Common.CheckNullString(hangHoa.DonViTinh).Trim() == ""))
                    {
                        continue;
                    }

                    // Both outputs must come back non-empty. On success the entity's unit is
                    // replaced by the resolved donViTinh, while maDonViTinh is used only for this
                    // check.
                    ServiceDongBo.Common.GetDonViTinh(hangHoa.DonViTinh,ref donViTinh, ref maDonViTinh);
                    if (donViTinh == "" || maDonViTinh == "")
                    {
                        msgError = hangHoa.DonViTinh + " đơn vị tính không tồn tại trong hệ thống";
                        return false;
                    }
                    hangHoa.DonViTinh = donViTinh;

                    
                }
                #endregion
            }
            catch (Exception ex)
            {
                msgError = ex.Message;
                LoggerUtil.Error("ValidHoaDon", ex);
                return false;
            }
            return true;
        }
        #endregion

        #region CONNECTION DES


        /// <summary>
        /// Same as the one-argument SaveDongBoHoaDonTemplate, but on connDes. It passes
        /// DPHATHANH_KHOITAO_TMPLATEID as an extra column to the fill helper and writes with
        /// UpdateDatasetGetID. It closes connDes in finally, so the caller gets it back closed, and
        /// rolls back and rethrows exceptions without logging them.
        /// </summary>
        public static decimal SaveDongBoHoaDonTemplate(DongBoHoaDonRequest obj, SqlConnection connDes)
        {
            var proName = "SaveDongBoHoaDonTemplate";
            var templateId = new decimal(0);
            var whereClause = "";
            var i = 0;
            for (; i < obj.DataHoaDon.Tables[0].Rows.Count; i++)
            {
                whereClause += "'" + SqlEscape(obj.DataHoaDon.Tables[0].Rows[i]["GUID_DPHATHANH_KHOITAO"]) + "',";
            }
            if (whereClause.Length > 0)
            {
                whereClause = whereClause.Substring(0, whereClause.Length - 1);
                whereClause = " WHERE GUID_DPHATHANH_KHOITAO in(" + whereClause + ")";
            }
            else
            {
                whereClause = " where 1=0";
            }
            var sql = "Select * from DPHATHANH_KHOITAO_TEMPLATE " + whereClause;

            // Opening only when the connection is not already open lets callers pass it in either
            // state.
            if (connDes.State != ConnectionState.Open) connDes.Open();

            using (var tran = connDes.BeginTransaction(IsolationLevel.RepeatableRead, proName))
            {
                {
                    try
                    {
                        var ds = SqlHelper.ExecuteDataset(tran, sql, "DPHATHANH_KHOITAO_TEMPLATE");
                        ServiceDongBo.Common.FillDataSetOnly_ExistData(obj.DataHoaDon, ref ds, "GUID_DPHATHANH_KHOITAO", "DPHATHANH_KHOITAO_TMPLATEID");
                        var iUpdate = SqlHelper.UpdateDatasetGetID(sql, "DPHATHANH_KHOITAO_TEMPLATE", ds, tran);
                        if (iUpdate > 0)
                        {
                            // ToString turns the cell into text before CheckNullNumberD converts
                            // it; a DBNull cell becomes an empty string here.
                            templateId = Common.CheckNullNumberD(ds.Tables[0].Rows[0]["DPHATHANH_KHOITAO_TMPLATEID"].ToString());
                        }
                        tran.Commit();
                    }
                    catch (Exception ex)
                    {
                        tran.Rollback(proName);
                        throw ex;
                    }
                    finally
                    {
                        connDes.Close();
                    }
                }
            }
            return templateId;
        }

        /// <summary>
        /// Like SaveDongBoHoaDon for DHOADON and DHOADON_FILE, but on connDes and without the
        /// DHOADON_CT_KEM step. It opens connDes if needed and closes it in finally.
        /// </summary>
        public static decimal SaveDongBoHoaDon(DongBoHoaDonRequest obj, SqlConnection connDes)
        {
            var proName = "SaveDongBoHoaDon";
            var dHoaDonId = new decimal(0);
            var whereClause = "";
            for (var i = 0; i < obj.DataHoaDon.Tables[0].Rows.Count; i++)
            {
                whereClause += "'" + SqlEscape(obj.DataHoaDon.Tables[0].Rows[i]["GUID_DHOADON"]) + "',";
            }
            if (whereClause.Length > 0)
            {
                whereClause = whereClause.Substring(0, whereClause.Length - 1);
                whereClause = " WHERE GUID_DHOADON in(" + whereClause + ")";
            }
            else
            {
                whereClause = " where 1=0";
            }
            var sql = "Select * from DHOADON " + whereClause;

            if (connDes.State != ConnectionState.Open) connDes.Open();

            using (var tran = connDes.BeginTransaction(IsolationLevel.RepeatableRead, proName))
            {
                {
                    try
                    {
                        var ds = SqlHelper.ExecuteDataset(tran, sql, "DHOADON");
                        var insert = false;
                        if (ds.Tables[0].Rows.Count == 0) insert = true;
                        ServiceDongBo.Common.FillDataSetOnly_ExistData(obj.DataHoaDon, ref ds, "GUID_DHOADON");
                        if (insert)
                            ds.Tables[0].Rows[0]["DHOADONID"] = 0;
                        var iUpdate = SqlHelper.UpdateDatasetGetID(sql, "DHOADON", ds, tran);
                        if (iUpdate > 0)
                        {
                            dHoaDonId = Common.CheckNullNumberD(ds.Tables[0].Rows[0]["DHOADONID"]);
                            sql = "Select * from DHOADON_FILE " + whereClause;
                            var d2 = SqlHelper.ExecuteDataset(tran, sql, "DHOADON_FILE");
                            ServiceDongBo.Common.FillDataSetOnly_ExistData(obj.DataFile, ref d2, "GUID_DHOADON");
                            foreach (DataRow r in d2.Tables[0].Rows)
                            {
                                r["DHOADONID"] = dHoaDonId;
                            }
                            SqlHelper.UpdateDataset(sql, "DHOADON_FILE", d2, tran);

                            // The commit happens only when the header write reported rows;
                            // otherwise closing connDes in finally ends the pending transaction.
                            tran.Commit();
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggerUtil.Error("SaveDongBoHoaDon", ex);
                        tran.Rollback(proName);
                        throw ex;
                    }
                    finally
                    {
                        connDes.Close();
                    }
                }
            }
            return dHoaDonId;
        }

        /// <summary>
        /// Sets IS_DONG_BO to 1 through connDes and returns the affected row count, or 0 after a
        /// logged error. Unlike the save methods, it leaves connDes open.
        /// </summary>
        public static int CapNhatTrangThaiDongBo(string GUID_DHOADON, SqlConnection connDes)
        {
            try
            {
                if (connDes.State != ConnectionState.Open) connDes.Open();

                string sql = string.Format("UPDATE DHOADON set IS_DONG_BO=1 WHERE GUID_DHOADON='{0}'", SqlEscape(GUID_DHOADON));
                int chk = SqlHelper.ExecuteNonQuery(connDes, CommandType.Text, sql);
                return chk;

            }
            catch (Exception ex)
            {
                LoggerUtil.Error("CapNhatTrangThaiDongBo", ex);
                return 0;
            }
        }

        /// <summary>
        /// Lấy hóa đơn điện tử bên mua đã ký mà chưa đồng bộ
        /// </summary>
        public static int LayDanhSachKhachHangDaKy(ref DongBoHoaDon_KhachHangKyResponse dongBoResponse, SqlConnection connDes)
        {
            // Same query and response filling as the one-argument LayDanhSachKhachHangDaKy, run on
            // connDes, which is opened when needed and left open afterwards.
            try
            {
                if (connDes.State != ConnectionState.Open) connDes.Open();

                string sql = string.Format(
  @"SELECT top 2 A.GUID_DHOADON,B.XML_DATA,B.PDF_DATA,B.IS_PDF FROM dbo.DHOADON A INNER JOIN dbo.DHOADON_FILE B ON A.DHOADONID = B.DHOADONID where isnull(a.BUYER_ISSIGN,0)>0 and isnull(A.IS_DONG_BO,0)=0");
                DataSet ds =
                    SqlHelper.ExecuteDataset(connDes, CommandType.Text, sql);
                // Resetting SoBG first means an exception before the count is stored still leaves
                // it at 0.
                dongBoResponse.SoBG = 0;
                if (ds.Tables[0].Rows.Count > 0)
                {
                    dongBoResponse.GUID_DHOADON = ds.Tables[0].Rows[0]["GUID_DHOADON"].ToString();
                    if (Convert.ToBoolean(ds.Tables[0].Rows[0]["IS_PDF"]))
                    {
                        dongBoResponse.ContentHD = ds.Tables[0].Rows[0]["PDF_DATA"].ToString();
                        dongBoResponse.IsPDF = true;
                    }
                    else
                    {
                        dongBoResponse.ContentHD = ds.Tables[0].Rows[0]["XML_DATA"].ToString();
                        dongBoResponse.IsPDF = false;
                    }
                    dongBoResponse.SoBG = ds.Tables[0].Rows.Count;
                }
                else
                {
                    dongBoResponse.SoBG = 0;
                }
                return 1;
            }
            catch (Exception ex)
            {
                LoggerUtil.Error("DangKyChiNhanh", ex);
                return 0;
            }
        }

        #endregion

        //dong bo bien ban

        internal static decimal SaveBienBan(DongBoBienBanRequest obj)
        {

            // Writes DHOADON_BIENBAN rows matched by GUID_DHOADON_BIENBAN with the same steps as
            // the DHOADON write in SaveDongBoHoaDon, but with no child tables. Returns the
            // DHOADON_BIENBANID of the first row, or 0 when nothing was written.
            var proName = "SaveDongBoBienBan";
            var dHoaDonId = new decimal(0);
            var whereClause = "";
            for (var i = 0; i < obj.BienBan.Tables[0].Rows.Count; i++)
            {
                whereClause += "'" + SqlEscape(obj.BienBan.Tables[0].Rows[i]["GUID_DHOADON_BIENBAN"]) + "',";
            }
            if (whereClause.Length > 0)
            {
                whereClause = whereClause.Substring(0, whereClause.Length - 1);
                whereClause = " WHERE GUID_DHOADON_BIENBAN in(" + whereClause + ")";
            }
            else
            {
                whereClause = " where 1=0";
            }
            var sql = "Select * from DHOADON_BIENBAN " + whereClause;
            var conn = ServiceDongBo.Common.CreateSqlConnection();
            using (var tran = conn.BeginTransaction(IsolationLevel.RepeatableRead, proName))
            {
                {
                    try
                    {
                        var ds = SqlHelper.ExecuteDataset(tran, sql, "DHOADON_BIENBAN");
                        var insert = false;
                        // As in SaveDongBoHoaDon, the count is taken before the fill so it still
                        // shows whether any stored row matched.
                        if (ds.Tables[0].Rows.Count == 0) insert = true;
                        ServiceDongBo.Common.FillDataSetOnly_ExistData(obj.BienBan, ref ds, "GUID_DHOADON_BIENBAN");
                        if (insert)
                            ds.Tables[0].Rows[0]["DHOADON_BIENBANID"] = 0;
                        var iUpdate = SqlHelper.UpdateDatasetGetID(sql, "DHOADON_BIENBAN", ds, tran);
                        if (iUpdate > 0)
                        {
                            dHoaDonId = Common.CheckNullNumberD(ds.Tables[0].Rows[0]["DHOADON_BIENBANID"]);
                            // The commit happens only when rows were written; errors are logged,
                            // rolled back and rethrown.
                            tran.Commit();
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggerUtil.Error("SaveDongBoBienBan", ex);
                        tran.Rollback(proName);
                        throw;
                    }
                    finally
                    {
                        conn.Close();
                    }
                }
            }
            return dHoaDonId;
        }
        /// <summary>
        /// Writes SBIENBAN_TEMPLATE rows matched by GUID_BIENBAN_TEMP and returns the
        /// SBIENBAN_TEMPLATEID of the first row. It follows SaveDongBoHoaDonTemplate:
        /// UpdateDataset, a commit whether or not rows were written, and 0 when nothing was
        /// written.
        /// </summary>
        internal static decimal SaveDongBoBienBanTemplate(DongBoBienBanRequest obj)
        {
            {
                var proName = "SaveDongBoBienBanTemplate";
                var templateId = new decimal(0);
                var whereClause = "";
                var i = 0;
                for (; i < obj.BienBan.Tables[0].Rows.Count; i++)
                {
                    whereClause += "'" + SqlEscape(obj.BienBan.Tables[0].Rows[i]["GUID_BIENBAN_TEMP"]) + "',";
                }
                if (whereClause.Length > 0)
                {
                    whereClause = whereClause.Substring(0, whereClause.Length - 1);
                    whereClause = " WHERE GUID_BIENBAN_TEMP in(" + whereClause + ")";
                }
                else
                {
                    whereClause = " where 1=0";
                }
                var sql = "Select * from SBIENBAN_TEMPLATE " + whereClause;
                var conn = ServiceDongBo.Common.CreateSqlConnection();
                using (var tran = conn.BeginTransaction(IsolationLevel.RepeatableRead, proName))
                {
                    {
                        try
                        {
                            var ds = SqlHelper.ExecuteDataset(tran, sql, "SBIENBAN_TEMPLATE");
                            ServiceDongBo.Common.FillDataSetOnly_ExistData(obj.BienBan, ref ds, "GUID_BIENBAN_TEMP");
                            var iUpdate = SqlHelper.UpdateDataset(sql, "SBIENBAN_TEMPLATE", ds, tran);
                            if (iUpdate > 0)
                            {
                                // Read from the first row as it stands after UpdateDataset.
                                templateId = Common.CheckNullNumberD(ds.Tables[0].Rows[0]["SBIENBAN_TEMPLATEID"]);
                            }
                            tran.Commit();
                        }
                        catch (Exception ex)
                        {
                            LoggerUtil.Error("SaveDongBoBienBanTemplate", ex);
                            tran.Rollback(proName);
                            throw ex;
                        }
                        finally
                        {
                            conn.Close();
                        }
                    }
                }
                return templateId;
            }
        }

        /// <summary>
        /// Turns any value into text and doubles each single quote, so the text sits inside a
        /// quoted SQL literal: O'Neil becomes O''Neil. Null or DBNull gives an empty string, which
        /// appears as '' in the IN lists above.
        /// </summary>
        private static string SqlEscape(object value)
        {
            return Convert.ToString(value).Replace("'", "''");
        }

        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(typeof(DongBoBusiness));
    }
}
