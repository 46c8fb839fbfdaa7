// Example: the caller's part of the tax-message library 007 for one tax code. It sends the
// registration form (100) and, once that is accepted, an invoice for a code (200), a batch of
// invoices for a code (1000), an error notice (300), a summary table (400) and invoices without a
// code (203); then it fetches and applies the replies until every message has its final state.
// With no rows yet for the tax code, it first writes a small set of sample rows.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using TruyenNhanTVAN;

namespace TvanClient
{
    /// <summary>
    /// All helpers share the static conn and mst that Main sets. The connection is opened once and
    /// stays open for the whole run, so every helper assumes it is open.
    /// </summary>
    public static class Program
    {
        /// <summary>
        /// Opened in Main and disposed when Main's using ends. Command builds every query on it,
        /// and it is passed to each TruyenNhan business call.
        /// </summary>
        private static SqlConnection conn;
        /// <summary>
        /// The tax code from the MaSoThue setting. It filters the queries and is passed to each
        /// send and fetch call.
        /// </summary>
        private static string mst;

        public static int Main()
        {
            mst = ConfigurationManager.AppSettings["MaSoThue"];
            // The certificate file path is relative to the program folder. The certificate is
            // handed only to the error-notice and summary-table sends.
            X509Certificate2 cert = new X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings["CertificateFile"]), ConfigurationManager.AppSettings["CertificatePassword"]);
            using (conn = new SqlConnection(ConfigurationManager.AppSettings["ConnectionString"]))
            {
                conn.Open();
                // Sample rows are written only when no SDONVI row exists for the tax code, so a
                // second run reuses the rows and their earlier states.
                if (Common.CheckNullInt(Scalar("SELECT COUNT(*) FROM SDONVI WHERE MA_DV = @p0", mst)) == 0) GhiDuLieuMau();

                // Only registrations whose transfer state is null or 0 are sent. Nhan then keeps
                // fetching while any registration of the tax code sits in states 1 to 8.
                Gui(EnumLoaiThongDiep.GuiToKhaiDangKy, Ids("SELECT DDKSD_VOI_CQTHUEID FROM DDKSD_VOI_CQTHUE WHERE MA_DV = @p0 AND isnull(TRANG_THAI_TRUYEN_NHAN, 0) = 0", mst), new clsGuiThongDiepInput());
                Nhan(EnumLoaiThongDiep.GuiToKhaiDangKy, null);
                In("Registration", "SELECT DDKSD_VOI_CQTHUEID, TRANG_THAI_TRUYEN_NHAN, SO_THONG_BAO_THUE_CHAP_NHAN, THONG_BAO_TRUYEN_NHAN FROM DDKSD_VOI_CQTHUE");

                // Invoices for a code (symbol starting with C): the first alone (200), the others as one batch (1000).
                List<decimal> coMa = Ids("SELECT DHOADONID FROM DHOADON WHERE BEN_BAN_MA_DV = @p0 AND KY_HIEU LIKE 'C%' AND isnull(TRANG_THAI_TRUYEN_NHAN, 0) = 0 ORDER BY DHOADONID", mst);
                // The first id goes as a single 200 message, with its XML read back from the
                // stored file. Of the sample's C24TAA invoices 1, 2 and 3, invoice 1 goes here and
                // 2 and 3 go in the batch.
                if (coMa.Count > 0) Gui(EnumLoaiThongDiep.GuiHoaDonCapMa, new List<decimal> { coMa[0] }, new clsGuiThongDiepInput { XmlDuLieu = NoiDungHoaDon(coMa[0]) });
                List<string> maLo = null;
                if (coMa.Count > 1)
                {
                    // Each batch entry carries its own id together with its XML, whereas Gui
                    // passes only an id list.
                    clsGuiThongDiepInput lo = new clsGuiThongDiepInput { DanhSachXML = new List<clsNoiDungCapMa>() };
                    for (int i = 1; i < coMa.Count; i++) lo.DanhSachXML.Add(new clsNoiDungCapMa { DHOADONID = coMa[i], NoiDungXML = NoiDungHoaDon(coMa[i]) });
                    clsGuiThongDiepOutput output = new clsGuiThongDiepOutput();
                    TruyenNhan_CapMaBusiness.TheoLo_GuiThongDiep_CapMa(mst, conn, ref output, lo);
                    // Success is read here from an empty error string, unlike Gui, which reads the
                    // return value of GuiThongDiep.
                    Console.WriteLine("Sent 1000: " + (output.error == "" ? string.Join(",", output.MaThongDiep) : output.error));
                    // Used only to fetch the batch replies in the loop below. It stays null when
                    // there were fewer than two invoices.
                    maLo = output.MaThongDiep;
                }
                // Invoices with a reason for an error notice.
                List<decimal> saiSot = Ids("SELECT DHOADONID FROM DHOADON WHERE BEN_BAN_MA_DV = @p0 AND LY_DO_XU_LY IS NOT NULL AND isnull(TRANG_THAI_TRUYEN_NHAN_SAI_SOT, 0) = 0", mst);
                // In the sample rows only invoice C24TAA 9 has a reason. It was already set to
                // state 9, so it reaches this notice but not the 200 query.
                if (saiSot.Count > 0) Gui(EnumLoaiThongDiep.ThongBaoSaiSot, saiSot, new clsGuiThongDiepInput { certDefault = cert });
                // Summary tables not sent yet, one message per table.
                Dictionary<decimal, List<string>> bangTH = new Dictionary<decimal, List<string>>();
                // Each table is sent alone, and its message codes are kept under its id, or null
                // when the send failed.
                foreach (decimal id in Ids("SELECT TRUYEN_NHAN_BANG_TONG_HOPID FROM TRUYEN_NHAN_BANG_TONG_HOP WHERE MA_DV = @p0 AND isnull(TRANG_THAI_TRUYEN_NHAN, 0) = 0", mst))
                    bangTH[id] = Gui(EnumLoaiThongDiep.BangDuLieuTongHop, new List<decimal> { id }, new clsGuiThongDiepInput { certDefault = cert });

                // Invoices without a code (symbol starting with K) that no summary table took.
                List<decimal> khongMa = Ids("SELECT DHOADONID FROM DHOADON WHERE BEN_BAN_MA_DV = @p0 AND KY_HIEU LIKE 'K%' AND TRANG_THAI_HOA_DON = 3 AND isnull(TRANG_THAI_TRUYEN_NHAN, 0) = 0", mst);
                // The sample's K invoices (K24TAA 1 and K24TXD 1 and 2) all have invoice state 3,
                // so all three go in one 203 message.
                if (khongMa.Count > 0) Gui(EnumLoaiThongDiep.ChuyenDuLieuDHKhongMa, khongMa, new clsGuiThongDiepInput());
                // At most 10 rounds, each after a 1.5-second pause, so waiting takes about 15
                // seconds plus the calls. The loop leaves early once no message is still pending.
                for (int lan = 0; lan < 10; lan++)
                {
                    Thread.Sleep(1500);
                    Nhan(EnumLoaiThongDiep.GuiHoaDonCapMa, null);
                    Nhan(EnumLoaiThongDiep.ChuyenDuLieuDHKhongMa, null);
                    Nhan(EnumLoaiThongDiep.ThongBaoSaiSot, null);
                    // Tables whose send failed have a null entry and are skipped. Each fetch names
                    // the table's own message codes and id.
                    foreach (KeyValuePair<decimal, List<string>> bang in bangTH)
                        if (bang.Value != null) Nhan(EnumLoaiThongDiep.BangDuLieuTongHop, new clsNhanThongDiepInput { ListMaThongDiep = bang.Value, DanhSachID = new List<decimal> { bang.Key } });
                    // The batch replies are fetched by the batch's message codes through the batch
                    // business call, not through LayKetQuaThongDiep.
                    if (maLo != null)
                    {
                        clsNhanThongDiepOutput output = new clsNhanThongDiepOutput();
                        TruyenNhan_CapMaBusiness.TheoLo_NhanThongDiep(mst, conn, new clsNhanThongDiepInput { ListMaThongDiep = maLo }, ref output);
                    }
                    // Counts messages above state 0 and below 7 for types 203 and 400, or below 9
                    // for the rest. For example, a 400 message at state 7 counts as finished,
                    // while a 200 message at 7 keeps the loop going.
                    if (Common.CheckNullInt(Scalar("SELECT COUNT(*) FROM TRUYEN_NHAN_THONG_BAO_GUI WHERE MA_DV = @p0 AND TRANG_THAI_PHAN_HOI > 0 AND TRANG_THAI_PHAN_HOI < (CASE WHEN MA_LOAI IN (203, 400) THEN 7 ELSE 9 END)", mst)) == 0) break;
                }
                // The three listings print every row of their tables, not only those of this tax
                // code.
                In("Messages", "SELECT MA_LOAI, MA_THONG_DIEP, TRANG_THAI_PHAN_HOI, THONG_BAO_PHAN_HOI FROM TRUYEN_NHAN_THONG_BAO_GUI ORDER BY TRUYEN_NHAN_THONG_BAO_GUIID");
                In("Invoices", "SELECT DHOADONID, KY_HIEU, SO_HOA_DON, TRANG_THAI_TRUYEN_NHAN, SO_XAC_THUC, TRANG_THAI_TRUYEN_NHAN_SAI_SOT, SO_THONG_BAO_TRUYEN_NHAN_SAI_SOT, THONG_BAO_TRUYEN_NHAN FROM DHOADON ORDER BY DHOADONID");
                In("Summary tables", "SELECT TRUYEN_NHAN_BANG_TONG_HOPID, KY_DU_LIEU, SO_THU_TU, TRANG_THAI_TRUYEN_NHAN FROM TRUYEN_NHAN_BANG_TONG_HOP");
            }
            return 0;
        }

        private static List<string> Gui(EnumLoaiThongDiep loai, List<decimal> ids, clsGuiThongDiepInput input)
        {
            // An empty list sends nothing and returns null, the same result as a failed send, so
            // callers have nothing to fetch either way.
            if (ids.Count == 0) return null;
            clsGuiThongDiepOutput output = new clsGuiThongDiepOutput();
            // A return value of 1 means success. Any other value leaves the reason in
            // output.error.
            int ketQua = TruyenNhanBusiness.GuiThongDiep(loai, mst, conn, ids, ref output, input);
            Console.WriteLine("Sent " + (int)loai + ": " + (ketQua == 1 ? string.Join(",", output.MaThongDiep) : output.error));
            return ketQua == 1 ? output.MaThongDiep : null;
        }

        private static void Nhan(EnumLoaiThongDiep loai, clsNhanThongDiepInput input)
        {
            // A registration is waited for, since the later messages need it accepted.
            for (int lan = 0; lan < 10; lan++)
            {
                clsNhanThongDiepOutput output = new clsNhanThongDiepOutput();
                // A null input is replaced by an empty one before the call.
                TruyenNhanBusiness.LayKetQuaThongDiep(loai, mst, conn, input ?? new clsNhanThongDiepInput(), ref output);
                if (!string.IsNullOrEmpty(output.error)) Console.WriteLine("Replies " + (int)loai + ": " + output.error);
                // Every other type returns after one fetch. A registration is fetched again, up to
                // 10 times 1.5 seconds apart, while any registration row of the tax code is in a
                // state from 1 to 8.
                if (loai != EnumLoaiThongDiep.GuiToKhaiDangKy || Common.CheckNullInt(Scalar("SELECT COUNT(*) FROM DDKSD_VOI_CQTHUE WHERE MA_DV = @p0 AND TRANG_THAI_TRUYEN_NHAN > 0 AND TRANG_THAI_TRUYEN_NHAN < 9", mst)) == 0) return;
                Thread.Sleep(1500);
            }
        }

        private static string NoiDungHoaDon(decimal id)
        {
            // Expects the stored NOI_DUNG bytes to be a GZip stream of UTF-8 text, and reads it
            // back whole.
            using (GZipStream gzip = new GZipStream(new MemoryStream((byte[])Scalar("SELECT NOI_DUNG FROM DHOADON_DIENTU_FILE WHERE DHOADONID = @p0", id)), CompressionMode.Decompress))
            using (StreamReader reader = new StreamReader(gzip, Encoding.UTF8))
                return reader.ReadToEnd();
        }

        /// <summary>A taxpayer with its TVAN settings, a registration form, invoices and a summary table.</summary>
        private static void GhiDuLieuMau()
        {
            Console.WriteLine("Writing sample rows for " + mst);
            // The taxpayer names tax office 10100, which the next insert creates. The TVAN
            // settings take their URL from the TvanUrl setting.
            Exec("INSERT INTO SDONVI (MA_DV, TEN_DV, EMAIL, DIEN_THOAI, MA_CO_QUAN_THUE) VALUES (@p0, N'Công ty Mẫu', 'ketoan@example.com', '0240000000', '10100')", mst);
            Exec("INSERT INTO SCO_QUAN_THUE (MA_CO_QUAN_THUE, TEN_CO_QUAN_THUE) VALUES ('10100', N'Cục Thuế Hà Nội')");
            Exec("INSERT INTO DCONFIG_TRUYEN_NHAN (MA_DV, ETVAN_URL, ETVAN_USERNAME, ETVAN_PASSWORD) VALUES (@p0, @p1, 'tvanuser', 'tvanpass')", mst, ConfigurationManager.AppSettings["TvanUrl"]);
            // The registration row is inserted without a transfer state, so when that column holds
            // null the send query in Main picks it up.
            Exec("INSERT INTO DDKSD_VOI_CQTHUE (MA_DV, NOI_DUNG_XML, DIA_DANH, MA_CQT_QUANLY, CQT_QUANLY) VALUES (@p0, @p1, N'Hà Nội', '10100', N'Cục Thuế Hà Nội')", mst,
                "<TKhai><DLTKhai Id=\"data\"><TTChung><PBan>2.0.0</PBan><MSo>01/ĐKTĐ-HĐĐT</MSo><HThuc>1</HThuc><TNNT>Công ty Mẫu</TNNT><MST>" + mst + "</MST><DDanh>Hà Nội</DDanh><NLap>2024-05-01</NLap></TTChung></DLTKhai><DSCKS><NNT /></DSCKS></TKhai>");
            HoaDon("C24TAA", "1", "2024-05-10", mst, 3, null);
            HoaDon("C24TAA", "2", "2024-05-11", mst, 3, null);
            HoaDon("C24TAA", "3", "2024-05-12", "0109999999", 3, null);   // seller's tax code wrong: rejected
            HoaDon("K24TAA", "1", "2024-05-13", mst, 3, null);
            // Giving invoice 9 a reason makes it the one sample invoice the error-notice query
            // selects.
            decimal id = HoaDon("C24TAA", "9", "2024-03-01", mst, 3, "Sai địa chỉ người mua");
            // State 9 keeps this invoice out of the unsent-invoice queries, which require state
            // null or 0.
            Exec("UPDATE DHOADON SET TRANG_THAI_TRUYEN_NHAN = 9, SO_XAC_THUC = '00A1B2C3D4E5F60718293A4B5C6D7E8F90', IS_TT68 = 1 WHERE DHOADONID = @p0", id);
            HoaDon("K24TXD", "1", "2024-04-05", mst, 3, null);
            HoaDon("K24TXD", "2", "2024-04-06", mst, 3, null);
            // The 04/2024 summary table is inserted without a transfer state, so when that column
            // holds null the summary-table query in Main sends it.
            Exec("INSERT INTO TRUYEN_NHAN_BANG_TONG_HOP (MA_DV, LOAI_KY_DU_LIEU, KY_DU_LIEU, TU_NGAY, DEN_NGAY, LAN_DAU, BO_SUNG_LAN_THU, SO_THU_TU, TRANG_THAI_XAC_NHAN_GUI) VALUES (@p0, 'T', '04/2024', '2024-04-01', '2024-04-30', 1, 0, 0, 1)", mst);
        }

        /// <summary>
        /// The row's seller is always mst, while mstBan goes only into the XML. Invoice C24TAA 3
        /// therefore has a row of this taxpayer but XML naming another tax code.
        /// </summary>
        private static decimal HoaDon(string kyHieu, string so, string ngay, string mstBan, int trangThai, string lyDo)
        {
            // A null lyDo is passed as DBNull.Value, since a null value would leave the parameter
            // unsupplied.
            Exec("INSERT INTO DHOADON (GUID_DHOADON, MAU_SO, KY_HIEU, SO_HOA_DON, NGAY_HOA_DON, BEN_BAN_MA_DV, BEN_MUA_MA_DV, BEN_MUA_TEN_DV, TONG_TIEN_HANG, TONG_VAT, TONG_THANH_TOAN, TRANG_THAI_HOA_DON, LY_DO_XU_LY) "
                + "VALUES (@p0, '1', @p1, @p2, @p3, @p4, '0100000002', N'Công ty Mua', 1000000, 100000, 1100000, @p5, @p6)", Guid.NewGuid().ToString(), kyHieu, so, DateTime.Parse(ngay), mst, trangThai, (object)lyDo ?? DBNull.Value);
            // The id is taken as the largest DHOADONID, which assumes no other row entered DHOADON
            // between the insert and this query.
            decimal id = Common.CheckNullDecimal(Scalar("SELECT MAX(DHOADONID) FROM DHOADON"));
            string xml = "<HDon><DLHDon Id=\"data\"><TTChung><PBan>2.0.0</PBan><THDon>Hóa đơn giá trị gia tăng</THDon><KHMSHDon>1</KHMSHDon><KHHDon>" + kyHieu + "</KHHDon><SHDon>" + so
                + "</SHDon><NLap>" + ngay + "</NLap></TTChung><NDHDon><NBan><Ten>Công ty Mẫu</Ten><MST>" + mstBan + "</MST></NBan><NMua><Ten>Công ty Mua</Ten><MST>0100000002</MST></NMua>"
                + "<TToan><TgTCThue>1000000</TgTCThue><TgTThue>100000</TgTThue><TgTTTBSo>1100000</TgTTTBSo></TToan></NDHDon></DLHDon><DSCKS><NBan /></DSCKS></HDon>";
            // The XML is stored through CommonFunction.ConvertCompress, and NoiDungHoaDon later
            // reads the column back as GZip text.
            Exec("INSERT INTO DHOADON_DIENTU_FILE (DHOADONID, NOI_DUNG) VALUES (@p0, @p1)", id, CommonFunction.ConvertCompress(xml));
            return id;
        }

        private static void In(string title, string sql)
        {
            Console.WriteLine("== " + title);
            // Only the first result table is printed. DBNull values print as empty text in the
            // joined row.
            DataTable table = SqlHelper.ExecuteDataset(conn, CommandType.Text, sql).Tables[0];
            foreach (DataRow row in table.Rows) Console.WriteLine("  " + string.Join(" | ", row.ItemArray));
        }

        /// <summary>
        /// Reads the first column of each row as a decimal, in the order the query returns the
        /// rows.
        /// </summary>
        private static List<decimal> Ids(string sql, params object[] values)
        {
            List<decimal> ids = new List<decimal>();
            using (SqlCommand command = Command(sql, values))
            using (SqlDataReader reader = command.ExecuteReader())
                while (reader.Read()) ids.Add(Convert.ToDecimal(reader[0]));
            return ids;
        }

        private static SqlCommand Command(string sql, object[] values)
        {
            SqlCommand command = new SqlCommand(sql, conn);
            // Values bind to @p0, @p1 and so on by position, with types inferred by AddWithValue.
            for (int i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i]);
            return command;
        }

        private static void Exec(string sql, params object[] values)
        {
            using (SqlCommand command = Command(sql, values)) command.ExecuteNonQuery();
        }

        private static object Scalar(string sql, params object[] values)
        {
            // Returns null when the query yields no rows, and DBNull.Value when the first value is
            // SQL NULL.
            using (SqlCommand command = Command(sql, values)) return command.ExecuteScalar();
        }
    }
}
