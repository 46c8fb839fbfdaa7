/*
 * Runs TruyenNhanBusiness and TruyenNhan_CapMaBusiness end to end against a SQL server and a TVAN
 * web server that a class fixture starts once. Each test gets its own database seeded with one
 * unit, its tax office and a TVAN account. Tests send a message through Gui or the business
 * methods, then poll through Nhan or Until until a status column reaches the value the test
 * expects, because the TVAN server holds each reply back by DelayMs. Many queries have no WHERE
 * clause because each database holds only the rows its test inserts. All state lives in that
 * database and in the static settings of the business classes.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using TestSupport;
using TvanStandIn;
using Xunit;

// TruyenNhanBusiness keeps its settings in static fields, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace TruyenNhanTVAN.Tests
{
    /// <summary>
    /// Shared by every test in TruyenNhanTests through IClassFixture, so both servers are started
    /// once and disposed after the last test.
    /// </summary>
    public sealed class StandIns : IDisposable
    {
        /// <summary>
        /// The TVAN server is given this delay. The polling deadline in Until and the sleep in the
        /// receipt-order test are both derived from it.
        /// </summary>
        public const int DelayMs = 1000;
        /// <summary>
        /// The field initializer starts SQL before the constructor body starts the TVAN server.
        /// </summary>
        public readonly SqlStandIn Sql = SqlStandIn.Start();
        public readonly TvanServer Tvan;

        public StandIns()
        {
            // FreePort picks a loopback port that is not in use, so runs don't clash on a fixed
            // port.
            Tvan = new TvanServer(Loopback.FreePort(), TimeSpan.FromMilliseconds(DelayMs));
        }

        public void Dispose()
        {
            // Disposed in the reverse order of starting.
            Tvan.Dispose();
            Sql.Dispose();
        }
    }

    public class TruyenNhanTests : IClassFixture<StandIns>, IDisposable
    {
        private const string Mst = "0100000001";
        private readonly SqlConnection conn;
        /// <summary>
        /// Used as certDefault for the error notices and the summary tables, which are sent with a
        /// certificate.
        /// </summary>
        private readonly X509Certificate2 cert = new X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cert.pfx"), "test");

        public TruyenNhanTests(StandIns standIns)
        {
            // xUnit builds a new instance for every test, so every test gets a new database named
            // from 12 characters of a new Guid.
            string cs = standIns.Sql.CreateDatabase("TN" + Guid.NewGuid().ToString("N").Substring(0, 12), "local");
            conn = new SqlConnection(cs);
            conn.Open();
            Exec("INSERT INTO SDONVI (MA_DV, TEN_DV, EMAIL, DIEN_THOAI, MA_CO_QUAN_THUE) VALUES (@p0, N'Công ty Thử Nghiệm', 'ketoan@example.com', '0240000000', '10100')", Mst);
            Exec("INSERT INTO SCO_QUAN_THUE (MA_CO_QUAN_THUE, TEN_CO_QUAN_THUE) VALUES ('10100', N'Cục Thuế Hà Nội')");
            // The account URL points at the TvanService.asmx endpoint of the fixture's TVAN
            // server, so sends and polls that don't name a URL reach it.
            Exec("INSERT INTO DCONFIG_TRUYEN_NHAN (MA_DV, ETVAN_URL, ETVAN_USERNAME, ETVAN_PASSWORD) VALUES (@p0, @p1, 'tvanuser', 'tvanpass')", Mst, standIns.Tvan.Url + "TvanService.asmx");
        }

        public void Dispose()
        {
            conn.Dispose();
        }

        [Fact]
        public void Registration_100_ends_accepted()
        {
            // The returned id is the newest DDKSD_VOI_CQTHUE row, which is the form just inserted.
            decimal id = ToKhai(Mst);
            Assert.Equal(1, Gui(EnumLoaiThongDiep.GuiToKhaiDangKy, new List<decimal> { id }, new clsGuiThongDiepInput()));
            Assert.Equal(1, Int("SELECT TRANG_THAI_TRUYEN_NHAN FROM DDKSD_VOI_CQTHUE"));

            // Polls until the form's state is 9. The two notice numbers are only checked
            // afterwards, once all replies have been applied.
            Nhan(EnumLoaiThongDiep.GuiToKhaiDangKy, null, () => Int("SELECT TRANG_THAI_TRUYEN_NHAN FROM DDKSD_VOI_CQTHUE") == 9);
            Assert.EndsWith("/TB-ĐKĐT", Str("SELECT SO_THONG_BAO_THUE_CHAP_NHAN FROM DDKSD_VOI_CQTHUE"));
            Assert.EndsWith("/TB-TNĐT", Str("SELECT SO_THONG_BAO_THUE_TIEP_NHAN FROM DDKSD_VOI_CQTHUE"));
            Assert.Equal(9, Int("SELECT TRANG_THAI_PHAN_HOI FROM TRUYEN_NHAN_THONG_BAO_GUI"));

            // A second taxpayer's form goes out with its own TVAN account, whose replies that account then fetches.
            // Its account is registered first, which needs its unit row.
            const string mst2 = "0100000003";
            // Copies the first account's URL under new credentials, so the second taxpayer reaches
            // the same server with its own login.
            Exec("INSERT INTO DCONFIG_TRUYEN_NHAN (MA_DV, ETVAN_URL, ETVAN_USERNAME, ETVAN_PASSWORD) SELECT @p0, ETVAN_URL, 'tvanuser2', 'tvanpass2' FROM DCONFIG_TRUYEN_NHAN WHERE MA_DV = @p1", mst2, Mst);
            // Copies the first form and swaps the tax code inside its XML, giving a form for the
            // second taxpayer.
            Exec("INSERT INTO DDKSD_VOI_CQTHUE (MA_DV, NOI_DUNG_XML, DIA_DANH, MA_CQT_QUANLY, CQT_QUANLY) SELECT @p0, REPLACE(NOI_DUNG_XML, @p1, @p0), DIA_DANH, MA_CQT_QUANLY, CQT_QUANLY FROM DDKSD_VOI_CQTHUE WHERE MA_DV = @p1", mst2, Mst);
            List<decimal> toKhai2 = new List<decimal> { Dec("SELECT DDKSD_VOI_CQTHUEID FROM DDKSD_VOI_CQTHUE WHERE MA_DV = @p0", mst2) };
            clsGuiThongDiepOutput gui2 = new clsGuiThongDiepOutput();
            // With no SDONVI row for mst2 yet, the send returns 0 and the error ends with
            // "_DangKyTaiKhoan_TVAN".
            Assert.Equal(0, TruyenNhanBusiness.GuiThongDiep(EnumLoaiThongDiep.GuiToKhaiDangKy, mst2, conn, toKhai2, ref gui2, new clsGuiThongDiepInput()));
            Assert.EndsWith("_DangKyTaiKhoan_TVAN", gui2.error);
            Exec("INSERT INTO SDONVI (MA_DV, TEN_DV, EMAIL, DIEN_THOAI, MA_CO_QUAN_THUE) VALUES (@p0, N'Công ty Thứ Hai', 'ketoan@example.com', '0240000000', '10100')", mst2);
            // The same send succeeds once the unit row exists.
            Assert.Equal(1, TruyenNhanBusiness.GuiThongDiep(EnumLoaiThongDiep.GuiToKhaiDangKy, mst2, conn, toKhai2, ref gui2, new clsGuiThongDiepInput()));
            Until(() =>
            {
                clsNhanThongDiepOutput nhan2 = new clsNhanThongDiepOutput();
                // Passes the second account's credentials, since the replies must be fetched by
                // the account that sent the message.
                TruyenNhanBusiness.LayKetQuaThongDiep(EnumLoaiThongDiep.GuiToKhaiDangKy, mst2, conn, new clsNhanThongDiepInput { UsernameTVAN = "tvanuser2", PasswordTVAN = "tvanpass2" }, ref nhan2);
            }, () => Int("SELECT TRANG_THAI_TRUYEN_NHAN FROM DDKSD_VOI_CQTHUE WHERE MA_DV = @p0", mst2) == 9);
        }

        [Fact]
        public void Invoice_for_a_code_200_gets_the_code_written()
        {
            // Inserts the invoice with TRANG_THAI_HOA_DON 0; the XML sent below carries the same
            // number, so the reply maps back to this row.
            decimal id = HoaDon("1", 0);
            Assert.Equal(1, Gui(EnumLoaiThongDiep.GuiHoaDonCapMa, new List<decimal> { id }, new clsGuiThongDiepInput { XmlDuLieu = HoaDonXml("1", Mst) }));

            clsNhanThongDiepOutput nhan = Nhan(EnumLoaiThongDiep.GuiHoaDonCapMa, null, () => Int("SELECT TRANG_THAI_TRUYEN_NHAN FROM DHOADON") == 9);
            string code = Str("SELECT SO_XAC_THUC FROM DHOADON");
            // The tax office code has 34 characters. It is written to SO_XAC_THUC, returned as
            // MaCQTCap and placed in the MCCQT element of the gzipped stored file.
            Assert.Equal(34, code.Length);
            Assert.Equal(code, nhan.MaCQTCap);
            Assert.Contains("<MCCQT>" + code + "</MCCQT>", Gunzip((byte[])Value("SELECT NOI_DUNG FROM DHOADON_DIENTU_FILE WHERE DHOADONID = @p0", id)));

            // A send with no input object, while another user holds the send lock, leaves that lock held.
            Exec("INSERT INTO TRUYEN_NHAN_TRANSACTION (MA_DV, MA_LOAI_THONG_DIEP, NGUOI_XU_LY, NGAY_XU_LY, TRANG_THAI) VALUES (@p0, @p1, 'ketoan2', @p2, 1)", Mst, (int)EnumLoaiThongDiep.GuiHoaDonCapMa, DateTime.Now);
            clsGuiThongDiepOutput locked = new clsGuiThongDiepOutput();
            // This overload takes no input object. It returns 0, names the lock holder in the
            // error and leaves that user's lock row unchanged.
            Assert.Equal(0, TruyenNhanBusiness.GuiThongDiep(EnumLoaiThongDiep.GuiHoaDonCapMa, Mst, conn, new List<decimal> { id }, ref locked));
            Assert.Contains("ketoan2", locked.error);
            Assert.Equal(1, Int("SELECT TRANG_THAI FROM TRUYEN_NHAN_TRANSACTION WHERE NGUOI_XU_LY = 'ketoan2'"));
        }

        [Fact]
        public void Batch_1000_gets_a_code_for_each_invoice()
        {
            decimal id1 = HoaDon("2", 0), id2 = HoaDon("3", 0), daGui = HoaDon("7", 0);
            // State 1 marks this invoice as already sent, so the batch skips it.
            Exec("UPDATE DHOADON SET TRANG_THAI_TRUYEN_NHAN = 1 WHERE DHOADONID = @p0", daGui);
            clsGuiThongDiepInput input = new clsGuiThongDiepInput
            {
                DanhSachXML = new List<clsNoiDungCapMa>
                {
                    new clsNoiDungCapMa { DHOADONID = id1, NoiDungXML = "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + HoaDonXml("2", Mst) },
                    new clsNoiDungCapMa { DHOADONID = id2, NoiDungXML = HoaDonXml("3", Mst) },
                    new clsNoiDungCapMa { DHOADONID = daGui, NoiDungXML = HoaDonXml("7", Mst) }
                }
            };
            clsGuiThongDiepOutput gui = new clsGuiThongDiepOutput();
            Assert.Equal(1, TruyenNhan_CapMaBusiness.TheoLo_GuiThongDiep_CapMa(Mst, conn, ref gui, input));
            // The send leaves three rows in the log table, and the type 1000 row records 2
            // invoices.
            Assert.Equal(3, Int("SELECT COUNT(*) FROM TRUYEN_NHAN_THONG_BAO_GUI"));
            // The invoice sent before is left out of the envelope and of its count.
            Assert.Equal(2, Int("SELECT SO_LUONG FROM TRUYEN_NHAN_THONG_BAO_GUI WHERE MA_LOAI = 1000"));

            // The message codes returned by the send tell the batch poll which replies to fetch.
            clsNhanThongDiepInput nhanInput = new clsNhanThongDiepInput { ListMaThongDiep = gui.MaThongDiep };
            int ketQua = 0;
            Until(() =>
            {
                clsNhanThongDiepOutput nhan = new clsNhanThongDiepOutput();
                // ketQua holds the result of the last poll, the one after which both invoices
                // reached 9.
                ketQua = TruyenNhan_CapMaBusiness.TheoLo_NhanThongDiep(Mst, conn, nhanInput, ref nhan);
            }, () => Int("SELECT COUNT(*) FROM DHOADON WHERE TRANG_THAI_TRUYEN_NHAN = 9") == 2);
            Assert.Equal(1, ketQua);
            string code1 = Str("SELECT SO_XAC_THUC FROM DHOADON WHERE DHOADONID = @p0", id1), code2 = Str("SELECT SO_XAC_THUC FROM DHOADON WHERE DHOADONID = @p0", id2);
            Assert.Equal(34, code1.Length);
            Assert.NotEqual(code1, code2);
            Assert.Equal(9, Int("SELECT TRANG_THAI_PHAN_HOI FROM TRUYEN_NHAN_THONG_BAO_GUI WHERE MA_LOAI = 1000"));
        }

        [Fact]
        public void Invoices_without_a_code_203_end_received_and_a_wrong_one_rejected()
        {
            // Another seller's invoice of the same form, symbol and number stays as it is.
            Exec("INSERT INTO DHOADON (GUID_DHOADON, MAU_SO, KY_HIEU, SO_HOA_DON, BEN_BAN_MA_DV) VALUES (@p0, '1', 'C24TAA', '5', '0100000003')", Guid.NewGuid().ToString());
            decimal good = HoaDon("4", 3), wrong = HoaDon("5", 3);
            Exec("INSERT INTO DHOADON_DIENTU_FILE (DHOADONID, NOI_DUNG) VALUES (@p0, @p1)", good, CommonFunction.ConvertCompress(HoaDonXml("4", Mst)));
            // The wrong invoice's stored XML names a seller tax code other than the unit's.
            Exec("INSERT INTO DHOADON_DIENTU_FILE (DHOADONID, NOI_DUNG) VALUES (@p0, @p1)", wrong, CommonFunction.ConvertCompress(HoaDonXml("5", "0109999999")));
            // With null ids the send collects the unit's stored invoices in state 3 on its own.
            Assert.Equal(1, Gui(EnumLoaiThongDiep.ChuyenDuLieuDHKhongMa, null, new clsGuiThongDiepInput()));

            Nhan(EnumLoaiThongDiep.ChuyenDuLieuDHKhongMa, null, () => Int("SELECT TRANG_THAI_TRUYEN_NHAN FROM DHOADON WHERE DHOADONID = @p0", good) == 7);
            // The mismatched seller ends at -7 with a message mentioning "người bán", while the
            // good invoice reaches 7.
            Assert.Equal(-7, Int("SELECT TRANG_THAI_TRUYEN_NHAN FROM DHOADON WHERE DHOADONID = @p0", wrong));
            Assert.Contains("người bán", Str("SELECT THONG_BAO_TRUYEN_NHAN FROM DHOADON WHERE DHOADONID = @p0", wrong));
            Assert.Equal(0, Int("SELECT isnull(TRANG_THAI_TRUYEN_NHAN, 0) FROM DHOADON WHERE BEN_BAN_MA_DV = '0100000003'"));

            // The caller's two invoices that fit the size limit only one to a package both go out.
            string pad = "<!--" + new string('x', 600000) + "-->";
            decimal big1 = HoaDon("12", 3), big2 = HoaDon("13", 3);
            Assert.Equal(1, Gui(EnumLoaiThongDiep.ChuyenDuLieuDHKhongMa, null, new clsGuiThongDiepInput
            {
                DanhSachXML = new List<clsNoiDungCapMa>
                {
                    new clsNoiDungCapMa { DHOADONID = big1, NoiDungXML = HoaDonXml("12", Mst).Replace("</HDon>", pad + "</HDon>") },
                    new clsNoiDungCapMa { DHOADONID = big2, NoiDungXML = HoaDonXml("13", Mst).Replace("</HDon>", pad + "</HDon>") }
                }
            }));
            // Both large invoices reach state 1 after the send.
            Assert.Equal(2, Int("SELECT COUNT(*) FROM DHOADON WHERE DHOADONID IN (@p0, @p1) AND TRANG_THAI_TRUYEN_NHAN = 1", big1, big2));

            // One stored invoice over the limit ends the send with an error.
            decimal huge = HoaDon("14", 3);
            Exec("INSERT INTO DHOADON_DIENTU_FILE (DHOADONID, NOI_DUNG) VALUES (@p0, @p1)", huge, CommonFunction.ConvertCompress(HoaDonXml("14", Mst).Replace("</HDon>", pad + pad + "</HDon>")));
            clsGuiThongDiepOutput tooLarge = new clsGuiThongDiepOutput();
            // Runs on a task with a 60 second limit, so a send that hangs fails the test instead
            // of blocking the run.
            var sending = System.Threading.Tasks.Task.Run(() => TruyenNhanBusiness.GuiThongDiep(EnumLoaiThongDiep.ChuyenDuLieuDHKhongMa, Mst, conn, null, ref tooLarge, new clsGuiThongDiepInput()));
            Assert.True(sending.Wait(TimeSpan.FromSeconds(60)), "The send of an invoice over the size limit does not end");
            Assert.Equal(0, sending.Result);
            // The error for the oversized invoice contains "970K".
            Assert.Contains("970K", tooLarge.error);
        }

        [Fact]
        public void Error_notice_300_ends_received_with_the_tax_office_notice()
        {
            // Makes the registration form accepted (state 9 with an acceptance date) before the
            // notice is sent.
            ToKhaiDaChapNhan();
            decimal id = HoaDon("6", 3);
            // Gives the invoice a tax office code, state 9, IS_TT68 1 and a reason, which the
            // error notice is built from.
            Exec("UPDATE DHOADON SET SO_XAC_THUC = '00ABC', TRANG_THAI_TRUYEN_NHAN = 9, IS_TT68 = 1, LY_DO_XU_LY = N'Sai tên người mua' WHERE DHOADONID = @p0", id);
            Assert.Equal(1, Gui(EnumLoaiThongDiep.ThongBaoSaiSot, new List<decimal> { id }, new clsGuiThongDiepInput { certDefault = cert }));
            // The notice's own progress is kept in TRANG_THAI_TRUYEN_NHAN_SAI_SOT, separate from
            // the invoice's TRANG_THAI_TRUYEN_NHAN.
            Assert.Equal(1, Int("SELECT TRANG_THAI_TRUYEN_NHAN_SAI_SOT FROM DHOADON"));

            Nhan(EnumLoaiThongDiep.ThongBaoSaiSot, null, () => Int("SELECT TRANG_THAI_TRUYEN_NHAN_SAI_SOT FROM DHOADON") == 9);
            Assert.EndsWith("/TB-SSĐT", Str("SELECT SO_THONG_BAO_TRUYEN_NHAN_SAI_SOT FROM DHOADON"));
        }

        [Fact]
        public void Combined_error_notice_300_goes_out_once_and_ends_received()
        {
            ToKhaiDaChapNhan();
            decimal id = HoaDon("11", 3);
            Exec("UPDATE DHOADON SET SO_XAC_THUC = '00ABC', TRANG_THAI_TRUYEN_NHAN = 9, IS_TT68 = 1 WHERE DHOADONID = @p0", id);
            // A combined notice is a DTHONG_BAO_SAI_SOT header with one detail row per invoice.
            // Its id, not the invoice id, is what gets sent.
            Exec("INSERT INTO DTHONG_BAO_SAI_SOT (MA_DV, TRANG_THAI_TRUYEN_NHAN) VALUES (@p0, 0)", Mst);
            decimal tb = Dec("SELECT MAX(DTHONG_BAO_SAI_SOTID) FROM DTHONG_BAO_SAI_SOT");
            Exec("INSERT INTO DTHONG_BAO_SAI_SOT_CHI_TIET (DTHONG_BAO_SAI_SOTID, DHOADONID) VALUES (@p0, @p1)", tb, id);
            string xml = "<TBao><DLTBao Id=\"data\"><PBan>2.0.0</PBan><MSo>04/SS-HĐĐT</MSo><Ten>Thông báo hóa đơn điện tử có sai sót</Ten><Loai>1</Loai><MST>" + Mst
                + "</MST><DSHDon><HDon><STT>1</STT><MCQTCap>00ABC</MCQTCap><KHMSHDon>1</KHMSHDon><KHHDon>C24TAA</KHHDon><SHDon>11</SHDon><Ngay>2024-05-10</Ngay>"
                + "<LADHDDT>1</LADHDDT><TCTBao>1</TCTBao><LDo>Sai tên người mua</LDo></HDon></DSHDon></DLTBao><DSCKS><NNT /></DSCKS></TBao>";
            // IsTongHopSaiSot 1 selects the combined path, and XmlDuLieu carries the prepared
            // notice XML.
            var input = new clsGuiThongDiepInput { certDefault = cert, IsTongHopSaiSot = 1, XmlDuLieu = xml };

            var sending = System.Threading.Tasks.Task.Run(() => Gui(EnumLoaiThongDiep.ThongBaoSaiSot, new List<decimal> { tb }, input));
            Assert.True(sending.Wait(TimeSpan.FromSeconds(30)), "The combined notice is still being sent");
            // Exactly one log row shows the combined notice went out once.
            Assert.Equal(1, Int("SELECT COUNT(*) FROM TRUYEN_NHAN_THONG_BAO_GUI"));
            Assert.Equal(1, Int("SELECT TRANG_THAI_TRUYEN_NHAN FROM DTHONG_BAO_SAI_SOT"));

            Nhan(EnumLoaiThongDiep.ThongBaoSaiSot, null, () => Int("SELECT TRANG_THAI_TRUYEN_NHAN FROM DTHONG_BAO_SAI_SOT") == 9);
        }

        [Fact]
        public void Summary_table_400_ends_received()
        {
            // SO_THU_TU starts at 0; the check after the send expects 1.
            Exec("INSERT INTO TRUYEN_NHAN_BANG_TONG_HOP (MA_DV, LOAI_KY_DU_LIEU, KY_DU_LIEU, TU_NGAY, DEN_NGAY, LAN_DAU, BO_SUNG_LAN_THU, SO_THU_TU, TRANG_THAI_XAC_NHAN_GUI) VALUES (@p0, 'T', '05/2024', '2024-05-01', '2024-05-31', 1, 0, 0, 1)", Mst);
            decimal idTH = Dec("SELECT MAX(TRUYEN_NHAN_BANG_TONG_HOPID) FROM TRUYEN_NHAN_BANG_TONG_HOP");
            // The two invoices in state 3 on the table's dates are the ones expected to reach 7
            // with the table.
            HoaDon("7", 3);
            HoaDon("8", 3);
            clsGuiThongDiepOutput gui = new clsGuiThongDiepOutput();
            // gui is passed by ref and reused by the second send below, so MaThongDiep is
            // overwritten there.
            Assert.Equal(1, TruyenNhanBusiness.GuiThongDiep(EnumLoaiThongDiep.BangDuLieuTongHop, Mst, conn, new List<decimal> { idTH }, ref gui, new clsGuiThongDiepInput { certDefault = cert }));
            Assert.Equal(1, Int("SELECT SO_THU_TU FROM TRUYEN_NHAN_BANG_TONG_HOP"));

            Nhan(EnumLoaiThongDiep.BangDuLieuTongHop, new clsNhanThongDiepInput { ListMaThongDiep = gui.MaThongDiep, DanhSachID = new List<decimal> { idTH } },
                () => Int("SELECT TRANG_THAI_TRUYEN_NHAN FROM TRUYEN_NHAN_BANG_TONG_HOP") == 7);
            Assert.Equal(2, Int("SELECT COUNT(*) FROM DHOADON WHERE TRANG_THAI_TRUYEN_NHAN = 7"));

            // A supplementary table polled without its id is marked received, and another taxpayer's pending table is not.
            Exec("INSERT INTO TRUYEN_NHAN_BANG_TONG_HOP (MA_DV, TU_NGAY, DEN_NGAY, TRANG_THAI_XAC_NHAN_GUI) VALUES ('0100000003', '2024-05-01', '2024-05-31', 1)");
            // A supplementary table, with LAN_DAU 0 and BO_SUNG_LAN_THU 1, for the same month.
            Exec("INSERT INTO TRUYEN_NHAN_BANG_TONG_HOP (MA_DV, LOAI_KY_DU_LIEU, KY_DU_LIEU, TU_NGAY, DEN_NGAY, LAN_DAU, BO_SUNG_LAN_THU, SO_THU_TU, TRANG_THAI_XAC_NHAN_GUI) VALUES (@p0, 'T', '05/2024', '2024-05-01', '2024-05-31', 0, 1, 0, 1)", Mst);
            decimal idBS = Dec("SELECT MAX(TRUYEN_NHAN_BANG_TONG_HOPID) FROM TRUYEN_NHAN_BANG_TONG_HOP");
            HoaDon("9", 3);
            Assert.Equal(1, TruyenNhanBusiness.GuiThongDiep(EnumLoaiThongDiep.BangDuLieuTongHop, Mst, conn, new List<decimal> { idBS }, ref gui, new clsGuiThongDiepInput { certDefault = cert }));
            // No DanhSachID this time; the poll finds the table from the message codes alone.
            Nhan(EnumLoaiThongDiep.BangDuLieuTongHop, new clsNhanThongDiepInput { ListMaThongDiep = gui.MaThongDiep },
                () => Int("SELECT TRANG_THAI_TRUYEN_NHAN FROM TRUYEN_NHAN_BANG_TONG_HOP WHERE TRUYEN_NHAN_BANG_TONG_HOPID = @p0", idBS) == 7);
            Assert.Equal(0, Int("SELECT isnull(TRANG_THAI_TRUYEN_NHAN, 0) FROM TRUYEN_NHAN_BANG_TONG_HOP WHERE MA_DV = '0100000003'"));
        }

        [Fact]
        public void A_message_whose_replies_are_not_ready_yet_stays_sent()
        {
            decimal id = HoaDon("9", 0);
            Assert.Equal(1, Gui(EnumLoaiThongDiep.GuiHoaDonCapMa, new List<decimal> { id }, new clsGuiThongDiepInput { XmlDuLieu = HoaDonXml("9", Mst) }));
            clsNhanThongDiepOutput nhan = new clsNhanThongDiepOutput();
            // Polls at once, before the server's delay has passed, so there is no reply yet.
            TruyenNhanBusiness.LayKetQuaThongDiep(EnumLoaiThongDiep.GuiHoaDonCapMa, Mst, conn, new clsNhanThongDiepInput(), ref nhan);

            Assert.Equal(1, Int("SELECT TRANG_THAI_PHAN_HOI FROM TRUYEN_NHAN_THONG_BAO_GUI"));
            Assert.Equal("Thông điệp chưa có phản hồi", Str("SELECT THONG_BAO_PHAN_HOI FROM TRUYEN_NHAN_THONG_BAO_GUI"));
            // No code is written while the reply is pending.
            Assert.Equal("", Str("SELECT SO_XAC_THUC FROM DHOADON"));

            // Polls that cannot reach the service keep the message pending, and a later poll applies its code.
            TruyenNhanBusiness.LayKetQuaThongDiep(EnumLoaiThongDiep.GuiHoaDonCapMa, Mst, conn, new clsNhanThongDiepInput { UrlTVAN = "http://127.0.0.1:" + Loopback.FreePort() + "/" }, ref nhan);
            Assert.Equal(1, Int("SELECT TRANG_THAI_PHAN_HOI FROM TRUYEN_NHAN_THONG_BAO_GUI"));
            // A poll through CapMa_LayPhanHoi with null input also leaves the message at 1.
            TruyenNhan_CapMaBusiness.CapMa_LayPhanHoi(Mst, conn, null, ref nhan);
            Assert.Equal(1, Int("SELECT TRANG_THAI_PHAN_HOI FROM TRUYEN_NHAN_THONG_BAO_GUI"));
            // Naming the configured URL explicitly reaches the server, and the code is applied.
            Nhan(EnumLoaiThongDiep.GuiHoaDonCapMa, new clsNhanThongDiepInput { UrlTVAN = Str("SELECT ETVAN_URL FROM DCONFIG_TRUYEN_NHAN") }, () => Int("SELECT TRANG_THAI_TRUYEN_NHAN FROM DHOADON") == 9);
        }

        [Fact]
        public void Replies_that_arrive_together_are_applied_receipt_first()
        {
            ToKhai(Mst);
            Assert.Equal(1, Gui(EnumLoaiThongDiep.GuiToKhaiDangKy, new List<decimal> { Dec("SELECT DDKSD_VOI_CQTHUEID FROM DDKSD_VOI_CQTHUE") }, new clsGuiThongDiepInput()));
            // All three replies (999, 102, 103) are ready, and the service lists the newest first.
            Thread.Sleep(StandIns.DelayMs * 3 + 500);
            clsNhanThongDiepOutput nhan = new clsNhanThongDiepOutput();
            // A single poll must reach 9 even though the service lists the newest reply first.
            Assert.Equal(1, TruyenNhanBusiness.LayKetQuaThongDiep(EnumLoaiThongDiep.GuiToKhaiDangKy, Mst, conn, new clsNhanThongDiepInput(), ref nhan));

            Assert.Equal(9, Int("SELECT TRANG_THAI_TRUYEN_NHAN FROM DDKSD_VOI_CQTHUE"));
            Assert.Equal(9, Int("SELECT TRANG_THAI_PHAN_HOI FROM TRUYEN_NHAN_THONG_BAO_GUI"));
        }

        [Fact]
        public void A_rejected_invoice_ends_in_its_negative_state()
        {
            decimal id = HoaDon("10", 0);
            // The XML names a seller tax code that is not the unit's, so the tax office rejects
            // it.
            Assert.Equal(1, Gui(EnumLoaiThongDiep.GuiHoaDonCapMa, new List<decimal> { id }, new clsGuiThongDiepInput { XmlDuLieu = HoaDonXml("10", "0109999999") }));

            clsNhanThongDiepOutput nhan = Nhan(EnumLoaiThongDiep.GuiHoaDonCapMa, null, () => Int("SELECT TRANG_THAI_TRUYEN_NHAN FROM DHOADON") == -7);
            Assert.Equal(-7, Int("SELECT TRANG_THAI_PHAN_HOI FROM TRUYEN_NHAN_THONG_BAO_GUI"));
            // The rejection is logged once in DHOADON_CAPMA_LOI, and its first detail carries code
            // "30003".
            Assert.Equal(1, Int("SELECT COUNT(*) FROM DHOADON_CAPMA_LOI WHERE DHOADONID = @p0", id));
            Assert.Equal("30003", nhan.DanhSachLoi[0].Chitiet[0].MaLoi);
            Assert.Equal("", Str("SELECT SO_XAC_THUC FROM DHOADON"));
        }

        // ---- helpers ----

        private int Gui(EnumLoaiThongDiep loai, List<decimal> ids, clsGuiThongDiepInput input)
        {
            clsGuiThongDiepOutput output = new clsGuiThongDiepOutput();
            int result = TruyenNhanBusiness.GuiThongDiep(loai, Mst, conn, ids, ref output, input);
            Assert.True(result == 1, output.error);
            return result;
        }

        /// <summary>Polls the replies until done holds, as a caller would.</summary>
        private clsNhanThongDiepOutput Nhan(EnumLoaiThongDiep loai, clsNhanThongDiepInput input, Func<bool> done)
        {
            clsNhanThongDiepOutput output = null;
            Until(() =>
            {
                output = new clsNhanThongDiepOutput();
                TruyenNhanBusiness.LayKetQuaThongDiep(loai, Mst, conn, input ?? new clsNhanThongDiepInput(), ref output);
            }, done);
            return output;
        }

        /// <summary>
        /// Polls every 250 ms until done holds or the deadline passes. With DelayMs 1000 the
        /// deadline is 1000 × 3 + 10000 = 13000 ms after the start. The last assert checks done
        /// once more, so the condition is reported even if it became true after the final poll.
        /// </summary>
        private static void Until(Action poll, Func<bool> done)
        {
            for (DateTime end = DateTime.Now.AddMilliseconds(StandIns.DelayMs * 3 + 10000); DateTime.Now < end; Thread.Sleep(250))
            {
                poll();
                if (done()) return;
            }
            Assert.True(done(), "The replies were not applied in time");
        }

        /// <summary>
        /// Builds a minimal form XML for the given tax code, stores it with the fixed tax office
        /// row and returns the newest id.
        /// </summary>
        private decimal ToKhai(string mstToKhai)
        {
            string xml = "<TKhai><DLTKhai Id=\"data\"><TTChung><PBan>2.0.0</PBan><MSo>01/ĐKTĐ-HĐĐT</MSo><HThuc>1</HThuc><TNNT>Công ty Thử Nghiệm</TNNT><MST>" + mstToKhai
                + "</MST><CQTQLy>Cục Thuế Hà Nội</CQTQLy><MCQTQLy>10100</MCQTQLy><DDanh>Hà Nội</DDanh><NLap>2024-05-01</NLap></TTChung></DLTKhai><DSCKS><NNT /></DSCKS></TKhai>";
            Exec("INSERT INTO DDKSD_VOI_CQTHUE (MA_DV, NOI_DUNG_XML, DIA_DANH, MA_CQT_QUANLY, CQT_QUANLY) VALUES (@p0, @p1, N'Hà Nội', '10100', N'Cục Thuế Hà Nội')", Mst, xml);
            return Dec("SELECT MAX(DDKSD_VOI_CQTHUEID) FROM DDKSD_VOI_CQTHUE");
        }

        /// <summary>
        /// The UPDATE has no WHERE, so every form row in this test's database becomes accepted.
        /// </summary>
        private void ToKhaiDaChapNhan()
        {
            ToKhai(Mst);
            Exec("UPDATE DDKSD_VOI_CQTHUE SET TRANG_THAI_TRUYEN_NHAN = 9, NGAY_THONG_BAO_THUE_CHAP_NHAN = '2024-04-01'");
        }

        /// <summary>
        /// Inserts an invoice with form '1' and symbol 'C24TAA' for the test's unit, with totals
        /// 1000000 + 100000 = 1100000, and returns the newest DHOADONID.
        /// </summary>
        private decimal HoaDon(string so, int trangThaiHoaDon)
        {
            Exec("INSERT INTO DHOADON (GUID_DHOADON, MAU_SO, KY_HIEU, SO_HOA_DON, NGAY_HOA_DON, BEN_BAN_MA_DV, BEN_MUA_MA_DV, BEN_MUA_TEN_DV, TONG_TIEN_HANG, TONG_VAT, TONG_THANH_TOAN, TRANG_THAI_HOA_DON) "
                + "VALUES (@p0, '1', 'C24TAA', @p1, '2024-05-10', @p2, '0100000002', N'Công ty Mua', 1000000, 100000, 1100000, @p3)", Guid.NewGuid().ToString(), so, Mst, trangThaiHoaDon);
            return Dec("SELECT MAX(DHOADONID) FROM DHOADON");
        }

        /// <summary>
        /// Mirrors the row HoaDon inserts: same form, symbol, date, buyer and totals. The reply can
        /// then be matched to the row by number, and mstBan lets a test break the seller match.
        /// </summary>
        private static string HoaDonXml(string so, string mstBan)
        {
            return "<HDon><DLHDon Id=\"data\"><TTChung><PBan>2.0.0</PBan><THDon>Hóa đơn giá trị gia tăng</THDon><KHMSHDon>1</KHMSHDon><KHHDon>C24TAA</KHHDon><SHDon>" + so
                + "</SHDon><NLap>2024-05-10</NLap></TTChung><NDHDon><NBan><Ten>Công ty Thử Nghiệm</Ten><MST>" + mstBan + "</MST></NBan><NMua><Ten>Công ty Mua</Ten><MST>0100000002</MST></NMua>"
                + "<TToan><TgTCThue>1000000</TgTCThue><TgTThue>100000</TgTThue><TgTTTBSo>1100000</TgTTTBSo></TToan></NDHDon></DLHDon><DSCKS><NBan /></DSCKS></HDon>";
        }

        /// <summary>
        /// Reverses the gzip used for stored invoice files and reads the result as UTF-8.
        /// </summary>
        private static string Gunzip(byte[] data)
        {
            using (GZipStream gzip = new GZipStream(new MemoryStream(data), CompressionMode.Decompress))
            using (StreamReader reader = new StreamReader(gzip, Encoding.UTF8))
                return reader.ReadToEnd();
        }

        private SqlCommand Command(string sql, object[] values)
        {
            SqlCommand command = new SqlCommand(sql, conn);
            for (int i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i]);
            return command;
        }

        private void Exec(string sql, params object[] values)
        {
            using (SqlCommand command = Command(sql, values)) command.ExecuteNonQuery();
        }

        private object Value(string sql, params object[] values)
        {
            using (SqlCommand command = Command(sql, values)) return command.ExecuteScalar();
        }

        /// <summary>
        /// These helpers turn a scalar into a number or string through Common's CheckNull helpers,
        /// so columns that are empty come out in the form the asserts compare.
        /// </summary>
        private int Int(string sql, params object[] values) => Common.CheckNullInt(Value(sql, values));

        private decimal Dec(string sql, params object[] values) => Common.CheckNullDecimal(Value(sql, values));

        private string Str(string sql, params object[] values) => Common.CheckNullString(Value(sql, values));
    }
}
