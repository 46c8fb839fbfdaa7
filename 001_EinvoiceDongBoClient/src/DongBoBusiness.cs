/*
 * Moves locally stored invoice-related records to a remote synchronisation service and records
 * each outcome back in the database. Most routines follow one pattern. They select a batch of
 * pending ids, sized by Common.SoLuongHoaDonDongBo, and load the related rows into DataSets. They
 * call one method of the client from Common.CreateService, usually with a fresh GUID
 * TransactionId, and then write a status code, reference and message onto a tracking row.
 * MoveDataToDongBo fills the EINVOICE_SEND_WEBSITE and EINVOICE_SEND_TEMPLATE queues that the
 * invoice and template routines drain. DongBoHoaDon_KhachHangKy runs the other way, pulling
 * buyer-signed content from the service into local rows. Each routine with a body catches and logs
 * its own exceptions instead of throwing them to its caller.
 */
using System;
using System.Collections.Concurrent;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.IO.Compression;
using System.Linq;
using BRAVOVIA_WS.Bravovia.DongBo;
using BRAVOVIA_WS.DONG_BO_WEBSITE;

namespace EinvoiceDongBoClient
{
    /// <summary>
    /// Holds only static synchronisation routines plus the two GZip helpers. ConvertCompress is the
    /// one instance member, so it needs an object, while ConvertDecompress can be called directly,
    /// as DongBoHoaDon_Website_V2 does.
    /// </summary>
    public class DongBoBusiness
    {
        /// <summary>
        /// Hàm thực hiện đồng bộ Bill
        /// </summary>
        public static void DongBoBill()
        {
            // A single try covers the whole batch. An exception on any row, from the service call
            // or the database, is logged and skips the remaining rows of this run. Rows already
            // stamped keep their status.
            try
            {
                Common.LogInfo("Start dong bo bill","DongBoBill");
                using (SqlConnection conn = Common.CreateSqlConnection())
                {
                    var sql = string.Format("select  MAX(DATEOPENEDSHIFT) from DHOADON_IMPORT_XML ");
                    var ketcaMax = SqlHelper.ExecuteScalar(conn, CommandType.Text, sql);
                    var today = DateTime.Now;
                    if (ketcaMax != null)
                    {
                        ketcaMax = (DateTime)ketcaMax;
                    }
                    // Pending means TRANG_THAI 0 or 2, with NULL counted as 0, and a sync status
                    // other than 'S', with NULL counted as 'N', so never-sent rows qualify. The
                    // literal is today in yyyyMMdd form, which SQL Server reads as midnight today
                    // for a date or datetime column. Only shifts opened before today are taken; a
                    // shift opened this morning waits for the next day's run.
                    sql = string.Format("select TOP {0} DHOADON_IMPORT_XMLID from  DHOADON_IMPORT_XML WHERE ISNULL(TRANG_THAI,0) IN (0,2) AND ISNULL(TRANG_THAI_DONG_BO,'N')<> 'S' AND DATEOPENEDSHIFT<'{1}'", Common.SoLuongHoaDonDongBo, DateTime.Now.ToString("yyyyMMdd"));
                    var ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                    foreach (DataRow row in ds.Tables[0].Rows)
                    {
                        var id = Common.CheckNullNumberD(row["DHOADON_IMPORT_XMLID"]);
                        // Only ids above zero are processed; any other value is skipped without a
                        // log entry.
                        if (id > 0)
                        {
                            sql = string.Format("SELECT * FROM DHOADON_IMPORT_XML WHERE DHOADON_IMPORT_XMLID={0}", id);
                            var dataHoaDon = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                            sql = string.Format("select * from DHOADON_IMPORT_XML_HANG where DHOADON_IMPORT_XMLID={0}", id);
                            var dataHoaDonHang = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);

                            // A new service client is created and disposed for every row, and each
                            // request gets its own GUID TransactionId, so one row maps to one
                            // remote call.
                            using (var service = Common.CreateService())
                            {
                                var request = new DongBoBillRequest();
                                request.DataHangHoa = dataHoaDonHang;
                                request.DataHoaDon = dataHoaDon;
                                request.TransactionId = Guid.NewGuid().ToString();
                                var res = service.DongBoBill(request);
                                // Status starts as 'S', becomes 'N' when TransactionStatus is not
                                // 1, and becomes 'E' when CheckHasError reports an error, which
                                // overrides both. Example: TransactionStatus 0 with no error gives
                                // 'N'; TransactionStatus 1 with an error gives 'E' and the error
                                // Description as message.
                                var status = "S";
                                var ref_ = "";
                                if (res.TransactionStatus != 1)
                                {
                                    status = "N";
                                }
                                // The reference is taken from the response whatever the status and
                                // is written to REFERENCE_DONG_BO alongside it.
                                ref_ = res.DongBoBillReference;
                                var message = "Success";
                                if (Common.CheckHasError(res.MsgError))
                                {
                                    message = res.MsgError.Description;
                                    status = "E";
                                }
                                var logMessage = string.Format("ID: {0} status: {1} message={2}", id, status, message);
                                Common.LogInfo(logMessage,"DongBoBill");
                                // sql is rebuilt because it still holds the line-items query from
                                // above. UpdateDataSet must get the SELECT that produced
                                // dataHoaDon so the edited header row is written to
                                // DHOADON_IMPORT_XML.
                                sql = string.Format("SELECT * FROM DHOADON_IMPORT_XML WHERE DHOADON_IMPORT_XMLID={0}", id);
                                // If the row vanished after the id list was read, nothing is
                                // stamped and the outcome exists only in the log entry above.
                                if (dataHoaDon.Tables[0].Rows.Count > 0)
                                {
                                    dataHoaDon.Tables[0].Rows[0]["NGAY_DONG_BO"] = DateTime.Now;
                                    dataHoaDon.Tables[0].Rows[0]["REFERENCE_DONG_BO"] = ref_;
                                    dataHoaDon.Tables[0].Rows[0]["TRANG_THAI_DONG_BO"] = status;
                                    dataHoaDon.Tables[0].Rows[0]["GHI_CHU_DONG_BO"] = message;
                                    SqlHelper.UpdateDataSet(sql, dataHoaDon, conn);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Common.LogError(ex,"DongBoBill");
            }
        }


        /// <summary>
        /// Sends every pending DHOADON_BIENBAN row of the batch in one request and stamps all of
        /// them with the same outcome. Templates go first through DongBoBienBanTemplate, which has
        /// its own try/catch, so a template failure is logged and this record sync still runs.
        /// </summary>
        public static void DongBoBienban_Website()
        {
            DongBoBienBanTemplate();
            try
            {
                using (SqlConnection conn = Common.CreateSqlConnection())
                {
                    // Pending is IS_DONG_BO other than 1, or NULL. Failed rows get 0 or -1 below,
                    // so they stay pending and are resent with newer rows on the next run.
                    var sql = string.Format("SELECT TOP {0} * FROM DHOADON_BIENBAN WHERE IS_DONG_BO <> 1 OR IS_DONG_BO IS NULL", Common.SoLuongHoaDonDongBo);
                    Common.LogInfo(sql,"Lấy dữ liệu Biên bản");
                    var ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                    // With nothing pending the method returns before any service client is
                    // created.
                    if(ds.Tables[0].Rows.Count==0)return;
                    using (var service = Common.CreateService())
                    {
                        var request = new DongBoBienBanRequest();
                        request.BienBan = ds;
                        request.TransactionId = Guid.NewGuid().ToString();
                        var res = service.DongBoBienBan(request);
                        var status = "S";
                        var ref_ = "";
                        // IS_DONG_BO mirrors status: 1 for 'S', 0 for 'N', -1 for 'E'. Example:
                        // TransactionStatus 1 with an error reported gives 'E' and -1.
                        var isDongBo = 1;
                        if (res.TransactionStatus != 1)
                        {
                            status = "N";
                            isDongBo = 0;
                        }
                        ref_ = res.DongBoReferenceId;
                        var message = "Success";
                        if (Common.CheckHasError(res.MsgError))
                        {
                            message = res.MsgError.Description;
                            status = "E";
                            isDongBo = -1;
                        }
                        // The service answers once for the whole DataSet, so every row of the
                        // batch gets the same date, status, flag and message. LOG_DONG_BO holds
                        // the message.
                        for (int i = 0; i < ds.Tables[0].Rows.Count; i++)
                        {
                            ds.Tables[0].Rows[i]["NGAY_DONG_BO"] = DateTime.Now;
                            ds.Tables[0].Rows[i]["TRANG_THAI_DONG_BO"] = status;
                            ds.Tables[0].Rows[i]["IS_DONG_BO"] = isDongBo;
                            ds.Tables[0].Rows[i]["LOG_DONG_BO"] = message;
                        }
                        // sql is still the TOP-n SELECT that filled ds, which UpdateDataSet needs
                        // to write the edited rows back to DHOADON_BIENBAN.
                        SqlHelper.UpdateDataSet(sql, ds, conn);

                    }
                }
            }
            catch (Exception ex)
            {
                Common.LogError(ex, "DongBoBienban_Website");
            }
        }

        /// <summary>
        /// Same batch-and-stamp flow as DongBoBienban_Website, but for SBIENBAN_TEMPLATE rows. They
        /// are sent through the service's DongBoBienBanTemplate using the same DongBoBienBanRequest
        /// shape, with the whole DataSet in its BienBan field.
        /// </summary>
        public static void DongBoBienBanTemplate()
        {
            try
            {
                using (SqlConnection conn = Common.CreateSqlConnection())
                {
                    // The batch size reuses Common.SoLuongHoaDonDongBo. Rows stamped 0 or -1 stay
                    // selectable, as do rows never stamped (NULL).
                    var sql = string.Format("SELECT TOP {0} * FROM SBIENBAN_TEMPLATE WHERE IS_DONG_BO <> 1 OR IS_DONG_BO IS NULL", Common.SoLuongHoaDonDongBo);
                    Common.LogInfo(sql, "Lấy dữ liệu  mẫu Biên bản");
                    var ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                    if (ds.Tables[0].Rows.Count == 0) return;
                    using (var service = Common.CreateService())
                    {
                        var request = new DongBoBienBanRequest();
                        request.BienBan = ds;
                        request.TransactionId = Guid.NewGuid().ToString();
                        var res = service.DongBoBienBanTemplate(request);
                        var status = "S";
                        var ref_ = "";
                        var isDongBo = 1;
                        if (res.TransactionStatus != 1)
                        {
                            status = "N";
                            isDongBo = 0;
                        }
                        ref_ = res.DongBoReferenceId;
                        var message = "Success";
                        if (Common.CheckHasError(res.MsgError))
                        {
                            message = res.MsgError.Description;
                            status = "E";
                            isDongBo = -1;
                        }
                        // One response covers the batch, so all rows share the status, the
                        // IS_DONG_BO value (1, 0 or -1) and the message.
                        for (int i = 0; i < ds.Tables[0].Rows.Count; i++)
                        {
                            ds.Tables[0].Rows[i]["NGAY_DONG_BO"] = DateTime.Now;
                            ds.Tables[0].Rows[i]["TRANG_THAI_DONG_BO"] = status;
                            ds.Tables[0].Rows[i]["IS_DONG_BO"] = isDongBo;
                            ds.Tables[0].Rows[i]["LOG_DONG_BO"] = message;
                        }
                        SqlHelper.UpdateDataSet(sql, ds, conn);

                    }
                }
            }
            catch (Exception ex)
            {
                Common.LogError(ex, "DongBoBienBanTemplate");
            }
        }

        /// <summary>
        /// Drains the EINVOICE_SEND_WEBSITE queue. For each queued, seller-signed invoice it
        /// gathers the header with its electronic-invoice columns, the file rows and the attachment
        /// rows, sends them in one DongBoThongTinHoaDon call, and stamps the queue row. Queue rows
        /// with TRANG_THAI 'N', 'E' or NULL are taken, so a failed send is retried on later runs.
        /// </summary>
        public static void DongBoHoaDon_Website()
        {
            try
            {
               
                using (SqlConnection conn = Common.CreateSqlConnection())
                {


                    var sql = "";
                    // Base selection: queue entries in 'N' or 'E' (NULL treated as 'N') whose
                    // invoice has SELLER_IS_SIGN = 1. The inner join drops queue rows whose
                    // invoice no longer exists.
                    sql = string.Format("select TOP {0} S.DHOADONID,EINVOICE_SEND_WEBSITEID   from EINVOICE_SEND_WEBSITE S INNER JOIN DHOADON B on S.DHOADONID=B.DHOADONID where ISNULL(S.TRANG_THAI,'N') IN ('N','E') AND isnull(B.SELLER_IS_SIGN,0)=1 ", Common.SoLuongHoaDonDongBo);
                    // With isDongBoKhachHangMST set, only buyers whose BEN_Mua_ma_dv starts with
                    // ten characters that ISNUMERIC accepts are kept. Example: a code beginning
                    // '0123456789' passes; a NULL code becomes '', ISNUMERIC('') is 0, and the row
                    // is dropped.
                    if (Common.isDongBoKhachHangMST)
                    {
                         sql = string.Format("select TOP {0} S.DHOADONID,EINVOICE_SEND_WEBSITEID   from EINVOICE_SEND_WEBSITE S INNER JOIN DHOADON B on S.DHOADONID=B.DHOADONID where ISNULL(S.TRANG_THAI,'N') IN ('N','E') AND isnull(B.SELLER_IS_SIGN,0)=1 AND ISNUMERIC( left(ISNULL(B.BEN_Mua_ma_dv,''),10))=1", Common.SoLuongHoaDonDongBo);
                         Common.LogInfo("isDongBoKhachHangMST", sql);

                    }
                    // This check comes second and replaces sql outright, so when both flags are
                    // on, only the buyer-name filter applies. It drops rows whose BEN_MUA_HO_TEN
                    // contains either of the two fixed phrases. Rows with a NULL name also fail
                    // the NOT LIKE tests and are dropped.
                    if (Common.isNotDongBoKhachLe==1)
                    {
                        sql = string.Format("select TOP {0} S.DHOADONID,EINVOICE_SEND_WEBSITEID   from EINVOICE_SEND_WEBSITE S INNER JOIN DHOADON B on S.DHOADONID=B.DHOADONID where ISNULL(S.TRANG_THAI,'N') IN ('N','E') AND isnull(B.SELLER_IS_SIGN,0)=1 AND ( B.BEN_MUA_HO_TEN not like N'%không lấy hóa đơn%' and B.BEN_MUA_HO_TEN not like N'%Khách lẻ%') ", Common.SoLuongHoaDonDongBo);
                        Common.LogInfo("isNotDongBoKhachLe", sql);

                    }
                    var ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                    Common.LogInfo("0000000000000000000000000", "TEST");
                    // As in the other loops, one try covers the batch, so an exception on any
                    // invoice ends the run for the invoices after it.
                    foreach (DataRow row in ds.Tables[0].Rows)
                    {

                        var id = Common.CheckNullNumberD(row["DHOADONID"]);
                        var einvoice_sendid = Common.CheckNullNumberD(row["EINVOICE_SEND_WEBSITEID"]);
                        if (id > 0)
                        {
                            // The LEFT JOIN keeps the invoice even without a DHOADON_DIEN_TU row.
                            // Later code reads only Rows[0], so if several electronic rows exist,
                            // only the first returned one feeds the built file row.
                            sql = string.Format(@"select
              A.*
	  ,DT.* from DHOADON A LEFT JOIN DHOADON_DIEN_TU DT ON A.DHOADONID=DT.DHOADONID 
        where A.DHOADONID={0}", id);
                            var dataHoaDon = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                            // In XML mode the 1=0 condition makes the query return no rows but the
                            // full column set, including the computed XML_DATA, PDF_DATA, IS_PDF
                            // and BANG_KE_DATA columns. NewRow below then produces a row with that
                            // shape. Otherwise the stored files and their partition data are sent.
                            if(Common.LoaiFileDongBo=="XML")
                                sql = string.Format(@"select  A.*,'' as XML_DATA,B.FILE_DATA as PDF_DATA,1 as IS_PDF,'' as BANG_KE_DATA  from DHOADON_FILE A LEFT JOIN DHOADON_FILE_PARTITION B
                         ON A.DHOADON_FILEID = B.DHOADON_FILEID and A.MA_DV=B.MA_DV where A.DHOADONID={0} and 1=0", id); else
                            sql = string.Format(@"select  A.*,'' as XML_DATA,B.FILE_DATA as PDF_DATA,1 as IS_PDF,'' as BANG_KE_DATA  from DHOADON_FILE A LEFT JOIN DHOADON_FILE_PARTITION B
                         ON A.DHOADON_FILEID = B.DHOADON_FILEID and A.MA_DV=B.MA_DV where A.DHOADONID={0}", id);
                            var dataHoaDonFile = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);

                            if (Common.LoaiFileDongBo == "XML")
                            {
                                // XML mode replaces the stored files with one built row. It
                                // carries the invoice content from NOI_DUNG as XML_DATA and
                                // NOI_DUNG_BANG_KE as BANG_KE_DATA, with IS_PDF 0.
                                DataRow row1 = dataHoaDonFile.Tables[0].NewRow();
                                row1["DHOADON_FILEID"] = 0;
                                row1["MA_DV"] = dataHoaDon.Tables[0].Rows[0]["BEN_BAN_MA_DV"];
                                row1["DHOADONID"] = dataHoaDon.Tables[0].Rows[0]["DHOADONID"];
                                row1["FILE_TYPE"] = 0;
                                row1["FILE_NAME"] = "";
                                // FILE_SIZE counts characters of NOI_DUNG as text, not bytes:
                                // 1,500 characters give 1500. DBNull gives 0 because its ToString
                                // returns String.Empty.
                                row1["FILE_SIZE"] = dataHoaDon.Tables[0].Rows[0]["NOI_DUNG"].ToString().Length;
                                row1["FILE_DATECREATE"] = dataHoaDon.Tables[0].Rows[0]["NGAY_XAC_THUC"];
                                row1["FILE_FORMAT"] = 0;
                                row1["GUID_DHOADON"] = dataHoaDon.Tables[0].Rows[0]["GUID_DHOADON"];
                                row1["FILE_ISSIGN"] = 0;
                                row1["USER_CREATE"] = dataHoaDon.Tables[0].Rows[0]["BEN_BAN_MA_DV"];
                                row1["XML_DATA"] = dataHoaDon.Tables[0].Rows[0]["NOI_DUNG"];


                                row1["BANG_KE_DATA"] = dataHoaDon.Tables[0].Rows[0]["NOI_DUNG_BANG_KE"];
                                row1["IS_PDF"] = 0;


                                // The table is already empty because of 1=0. AcceptChanges marks
                                // the added row Unchanged instead of Added, and that is the state
                                // it has in the DataSet sent to the service.
                                dataHoaDonFile.Tables[0].Rows.Clear();
                                dataHoaDonFile.Tables[0].Rows.Add(row1);
                                dataHoaDonFile.Tables[0].AcceptChanges();
                            }
                            else
                            {
                                // The bang ke content goes on the first stored file. With no
                                // DHOADON_FILE rows this step is skipped.
                                if (dataHoaDonFile.Tables[0].Rows.Count > 0)
                                    dataHoaDonFile.Tables[0].Rows[0]["BANG_KE_DATA"] = dataHoaDon.Tables[0].Rows[0]["NOI_DUNG_BANG_KE"];
                                // With two or more files, every file whose name contains '.zip' in
                                // any letter case is removed. The loop runs from the last index
                                // down because AcceptChanges right after Delete takes the row out
                                // of the collection, which would shift indexes not yet visited.
                                // Example: a.pdf, b.ZIP, c.xml leaves a.pdf and c.xml; a lone .zip
                                // file is kept.
                                if (dataHoaDonFile.Tables[0].Rows.Count >= 2)
                                {
                                    for (int i = dataHoaDonFile.Tables[0].Rows.Count - 1; i >= 0; i--)
                                    {
                                        if (dataHoaDonFile.Tables[0].Rows[i]["FILE_NAME"].ToString().ToLower().Contains(".zip"))
                                        {
                                            dataHoaDonFile.Tables[0].Rows[i].Delete();
                                            dataHoaDonFile.Tables[0].AcceptChanges();
                                        }
                                    }
                                }
                              
                            }
                            // The header's NOI_DUNG is cleared before sending; in XML mode the
                            // content already travels as XML_DATA. dataHoaDon is never written
                            // back, so the stored column is unchanged.
                            dataHoaDon.Tables[0].Rows[0]["NOI_DUNG"] = DBNull.Value;

                            DataSet ds_attach = new DataSet();
                            // Attachment rows from dhoadon_ct_kem, each carrying its invoice's
                            // GUID_DHOADON, go in the request's DataCT field.
                            ds_attach = SqlHelper.ExecuteDataset(conn, CommandType.Text, "select a.*,b.GUID_DHOADON from dhoadon_ct_kem a inner join DHOADON b on a.dhoadonid= b.dhoadonid where a.DHOADONID =  " + id.ToString());






                            using (var service = Common.CreateService())
                            {
                                var request = new DongBoHoaDonRequest();
                                request.DataFile = dataHoaDonFile;
                                request.DataCT = ds_attach;
                                request.DataHoaDon = dataHoaDon;
                                request.TransactionId = Guid.NewGuid().ToString();
                                 var res = service.DongBoThongTinHoaDon(request);
                              
                                // Same mapping as elsewhere: 'S' by default, 'N' when
                                // TransactionStatus is not 1, and 'E' whenever an error is
                                // reported.
                                var status = "S";
                                var ref_ = "";
                                if (res.TransactionStatus != 1)
                                {
                                    status = "N";
                                }
                                ref_ = res.DongBoReferenceId;
                                var message = "Success";
                                if (Common.CheckHasError(res.MsgError))
                                {
                                    message = res.MsgError.Description;
                                    status = "E";
                                }
                                

                                // The queue row gets the outcome, not the invoice. A queue row
                                // stamped 'N' or 'E' matches the selection again on the next run.
                                sql = string.Format("SELECT * FROM EINVOICE_SEND_WEBSITE WHERE EINVOICE_SEND_WEBSITEID={0} ", einvoice_sendid);
                                var dataInvoice = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                                if (dataInvoice.Tables[0].Rows.Count > 0)
                                {
                                    dataInvoice.Tables[0].Rows[0]["NGAY_DONG_BO"] = DateTime.Now;
                                    dataInvoice.Tables[0].Rows[0]["REFERENCE"] = ref_;
                                    dataInvoice.Tables[0].Rows[0]["TRANG_THAI"] = status;
                                    dataInvoice.Tables[0].Rows[0]["GHI_CHU"] = message;
                                    SqlHelper.UpdateDataSet(sql, dataInvoice, conn);
                                }
                                // The flag is set after every call whatever the status, so a value
                                // of 1 does not by itself show whether the send succeeded;
                                // TRANG_THAI on the queue row does.
                                sql = string.Format("UPDATE DHOADON set IS_DONG_BO_WEBSITE =1 where DHOADONID={0}", id);
                                var ret = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, sql);


                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Common.LogError(ex, "DongBoHoaDon");
            }
        }
        /// <summary>
        /// Encodes the text as UTF-8 and GZip-compresses it, the inverse of ConvertDecompress. The
        /// GZipStream is closed before ToArray so the compressed tail and footer are flushed into
        /// mso. MemoryStream.ToArray still works after its stream is closed. A null input throws
        /// from GetBytes.
        /// </summary>
        public byte[] ConvertCompress(string strInput)
        {
            var bytes = System.Text.Encoding.UTF8.GetBytes(strInput);

            using (var mso = new MemoryStream())
            {
                using (var gs = new GZipStream(mso, CompressionMode.Compress))
                {
                    gs.Write(bytes, 0, bytes.Length);
                    gs.Close();
                    return mso.ToArray();
                }
            }
        }
        /// <summary>
        /// Inflates GZip data and decodes the result as UTF-8. Data that is not valid GZip makes
        /// Read throw, which the caller must handle; in DongBoHoaDon_Website_V2 that ends the batch
        /// through its catch.
        /// </summary>
        public static string ConvertDecompress(byte[] gzip)
        {
            if(gzip==null) return "";
            // Create a GZIP stream with decompression mode.
            // ... Then create a buffer and write into while reading from the GZIP stream.
            using (GZipStream stream = new GZipStream(new MemoryStream(gzip),
                CompressionMode.Decompress))
            {
                // Reads in 4096-byte chunks until Read returns 0. Example: 10,000 decompressed
                // bytes could arrive as 4096, 4096 and 1808, then a 0 ends the loop.
                const int size = 4096;
                byte[] buffer = new byte[size];
                using (MemoryStream memory = new MemoryStream())
                {
                    int count = 0;
                    do
                    {
                        count = stream.Read(buffer, 0, size);
                        if (count > 0)
                        {
                            memory.Write(buffer, 0, count);
                        }
                    }
                    while (count > 0);
                    return System.Text.Encoding.UTF8.GetString(memory.ToArray());
                }
            }
        }

        /// <summary>
        /// Variant of DongBoHoaDon_Website for compressed content. It selects on IS_BEN_BAN_KY_SO
        /// and limits the batch to the seller codes in Common.MaSoThue. It reads NOI_DUNG from
        /// DHOADON_DIENTU_FILE as GZip bytes and always sends one built file row holding the
        /// decompressed text.
        /// </summary>
        public static void DongBoHoaDon_Website_V2()
        {
            try
            {
                using (SqlConnection conn = Common.CreateSqlConnection())
                {


                    var sql = "";
                    // The base query uses IS_BEN_BAN_KY_SO = 1 as the signed test. The two flag
                    // variants below replace it as in DongBoHoaDon_Website, and the buyer-name
                    // variant tests SELLER_IS_SIGN instead.
                    sql = string.Format("select TOP {0} S.DHOADONID,EINVOICE_SEND_WEBSITEID   from EINVOICE_SEND_WEBSITE S INNER JOIN DHOADON B on S.DHOADONID=B.DHOADONID where ISNULL(S.TRANG_THAI,'N') IN ('N','E') AND isnull(B.IS_BEN_BAN_KY_SO,0)=1 ", Common.SoLuongHoaDonDongBo);
                    if (Common.isDongBoKhachHangMST)
                    {
                        sql = string.Format("select TOP {0} S.DHOADONID,EINVOICE_SEND_WEBSITEID   from EINVOICE_SEND_WEBSITE S INNER JOIN DHOADON B on S.DHOADONID=B.DHOADONID where ISNULL(S.TRANG_THAI,'N') IN ('N','E') AND isnull(B.IS_BEN_BAN_KY_SO,0)=1 AND ISNUMERIC( left(ISNULL(B.BEN_Mua_ma_dv,''),10))=1", Common.SoLuongHoaDonDongBo);
                        Common.LogInfo("isDongBoKhachHangMST", sql);

                    }
                    if (Common.isNotDongBoKhachLe == 1)
                    {
                        sql = string.Format("select TOP {0} S.DHOADONID,EINVOICE_SEND_WEBSITEID   from EINVOICE_SEND_WEBSITE S INNER JOIN DHOADON B on S.DHOADONID=B.DHOADONID where ISNULL(S.TRANG_THAI,'N') IN ('N','E') AND isnull(B.SELLER_IS_SIGN,0)=1 AND ( B.BEN_MUA_HO_TEN not like N'%không lấy hóa đơn%' and B.BEN_MUA_HO_TEN not like N'%Khách lẻ%') ", Common.SoLuongHoaDonDongBo);
                        Common.LogInfo("isNotDongBoKhachLe", sql);

                    }
                    // Common.MaSoThue may hold one code or a comma-separated list. Quotes are
                    // doubled first, then each comma becomes a quoted separator, giving an IN
                    // list. Example: 'A1,B2' becomes IN ('A1','B2'); 'A1, B2' keeps the space,
                    // giving ' B2', which matches no code stored without it.
                    var maSoThue = Common.MaSoThue.Replace("'", "''");
                    if (maSoThue.Contains(","))
                    {
                        maSoThue = maSoThue.Replace(",", "','");
                    }
                    // The clause is appended with a leading 'and', which fits because each of the
                    // three possible queries ends inside its WHERE clause.
                    sql +=" and BEN_BAN_MA_DV IN ('"+maSoThue+"')";
                    var ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                    Common.LogInfo("0000000000000000000000000", "TEST");
                    foreach (DataRow row in ds.Tables[0].Rows)
                    {

                        var id = Common.CheckNullNumberD(row["DHOADONID"]);
                        var einvoice_sendid = Common.CheckNullNumberD(row["EINVOICE_SEND_WEBSITEID"]);
                        if (id > 0)
                        {
                            // DHOADON_DIENTU_FILE supplies NOI_DUNG here, and the code below
                            // expects it as a byte array.
                            sql = string.Format(@"select A.* ,DT.* from DHOADON A LEFT JOIN DHOADON_DIENTU_FILE DT ON A.DHOADONID=DT.DHOADONID where A.DHOADONID={0}", id);
                            var dataHoaDon = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                            // Whichever query runs, the fetched rows are removed by the Rows.Clear
                            // below, so here the query matters only for the column set that NewRow
                            // copies.
                            if (Common.LoaiFileDongBo == "XML")
                                sql = string.Format(@"select  A.*,'' as XML_DATA,B.FILE_DATA as PDF_DATA,1 as IS_PDF,'' as BANG_KE_DATA  from DHOADON_FILE A LEFT JOIN DHOADON_FILE_PARTITION B
                        ON A.DHOADON_FILEID = B.DHOADON_FILEID and A.MA_DV=B.MA_DV where A.DHOADONID={0} and 1=0", id);
                            else
                                sql = string.Format(@"select  A.*,'' as XML_DATA,B.FILE_DATA as PDF_DATA,1 as IS_PDF,'' as BANG_KE_DATA  from DHOADON_FILE A LEFT JOIN DHOADON_FILE_PARTITION B
                        ON A.DHOADON_FILEID = B.DHOADON_FILEID and A.MA_DV=B.MA_DV where A.DHOADONID={0}", id);
                            var dataHoaDonFile = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                            DataRow row1 = dataHoaDonFile.Tables[0].NewRow();
                            row1["DHOADON_FILEID"] = 0;
                            row1["MA_DV"] = dataHoaDon.Tables[0].Rows[0]["BEN_BAN_MA_DV"]; ;
                            row1["DHOADONID"] = dataHoaDon.Tables[0].Rows[0]["DHOADONID"];
                            row1["FILE_TYPE"] = 0;
                            row1["FILE_NAME"] = "";
                            // The as-cast yields null for DBNull or any non-byte value, giving
                            // FILE_SIZE 0. Otherwise FILE_SIZE is the compressed byte length, not
                            // the text length.
                            byte[] bb = dataHoaDon.Tables[0].Rows[0]["NOI_DUNG"] as byte[];
                            row1["FILE_SIZE"] = bb == null ? 0 : bb.Length;
                            row1["FILE_DATECREATE"] = dataHoaDon.Tables[0].Rows[0]["NGAY_XAC_THUC"]; ;
                            row1["FILE_FORMAT"] = 0;
                            row1["GUID_DHOADON"] = dataHoaDon.Tables[0].Rows[0]["GUID_DHOADON"]; ;
                            row1["FILE_ISSIGN"] = 0;
                            row1["USER_CREATE"] = dataHoaDon.Tables[0].Rows[0]["BEN_BAN_MA_DV"]; ;
                            // In this path NOI_DUNG is a GZip-compressed UTF-8 byte array from
                            // DHOADON_DIENTU_FILE. It is inflated to text before being sent as
                            // XML_DATA. A DBNull value gives a null array, which becomes an
                            // empty string.
                            row1["XML_DATA"] = ConvertDecompress(bb);

                            row1["BANG_KE_DATA"] = dataHoaDon.Tables[0].Rows[0]["NOI_DUNG_BANG_KE"];
                            row1["IS_PDF"] = 0;


                            // After AcceptChanges the single built row is Unchanged, and it is the
                            // only file row sent.
                            dataHoaDonFile.Tables[0].Rows.Clear();
                            dataHoaDonFile.Tables[0].Rows.Add(row1);
                            dataHoaDonFile.Tables[0].AcceptChanges();
                            // Clearing NOI_DUNG keeps the compressed bytes out of the request,
                            // since the text already travels in XML_DATA.
                            dataHoaDon.Tables[0].Rows[0]["NOI_DUNG"] = DBNull.Value;

                            DataSet ds_attach = new DataSet();
                            ds_attach = SqlHelper.ExecuteDataset(conn, CommandType.Text, "select a.*,b.GUID_DHOADON from dhoadon_ct_kem a inner join DHOADON b on a.dhoadonid= b.dhoadonid where a.DHOADONID =  " + id.ToString());






                            using (var service = Common.CreateService())
                            {
                                var request = new DongBoHoaDonRequest();
                                request.DataFile = dataHoaDonFile;
                                request.DataCT = ds_attach;
                                request.DataHoaDon = dataHoaDon;
                                request.TransactionId = Guid.NewGuid().ToString();
                                var res = service.DongBoThongTinHoaDon(request);

                                var status = "S";
                                var ref_ = "";
                                if (res.TransactionStatus != 1)
                                {
                                    status = "N";
                                }
                                ref_ = res.DongBoReferenceId;
                                var message = "Success";
                                if (Common.CheckHasError(res.MsgError))
                                {
                                    message = res.MsgError.Description;
                                    status = "E";
                                }


                                sql = string.Format("SELECT * FROM EINVOICE_SEND_WEBSITE WHERE EINVOICE_SEND_WEBSITEID={0} ", einvoice_sendid);
                                var dataInvoice = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                                if (dataInvoice.Tables[0].Rows.Count > 0)
                                {
                                    dataInvoice.Tables[0].Rows[0]["NGAY_DONG_BO"] = DateTime.Now;
                                    dataInvoice.Tables[0].Rows[0]["REFERENCE"] = ref_;
                                    dataInvoice.Tables[0].Rows[0]["TRANG_THAI"] = status;
                                    dataInvoice.Tables[0].Rows[0]["GHI_CHU"] = message;
                                    SqlHelper.UpdateDataSet(sql, dataInvoice, conn);
                                }
                                // Set after every call regardless of status, as in
                                // DongBoHoaDon_Website.
                                sql = string.Format("UPDATE DHOADON set IS_DONG_BO_WEBSITE =1 where DHOADONID={0}", id);
                                var ret = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, sql);


                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Common.LogError(ex, "DongBoHoaDon_V2");
            }
        }

        /// <summary>
        /// Drains EINVOICE_SEND_TEMPLATE. Each queued template row is loaded with an explicit
        /// column list plus MA_DV and MAU_SO from its DPHATHANH_KHOITAO parent. It is sent through
        /// DongBoTemplateXSLT without file data, and its queue row is stamped. Entries are queued
        /// by MoveDataToDongBo.
        /// </summary>
        public static void DongBoHoaDonTemplate()
        {
            try
            {
                using (SqlConnection conn = Common.CreateSqlConnection())
                {
                    // Queue rows with TRANG_THAI 'N', 'E' or NULL are taken, so failed templates
                    // are resent on later runs.
                    var sql = string.Format("select TOP {0} DPHATHANH_KHOITAO_TMPLATEID,EINVOICE_SEND_TEMPLATEID   from EINVOICE_SEND_TEMPLATE S where ISNULL(S.TRANG_THAI,'N') IN ('N','E')", Common.SoLuongHoaDonDongBo);
                    var ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                    foreach (DataRow row in ds.Tables[0].Rows)
                    {

                        var id = Common.CheckNullNumberD(row["DPHATHANH_KHOITAO_TMPLATEID"]);
                        var einvoice_sendid = Common.CheckNullNumberD(row["EINVOICE_SEND_TEMPLATEID"]);
                        if (id > 0)
                        {
                            // The LEFT JOIN keeps a template whose parent row is missing; MA_DV
                            // and MAU_SO then come back as NULL.
                            sql = string.Format(@"select B.MA_DV ,B.MAU_SO  ,A.[DPHATHANH_KHOITAO_TMPLATEID]
      ,A.[DPHATHANH_KHOITAOID]
      ,A.[MA_HOA_DON_TEMPLATE]
      ,A.[STT]
      ,A.[TEN] 
      ,A.[MA_LOAI_HOA_DON]
      ,A.[TEMPLATE_FILE]
      ,A.[TEMPLATE_FILE_DATA]
      ,A.[LOGO_FILE]
      ,A.[LOGO_FILE_DATA]
      ,A.[FILE_REPORT_NAME]
      ,A.[FILE_REPORT_XML]
      ,A.[IS_SYSTEM]
      ,A.[GHI_CHU]
      ,A.[FILE_PREVIEW_NAME1]
      ,A.[FILE_PREVIEW_DATA1]
      ,A.[FILE_PREVIEW_NAME2]
      ,A.[FILE_PREVIEW_DATA2]
      ,A.[VERSION]
      ,A.[SO_KY_TU_TEN_HANG]
      ,A.[SO_KY_TU_TIEN_BANG_CHU1]
      ,A.[SO_KY_TU_TIEN_BANG_CHU2]
      ,A.[LIEN1_MAU]
      ,A.[LIEN2_MAU]
      ,A.[LIEN3_MAU]
      ,A.[LIEN4_MAU]
      ,A.[LIEN5_MAU]
      ,A.[LIEN6_MAU]
      ,A.[LIEN7_MAU]
      ,A.[LIEN8_MAU]
      ,A.[LIEN9_MAU]
      ,A.[LIEN1_ANH]
      ,A.[LIEN2_ANH]
      ,A.[LIEN3_ANH]
      ,A.[LIEN4_ANH]
      ,A.[LIEN5_ANH]
      ,A.[LIEN6_ANH]
      ,A.[LIEN7_ANH]
      ,A.[LIEN8_ANH]
      ,A.[LIEN9_ANH]
      ,A.[LIEN1_ANH_DATA]
      ,A.[LIEN2_ANH_DATA]
      ,A.[LIEN3_ANH_DATA]
      ,A.[LIEN4_ANH_DATA]
      ,A.[LIEN5_ANH_DATA]
      ,A.[LIEN6_ANH_DATA]
      ,A.[LIEN7_ANH_DATA]
      ,A.[LIEN8_ANH_DATA]
      ,A.[LIEN9_ANH_DATA]
      ,A.[IS_A5]
      ,A.[IS_ENG_VIET]
      ,A.[IS_ENG_FULL]
      ,A.[SO_DONG_HANG]
      ,A.[GUID_DPHATHANH_KHOITAO]
      ,A.[IS_IN_NGANG]
      ,A.[NGAY_DONG_BO]
      ,A.[TRANG_THAI_DONG_BO]
      ,A.[GHI_CHU_DONG_BO]  from DPHATHANH_KHOITAO_TEMPLATE A  
                            left join DPHATHANH_KHOITAO B on  A.DPHATHANH_KHOITAOID =B.DPHATHANH_KHOITAOID  where A.DPHATHANH_KHOITAO_TMPLATEID={0}", id);
                            var dataHoaDon = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                            


                            using (var service = Common.CreateService())
                            {
                                // Only DataHoaDon and TransactionId are set on this request;
                                // DataFile and DataCT are not filled here.
                                var request = new DongBoHoaDonRequest();
                                request.DataHoaDon = dataHoaDon;
                                request.TransactionId = Guid.NewGuid().ToString();
                                var res = service.DongBoTemplateXSLT(request);
                                var status = "S";
                                var ref_ = "";
                                if (res.TransactionStatus != 1)
                                {
                                    status = "N";
                                }
                                ref_ = res.DongBoReferenceId;
                                var message = "Success";
                                if (Common.CheckHasError(res.MsgError))
                                {
                                    message = res.MsgError.Description;
                                    status = "E";
                                }


                                // The outcome goes to the EINVOICE_SEND_TEMPLATE row; this routine
                                // writes nothing back to DPHATHANH_KHOITAO_TEMPLATE.
                                sql = string.Format("SELECT * FROM EINVOICE_SEND_TEMPLATE WHERE EINVOICE_SEND_TEMPLATEID={0} ", einvoice_sendid);
                                var dataInvoice = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                                if (dataInvoice.Tables[0].Rows.Count > 0)
                                {
                                    dataInvoice.Tables[0].Rows[0]["NGAY_DONG_BO"] = DateTime.Now;
                                    dataInvoice.Tables[0].Rows[0]["REFERENCE"] = ref_;
                                    dataInvoice.Tables[0].Rows[0]["TRANG_THAI"] = status;
                                    dataInvoice.Tables[0].Rows[0]["GHI_CHU"] = message;
                                    SqlHelper.UpdateDataSet(sql, dataInvoice, conn);
                                }


                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Common.LogError(ex, "DongBoHoaDon");
            }
        }









        public static void DongBo()
        {
        }

        /// <summary>
        /// Drains the EINVOICE_SEND queue for invoices that have a signed file. It sends the header
        /// with its electronic-invoice columns and file data, plus the DHOADON_HANG lines, to
        /// DongBoThongTinHoaDon, then stamps the EINVOICE_SEND row. Here GIAO_DICHID holds the
        /// invoice id.
        /// </summary>
        public static void DongBoHoaDonKySo()
        {
            try
            {
                using (SqlConnection conn = Common.CreateSqlConnection())
                {
                    // The join is per file, so an invoice with two signed DHOADON_FILE rows
                    // appears twice in the batch and is sent twice in one run.
                    var sql = string.Format("select TOP {0} GIAO_DICHID,EINVOICE_SENDID from EINVOICE_SEND S INNER JOIN DHOADON_FILE H ON S.GIAO_DICHID=H.DHOADONID where ISNULL(S.TRANG_THAI,'N') IN ('N','E') AND ISNULL(H.FILE_ISSIGN,0)=1", Common.SoLuongHoaDonDongBo);
                    var ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                    foreach (DataRow row in ds.Tables[0].Rows)
                    {

                        var id = Common.CheckNullNumberD(row["GIAO_DICHID"]);
                        var einvoice_sendid = Common.CheckNullNumberD(row["EINVOICE_SENDID"]);
                        if (id > 0)
                        {
                            // Joining files and partitions yields one header row per file, so
                            // dataHoaDon can hold several rows for one invoice. The electronic
                            // content appears as NOI_DUNG_HOA_DON_DIEN_TU.
                            sql = string.Format(@"SELECT A.*
	  ,DT.MA_QR_CODE
	  ,DT.MA_XAC_THUC
	  ,DT.SO_XAC_THUC
	  ,DT.SO_XAC_THUC_GOC
	  ,DT.NOI_DUNG AS NOI_DUNG_HOA_DON_DIEN_TU
	  ,DT.TRANG_THAI_DIEU_CHINH
	  ,F.BUYER_ISSIGN
	  ,F.FILE_ISSIGN
	  ,P.FILE_DATA
        ,F.[FILE_NAME]
        ,F.[FILE_SIZE]
        ,F.[FILE_TYPE]
	   from DHOADON A LEFT JOIN DHOADON_DIEN_TU DT ON A.DHOADONID=DT.DHOADONID
	  LEFT  JOIN DHOADON_FILE F ON A.DHOADONID=F.DHOADONID 
	  LEFT  JOIN DHOADON_FILE_PARTITION P ON F.DHOADON_FILEID=P.DHOADON_FILEID where A.DHOADONID={0}", id);
                            var dataHoaDon = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                            sql = string.Format(@"select  DHOADONID,[DHOADON_HANGID]
      ,[DHANGHOAID]
      ,[STT]
      ,[TEN_HANG]
      ,[MA_DVT]
      ,[SO_LUONG]
      ,[SO_LUONG_NHAP]
      ,[DON_GIA]
      ,[CHIET_KHAU_PHAN_TRAM]
      ,[CHIET_KHAU_TIEN]
      ,[THANH_TIEN]
      ,[GHI_CHU]
      ,[VAT]
      ,[VAT_TIEN]
      ,[MA_HANG]
      ,[DON_GIA_NT]
      ,[THANH_TIEN_NT]
      ,[SO_LO]
      ,[HAN_DUNG]
      ,[IS_TINH_THUE]
      ,[SO_VE]
      ,[HANH_TRINH]
      ,[IS_GIAM_TRU]
      ,[CHIET_KHAU_TIEN_NT]
      ,[MA_KHO]
      ,[SO_LUONG_DN]
      ,[SO_DON_HANG]
      ,[TEN_HANG_HANG_KHONG]
      ,[SO_LUONG_PSC]
      ,[SO_LUONG_BDL]
      ,[DINH_MUC_PSC]
      ,[GUID_DHOADON]
      ,[IS_DIEU_CHINH]
      ,[SO_LUONG_GOC]
      ,[DON_GIA_GOC]
      ,[THANH_TIEN_GOC]
      ,[VAT_TIEN_GOC]
      ,[VAT_GOC]
      ,[DON_GIA_NT_GOC]
      ,[THANH_TIEN_NT_GOC] from DHOADON_HANG where DHOADONID={0}", id);
                            var dataHoaDonHang = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);



                            using (var service = Common.CreateService())
                            {
                                var request = new DongBoHoaDonRequest();
                                // In this routine the DHOADON_HANG lines travel in the DataFile
                                // field, while the file bytes ride on the header rows as
                                // FILE_DATA.
                                request.DataFile = dataHoaDonHang;
                                request.DataHoaDon = dataHoaDon;
                                request.TransactionId = Guid.NewGuid().ToString();
                                var res = service.DongBoThongTinHoaDon(request);
                                var status = "S";
                                var ref_ = "";
                                if (res.TransactionStatus != 1)
                                {
                                    status = "N";
                                }
                                ref_ = res.DongBoReferenceId;
                                var message = "Success";
                                if (Common.CheckHasError(res.MsgError))
                                {
                                    message = res.MsgError.Description;
                                    status = "E";
                                }


                                // The outcome goes to the EINVOICE_SEND row; IS_DONG_BO_WEBSITE is
                                // not touched by this routine.
                                sql = string.Format("SELECT * FROM EINVOICE_SEND WHERE EINVOICE_SENDID={0} ", einvoice_sendid);

                                var dataInvoice = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                                if (dataInvoice.Tables[0].Rows.Count > 0)
                                {
                                    dataInvoice.Tables[0].Rows[0]["NGAY_DONG_BO"] = DateTime.Now;
                                    dataInvoice.Tables[0].Rows[0]["REFERENCE"] = ref_;
                                    dataInvoice.Tables[0].Rows[0]["TRANG_THAI"] = status;
                                    dataInvoice.Tables[0].Rows[0]["GHI_CHU"] = message;
                                    SqlHelper.UpdateDataSet(sql, dataInvoice, conn);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Common.LogError(ex, "DongBoHoaDon");
            }
        }

        /// <summary>
        /// Pulls buyer-signed invoice content from the service one record per call and stores it
        /// locally. The GUID of the last record received is passed back as a cursor, starting from
        /// an empty string. The loop ends on a service error, a SoBG of 0, an empty GUID or
        /// content, or a local update that writes no row. Example: the first call returns invoice X
        /// with SoBG 3, so the next call sends X's GUID.
        /// </summary>
        public static void DongBoHoaDon_KhachHangKy()
        {
            try
            {
                // One service client serves the whole loop, while each iteration opens and closes
                // its own database connection.
                using (var service = Common.CreateService())
                {
                    var guid = "";
                    int soBG = 1;
                    while (soBG >= 1)
                    {
                        var res = service.DongBoHoaDonKhachHangKy(guid);
                        // Here any non-null MsgError ends the loop, unlike the CheckHasError test
                        // the push routines use.
                        if (res.MsgError != null)
                        {
                            Common.LogInfo(res.MsgError.Message, res.MsgError.Description);
                            break;
                        }
                        if (res.SoBG == 0)
                        {
                            break;
                        }
                        if (string.IsNullOrEmpty(res.GUID_DHOADON) || string.IsNullOrEmpty(res.ContentHD))
                        {
                            break;
                        }
                        using (SqlConnection conn = Common.CreateSqlConnection())
                        {
                            var sql = "";
                            // The GUID is quote-doubled because it is placed directly into the SQL
                            // text.
                            var guidSql = res.GUID_DHOADON.Replace("'", "''");
                            // For PDF content the target is the partition row of the invoice's
                            // .pdf file; otherwise it is the DHOADON_DIEN_TU row, whose NOI_DUNG
                            // is overwritten.
                            if (res.IsPDF)
                            {
                                var sql_file = string.Format("select * from DHOADON_FILE WHERE GUID_DHOADON ='{0}'", guidSql);
                                var ds_temp = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql_file);
                                var dhoadon_fileid = "";
                                var ma_dv = "";
                                if (ds_temp.Tables[0].Rows.Count >= 1)
                                {
                                    // The backward loop overwrites on every match, so the .pdf row
                                    // with the lowest index wins. Example: a.pdf, b.xml, c.pdf
                                    // picks c at i=2, then a at i=0, and a is used.
                                    for (int i = ds_temp.Tables[0].Rows.Count - 1; i >= 0; i--)
                                    {
                                        if (ds_temp.Tables[0].Rows[i]["FILE_NAME"].ToString().ToLower().Contains(".pdf"))
                                        {
                                            dhoadon_fileid = ds_temp.Tables[0].Rows[i]["DHOADON_FILEID"].ToString();
                                            ma_dv = ds_temp.Tables[0].Rows[i]["MA_DV"].ToString();
                                        }
                                    }
                                }
                                // If no ".pdf" file was found, dhoadon_fileid stays empty, and the
                                // query compares against NULL, so it returns no rows.
                                sql = string.Format("SELECT * from  DHOADON_FILE_PARTITION  where DHOADON_FILEID ={0} and MA_DV='{1}'", string.IsNullOrEmpty(dhoadon_fileid) ? "NULL" : dhoadon_fileid, ma_dv.Replace("'", "''"));

                            }
                            else
                            {
                                sql = string.Format("SELECT * FROM DHOADON_DIEN_TU where DHOADONID in(select DHOADONID from DHOADON WHERE GUID_DHOADON ='{0}')", guidSql);
                            }


                            var ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                            decimal dhoadonid = default(decimal);
                            // Only the first row returned is changed, and its DHOADONID column
                            // supplies the id for the BUYER_IS_SIGN update below.
                            if (ds.Tables[0].Rows.Count > 0)
                            {
                                dhoadonid = Common.CheckNullNumberD(ds.Tables[0].Rows[0]["DHOADONID"]);
                                if (res.IsPDF)
                                    ds.Tables[0].Rows[0]["FILE_DATA"] = res.ContentHD;
                                else
                                    ds.Tables[0].Rows[0]["NOI_DUNG"] = res.ContentHD;
                                // A result of 0 or less counts as failure. It is logged and the
                                // whole pull loop stops, leaving later records for the next run.
                                var iResult = SqlHelper.UpdateDataSet(sql, ds, conn);
                                if (iResult <= 0)
                                {
                                    Common.LogInfo("Lỗi khi cập nhật hóa đơn khách hàng đã ký", "Khách hàng ký");
                                    break;
                                }

                            }
                            // This runs even when no target row was found; dhoadonid then keeps
                            // its default of 0, and the UPDATE uses that value.
                            var sql2 = string.Format("UPDATE DHOADON set BUYER_IS_SIGN =1 where DHOADONID={0}", dhoadonid);
                            var ret = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, sql2);
                        }
                        // The cursor and loop counter advance only after the record was handled; a
                        // break above leaves them as they were.
                        guid = res.GUID_DHOADON;
                        soBG = res.SoBG;
                    }

                }

            }
            catch (Exception ex)
            {
                Common.LogError(ex, "DongBoHoaDon_KhachHangKy");
            }
        }
        /// <summary>
        /// Fills the two sync queues. Invoices whose NGAY_TAO falls on today's date are queued as
        /// 'N' in EINVOICE_SEND_WEBSITE unless a queue row dated today already holds them, so a
        /// second run on the same day adds nothing new. Every template not yet in
        /// EINVOICE_SEND_TEMPLATE is queued as 'N', whatever its date.
        /// </summary>
        public static void MoveDataToDongBo()
        {
            try
            {
                // Dates are compared by year, month and day parts taken from DateTime.Now, so time
                // of day is ignored. The invoice filter and the already-queued check use the same
                // date.
                var sql = string.Format(@" INSERT into EINVOICE_SEND_WEBSITE(DHOADONID,TRANG_THAI,NGAY_TAO)
             Select DHOADONID,'N',GETDATE() from DHOADON a where DHOADONID not in(SELECT DHOADONID from EINVOICE_SEND_WEBSITE where 
            Year(NGAY_TAO) ={0} and Month(NGAY_TAO)={1} and day(NGAY_TAO)={2}) and  Year(NGAY_TAO) ={3} and Month(NGAY_TAO)={4} and day(NGAY_TAO)={5}", DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day);
                SqlConnection conn = Common.CreateSqlConnection();

                var ret = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, sql);
                // Unlike the invoice queue, this check has no date condition, so a template is
                // queued once and never again. Resending relies on its TRANG_THAI staying 'N' or
                // 'E'.
                sql = string.Format(@"INSERT into EINVOICE_SEND_TEMPLATE(DPHATHANH_KHOITAO_TMPLATEID,TRANG_THAI,NGAY_TAO)
             Select DPHATHANH_KHOITAO_TMPLATEID,'N',GETDATE() from DPHATHANH_KHOITAO_TEMPLATE a where DPHATHANH_KHOITAO_TMPLATEID not in(SELECT DPHATHANH_KHOITAO_TMPLATEID from EINVOICE_SEND_TEMPLATE )");


                var ret2 = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, sql);


            }
            catch (Exception ex)
            {
                Common.LogError(ex, "DongBoHoaDon_KhachHangKy");
            }
        }

        /// <summary>
        /// Sends payment sync for queued invoices and tracks it in its own columns, TRANG_THAI_TT
        /// and NGAY_DONG_BO_TT, apart from the invoice send status. Only the invoice GUID goes to
        /// DongBoThanhToan.
        /// </summary>
        public static void DongBoHoaDon_ThanhToan()
        {
            try
            {
                using (SqlConnection conn = Common.CreateSqlConnection())
                {
                    // ISNULL maps NULL to '', which is outside ('N','E'). A queue row is taken
                    // only once TRANG_THAI_TT has been set to 'N' or 'E'; rows left NULL are
                    // skipped, unlike the other queues.
                    var sql = string.Format("select TOP {0} DHOADONID,EINVOICE_SEND_WEBSITEID   from EINVOICE_SEND_WEBSITE S where ISNULL(S.TRANG_THAI_TT,'') IN ('N','E')", Common.SoLuongHoaDonDongBo);
                    var ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                    foreach (DataRow row in ds.Tables[0].Rows)
                    {

                        var id = Common.CheckNullNumberD(row["DHOADONID"]);
                        var einvoice_sendid = Common.CheckNullNumberD(row["EINVOICE_SEND_WEBSITEID"]);
                        if (id > 0)
                        {
                            sql = string.Format(@"select A.GUID_DHOADON from DHOADON A where A.DHOADONID={0}", id);
                            var dataHoaDon = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);

                            // If the invoice row is gone, the call still goes out with an empty
                            // GUID.
                            var guid = "";
                            if (dataHoaDon.Tables[0].Rows.Count > 0)
                                guid = dataHoaDon.Tables[0].Rows[0]["GUID_DHOADON"].ToString();
                            using (var service = Common.CreateService())
                            {



                                var res = service.DongBoThanhToan(guid);
                                var status = "S";
                                var ref_ = "";
                                if (res.TransactionStatus != 1)
                                {
                                    status = "N";
                                }
                                ref_ = res.DongBoReferenceId;
                                var message = "Success";
                                if (Common.CheckHasError(res.MsgError))
                                {
                                    message = res.MsgError.Description;
                                    status = "E";
                                }
                                

                                sql = string.Format("SELECT * FROM EINVOICE_SEND_WEBSITE WHERE EINVOICE_SEND_WEBSITEID={0} ", einvoice_sendid);
                                var dataInvoice = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql);
                                if (dataInvoice.Tables[0].Rows.Count > 0)
                                {
                                    dataInvoice.Tables[0].Rows[0]["NGAY_DONG_BO_TT"] = DateTime.Now;
                                    dataInvoice.Tables[0].Rows[0]["TRANG_THAI_TT"] = status;
                                    // The message is appended to the existing GHI_CHU after a
                                    // space instead of replacing it. Example: an existing
                                    // 'Success' becomes 'Success Success' after another successful
                                    // payment sync. A NULL GHI_CHU gives a leading space.
                                    dataInvoice.Tables[0].Rows[0]["GHI_CHU"] = dataInvoice.Tables[0].Rows[0]["GHI_CHU"].ToString()+ " "+message;
                                    SqlHelper.UpdateDataSet(sql, dataInvoice, conn);
                                }
                                // IS_DONG_BO_WEBSITE is set to 1 here too, after every payment
                                // call whatever the status.
                                sql = string.Format("UPDATE DHOADON set IS_DONG_BO_WEBSITE =1 where DHOADONID={0}", id);
                                var ret = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, sql);


                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Common.LogError(ex, "DongBoHoaDon");
            }
        }

    }
}
