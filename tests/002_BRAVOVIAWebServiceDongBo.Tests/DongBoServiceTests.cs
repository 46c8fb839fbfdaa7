/*
 * Calls the web service's methods in process against the web database of the shared WebFixture.
 * The constructor points the static Common.sqlConnectionString there and sets IsValidService.
 * Service builds a DongBoService carrying a fixed authentication header, and Rows turns column
 * names and values into the DataSets the requests carry. Scalar and Execute read and seed tables
 * directly. Because Common is static, the tests sit in the "web" collection, whose tests xunit
 * runs one at a time, and each test uses fresh GUIDs or codes to stay apart from rows left by
 * others.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using BRAVOVIA.ServiceDongBo;
using BRAVOVIA.WebServiceDongBo;
using BRAVOVIA.WebServiceDongBo.ADL;
using Xunit;

namespace BRAVOVIAWebServiceDongBo.Tests
{
    /// <summary>
    /// Every job of the web service behind the licence check: the test itself sets IsValidService
    /// and calls the web method (or the business call) against the web database.
    /// </summary>
    [Collection("web")]
    public class DongBoServiceTests
    {
        readonly WebFixture web;

        public DongBoServiceTests(WebFixture web)
        {
            this.web = web;
            // This is reset for every test, because AttachmentIsStoredForItsInvoice swaps it for a
            // while.
            Common.sqlConnectionString = web.ConnectionString;
            Common.IsValidService = true;
        }

        static DongBoService Service()
        {
            return new DongBoService { authentication = new HoaDonBangKeToXML_V2.Authentication { userName = "u", password = "p" } };
        }

        /// <summary>
        /// rows[0] is the column list and must be a string[], or the cast throws; each later array
        /// is one row. Columns are untyped, so values go in as given: Rows("Table", Cols("A", "B"),
        /// new object[] { "1", "x" }) makes table Table with columns A and B and one row.
        /// </summary>
        static DataSet Rows(string table, params object[][] rows)
        {
            var t = new DataTable(table);
            foreach (string c in (string[])rows[0]) t.Columns.Add(c);
            for (int i = 1; i < rows.Length; i++) t.Rows.Add(rows[i]);
            var ds = new DataSet();
            ds.Tables.Add(t);
            return ds;
        }

        /// <summary>
        /// Lets the column names sit as the first element of Rows' params object[][].
        /// </summary>
        static string[] Cols(params string[] names) { return names; }

        /// <summary>
        /// Each helper uses its own connection, which is disposed when the call returns.
        /// </summary>
        object Scalar(string sql, params SqlParameter[] p)
        {
            using (var conn = new SqlConnection(web.ConnectionString))
                return SqlHelper.ExecuteScalar(conn, CommandType.Text, sql, p);
        }

        void Execute(string sql, params SqlParameter[] p)
        {
            using (var conn = new SqlConnection(web.ConnectionString))
                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, sql, p);
        }

        static SqlParameter P(string name, object value) { return new SqlParameter(name, value); }

        /// <summary>
        /// Sends one invoice under local id 900 with one XML file row, asserts that the service
        /// accepted it, and returns the id the web database gave it.
        /// </summary>
        string SaveInvoice(string guid, string mauSo, DataSet attachments)
        {
            var request = new DongBoHoaDonRequest
            {
                TransactionId = "T1",
                DataHoaDon = Rows("Table", Cols("DHOADONID", "GUID_DHOADON", "MAU_SO", "BEN_MUA_HO_TEN"), new object[] { "900", guid, mauSo, "Buyer" }),
                DataFile = Rows("Table", Cols("DHOADON_FILEID", "DHOADONID", "GUID_DHOADON", "XML_DATA", "IS_PDF"), new object[] { "0", "900", guid, "<HDon/>", "0" }),
                DataCT = attachments
            };
            var res = Service().DongBoThongTinHoaDon(request);
            Assert.Null(res.MsgError);
            Assert.Equal(1, res.TransactionStatus);
            return res.DongBoReferenceId;
        }

        [Fact]
        public void InvoiceIsSavedWithItsFilesAndTheSameGuidIsUpdated()
        {
            string guid = Guid.NewGuid().ToString();
            var attachments = Rows("Table", Cols("DHOADON_CT_KEMID", "DHOADONID", "GUID_DHOADON", "TEN_FILE", "DA_KY"),
                new object[] { "7", "900", guid, "signed.pdf", "1" }, new object[] { "8", "900", guid, "draft.pdf", "0" });
            string id = SaveInvoice(guid, "1C22TAA", attachments);
            // The web database gives its own id, not the sender's 900.
            Assert.NotEqual("900", id);
            // A second save with the same GUID but a new MAU_SO returns the same id, so it updates
            // rather than inserts.
            Assert.Equal(id, SaveInvoice(guid, "2C22TBB", attachments));

            // A SqlParameter belongs to one command's collection at a time, so each later query
            // builds a new one instead of reusing g.
            var g = P("@g", guid);
            Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM DHOADON WHERE GUID_DHOADON=@g", g)));
            Assert.Equal("2C22TBB", Scalar("SELECT MAU_SO FROM DHOADON WHERE GUID_DHOADON=@g", P("@g", guid)));
            // The file row is moved under the web id.
            Assert.Equal(id, Convert.ToString(Scalar("SELECT DHOADONID FROM DHOADON_FILE WHERE GUID_DHOADON=@g", P("@g", guid))));
            Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM DHOADON_FILE WHERE GUID_DHOADON=@g", P("@g", guid))));
            // Only the signed attachment stays, once, under the web invoice's id, after the second save too.
            Assert.Equal("signed.pdf", Scalar("SELECT TEN_FILE FROM DHOADON_CT_KEM WHERE DHOADONID=@id", P("@id", int.Parse(id))));
            Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM DHOADON_CT_KEM WHERE GUID_DHOADON=@g", P("@g", guid))));
        }

        [Fact]
        public void AttachmentIsStoredForItsInvoice()
        {
            string guid = Guid.NewGuid().ToString();
            // A null DataCT is allowed and means an invoice with no attachments.
            string id = SaveInvoice(guid, "1C22TAA", null);
            // The bytes are stored as Base64 text in NOI_DUNG.
            Assert.True(Service().DongBoThongTinFileDinhKem(guid, new byte[] { 1, 2, 3 }, "a.pdf", "PDF", "files/a.pdf", "admin"));
            Assert.Equal("AQID", Scalar("SELECT NOI_DUNG FROM DHOADON_CT_KEM WHERE DHOADONID=@id AND TEN_FILE='a.pdf'", P("@id", int.Parse(id))));
            // An unknown invoice GUID makes dongBoFile return false.
            Assert.False(DongBoBusiness.dongBoFile("no-such-invoice", "b.pdf", "PDF", "", new byte[] { 1 }, "admin"));
            // Each call gives its connection back: with a pool of one, the next call still gets it.
            Common.sqlConnectionString = new SqlConnectionStringBuilder(web.ConnectionString) { MaxPoolSize = 1, ConnectTimeout = 5 }.ConnectionString;
            try
            {
                Assert.True(DongBoBusiness.dongBoFile(guid, "b.pdf", "PDF", "", new byte[] { 1 }, "admin"));
                Assert.True(DongBoBusiness.dongBoFile(guid, "c.pdf", "PDF", "", new byte[] { 2 }, "admin"));
            }
            finally
            {
                // This is restored in finally, so later tests get the normal pool even if an
                // assertion throws.
                Common.sqlConnectionString = web.ConnectionString;
            }
            Assert.False(Service().DongBoThongTinFileDinhKem("no-such-invoice", new byte[] { 1 }, "b.pdf", "PDF", "", "admin"));
        }

        [Fact]
        public void BillIsSavedWithItsLines()
        {
            // A bill with local id 41 and two goods lines pointing at it.
            var request = new DongBoBillRequest
            {
                TransactionId = "B1",
                DataHoaDon = Rows("Table", Cols("DHOADON_IMPORT_XMLID", "MA_DV", "TRANG_THAI"), new object[] { "41", "0100000001", "0" }),
                DataHangHoa = Rows("Table", Cols("DHOADON_IMPORT_XML_HANGID", "DHOADON_IMPORT_XMLID"), new object[] { "1", "41" }, new object[] { "2", "41" })
            };
            var res = Service().DongBoBill(request);
            Assert.Null(res.MsgError);
            Assert.Equal("B1", res.TransactionId);
            // The reference is the id of the new DHOADON_IMPORT_XML_DONG_BO row, while the
            // sender's 41 is kept in its own column.
            int id = int.Parse(res.DongBoBillReference);
            Assert.Equal(41L, Convert.ToInt64(Scalar("SELECT DHOADON_IMPORT_XMLID FROM DHOADON_IMPORT_XML_DONG_BO WHERE DHOADON_IMPORT_XML_DONG_BOID=@id", P("@id", id))));
            // Both lines are linked to the new row's id.
            Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM DHOADON_IMPORT_XML_HANG_DONG_BO WHERE DHOADON_IMPORT_XML_DONG_BOID=@id", P("@id", id))));
        }

        [Fact]
        public void InvoiceTemplateIsSavedOncePerGuid()
        {
            string guid = Guid.NewGuid().ToString();
            // Two saves of one GUID, named Mau 0 and Mau 1; the later name wins and only one row
            // exists.
            for (int i = 0; i < 2; i++)
            {
                var res = Service().DongBoTemplateXSLT(new DongBoHoaDonRequest
                {
                    DataHoaDon = Rows("Table", Cols("DPHATHANH_KHOITAO_TMPLATEID", "GUID_DPHATHANH_KHOITAO", "TEN"), new object[] { "5", guid, "Mau " + i })
                });
                Assert.Null(res.MsgError);
                Assert.Equal(1, res.TransactionStatus);
            }
            Assert.Equal("Mau 1", Scalar("SELECT TEN FROM DPHATHANH_KHOITAO_TEMPLATE WHERE GUID_DPHATHANH_KHOITAO=@g", P("@g", guid)));
            Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM DPHATHANH_KHOITAO_TEMPLATE WHERE GUID_DPHATHANH_KHOITAO=@g", P("@g", guid))));
        }

        [Fact]
        public void ReportIsSavedAndUpdatedByGuid()
        {
            string guid = Guid.NewGuid().ToString();
            string first = null;
            foreach (string content in new[] { "v1", "v2" })
            {
                var res = Service().DongBoBienBan(new DongBoBienBanRequest
                {
                    BienBan = Rows("Table", Cols("DHOADON_BIENBANID", "GUID_DHOADON_BIENBAN", "NOI_DUNG"), new object[] { "3", guid, content })
                });
                Assert.Null(res.MsgError);
                // The first pass only records the reference; the second must return the same one,
                // so the report was updated in place.
                Assert.True(first == null || first == res.DongBoReferenceId);
                first = res.DongBoReferenceId;
            }
            // The stored content is the second version.
            Assert.Equal("v2", Scalar("SELECT NOI_DUNG FROM DHOADON_BIENBAN WHERE DHOADON_BIENBANID=@id", P("@id", int.Parse(first))));
        }

        [Fact]
        public void ReportTemplateIsSaved()
        {
            string guid = Guid.NewGuid().ToString();
            var res = Service().DongBoBienBanTemplate(new DongBoBienBanRequest
            {
                BienBan = Rows("Table", Cols("SBIENBAN_TEMPLATEID", "GUID_BIENBAN_TEMP", "TEN"), new object[] { "4", guid, "Bien ban" })
            });
            Assert.Null(res.MsgError);
            Assert.Equal("Bien ban", Scalar("SELECT TEN FROM SBIENBAN_TEMPLATE WHERE GUID_BIENBAN_TEMP=@g", P("@g", guid)));
        }

        [Fact]
        public void BranchIsRegisteredPendingThenReactivated()
        {
            // Eight hex characters of a GUID keep the branch code new on each run.
            string branch = "CN" + Guid.NewGuid().ToString("N").Substring(0, 8);
            // A new branch is registered as 'P'; registering the same code again returns and
            // stores 'A'.
            Assert.Equal("P", Service().DangKyChiNhanh(branch, "Chi nhanh", "0100000001", "Ha Noi", "024", "").TrangThai);
            Assert.Equal("A", Service().DangKyChiNhanh(branch, "Chi nhanh", "0100000001", "Ha Noi", "024", "").TrangThai);
            Assert.Equal("A", Scalar("SELECT TRANG_THAI FROM SCHI_NHANH WHERE MA_CN=@c", P("@c", branch)));
        }

        [Fact]
        public void CustomerIsFoundByTaxCode()
        {
            Execute("INSERT INTO SDOITAC (MA_DV, TEN_DV, DIA_CHI, MA_SO_THUE, NGUOI_GIAO_DICH) VALUES (@m, @t, @d, @s, @n)",
                P("@m", "KH01"), P("@t", "Cong ty A"), P("@d", "Ha Noi"), P("@s", "0311111111"), P("@n", "Nguyen Van A"));
            var found = Service().LayTongTinKhachHang("0311111111");
            Assert.Equal("KH01", found.MaKhachHang);
            Assert.Equal("Cong ty A", found.TenDonVi);
            Assert.Equal("Nguyen Van A", found.NguoiMuaHang);
            // An unknown tax code returns an answer with a null customer code rather than a null
            // answer.
            Assert.Null(Service().LayTongTinKhachHang("0399999999").MaKhachHang);
        }

        [Fact]
        public void BuyerSignedInvoiceIsPulledThenMarkedSynced()
        {
            string guid = Guid.NewGuid().ToString();
            SaveInvoice(guid, "1C22TAA", null);
            // BUYER_ISSIGN = 1 makes the invoice eligible for the buyer-signed pull.
            Execute("UPDATE DHOADON SET BUYER_ISSIGN=1 WHERE GUID_DHOADON=@g", P("@g", guid));
            // An empty GUID asks for the first pending invoice, and the content returned is the
            // XML saved earlier.
            var pulled = Service().DongBoHoaDonKhachHangKy("");
            Assert.Equal(guid, pulled.GUID_DHOADON);
            Assert.Equal("<HDon/>", pulled.ContentHD);
            Assert.False(pulled.IsPDF);
            // Passing the pulled GUID marks it as done, and SoBG 0 then shows that nothing else is
            // pending.
            Assert.Equal(0, Service().DongBoHoaDonKhachHangKy(guid).SoBG);
            // An unknown GUID is answered with error code 013.
            Assert.Equal("013", Service().DongBoHoaDonKhachHangKy("no-such-invoice").MsgError.Code);
            // On the caller's own connection, a pull and then the mark with the next pull share it.
            string next = Guid.NewGuid().ToString();
            SaveInvoice(next, "1C22TAA", null);
            Execute("UPDATE DHOADON SET BUYER_ISSIGN=1 WHERE GUID_DHOADON=@g", P("@g", next));
            using (var conn = new SqlConnection(web.ConnectionString))
            {
                Assert.Equal(next, Service().DongBoHoaDonKhachHangKy("", conn).GUID_DHOADON);
                var marked = Service().DongBoHoaDonKhachHangKy(next, conn);
                Assert.Equal(1, marked.TransactionStatus);
                Assert.Equal(0, marked.SoBG);
            }
        }

        [Fact]
        public void ViewedInvoiceIsPulledThenMarked()
        {
            string guid = Guid.NewGuid().ToString();
            SaveInvoice(guid, "1C22TAA", null);
            // IS_VIEW_CLIENT = 1 makes the invoice eligible for the viewed pull, which returns it
            // with that flag.
            Execute("UPDATE DHOADON SET IS_VIEW_CLIENT=1 WHERE GUID_DHOADON=@g", P("@g", guid));
            var pulled = Service().DongBoHoaDonKhachHangDaXem("");
            Assert.Equal(guid, pulled.GUID_DHOADON);
            Assert.Equal(1, pulled.IS_VIEW_CLIENT);
            Assert.Equal(0, Service().DongBoHoaDonKhachHangDaXem(guid).SoBG);
        }

        [Fact]
        public void PaymentStateIsRecorded()
        {
            string guid = Guid.NewGuid().ToString();
            SaveInvoice(guid, "1C22TAA", null);
            Assert.Null(Service().DongBoThanhToan(guid).MsgError);
            // Recording payment sets TRANG_THAI_THANH_TOAN to 1.
            Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT TRANG_THAI_THANH_TOAN FROM DHOADON WHERE GUID_DHOADON=@g", P("@g", guid))));
            Assert.Equal("013", Service().DongBoThanhToan("no-such-invoice").MsgError.Code);
            // A server error is no success either.
            var failed = Service().DongBoThanhToan(null);
            Assert.Equal("011", failed.MsgError.Code);
            Assert.Equal(0, failed.TransactionStatus);
        }

        [Fact]
        public void SmsGoesThroughTheConfiguredGateway()
        {
            // The gateway URL points at SmsGateway.ashx on the web fixture's port, for tax code
            // 0100000009.
            Execute("INSERT INTO DCONFIG_SMS (MA_DV, DIA_CHI_WEB_SERVICE, TAI_KHOAN, MAT_KHAU, BRAND_NAME, SMS_TYPE) VALUES (@m, @u, 'user', 'pass', 'SHOP', '1')",
                P("@m", "0100000009"), P("@u", "http://127.0.0.1:" + web.Port + "/SmsGateway.ashx"));
            var sent = Service().GuiSMS(new SmsRequest { MaSoThue = "0100000009", SoDienThoaiNhan = "0900000000", NoiDung = "Hoa don moi" });
            // 'S' means the gateway accepted the message.
            Assert.Equal("S", sent.TrangThai);
            var refused = Service().GuiSMS(new SmsRequest { MaSoThue = "0100000009", SoDienThoaiNhan = "", NoiDung = "Hoa don moi" });
            // An empty phone number gives 'E' with code 012.
            Assert.Equal("E", refused.TrangThai);
            Assert.Equal("012", refused.Msg.Code);
            // A tax code with no DCONFIG_SMS row also gives 'E'.
            Assert.Equal("E", Service().GuiSMS(new SmsRequest { MaSoThue = "0199999999", SoDienThoaiNhan = "0900000000", NoiDung = "x" }).TrangThai);
            // A gateway answer without the Code and Desc headers is a failed message too.
            string bare = "http://127.0.0.1:" + TestSupport.Loopback.FreePort() + "/";
            using (var gateway = new System.Net.HttpListener())
            {
                gateway.Prefixes.Add(bare);
                gateway.Start();
                // Only one request is accepted, and it is answered by closing the response with no
                // headers or body.
                gateway.BeginGetContext(ar => gateway.EndGetContext(ar).Response.Close(), null);
                Execute("INSERT INTO DCONFIG_SMS (MA_DV, DIA_CHI_WEB_SERVICE, TAI_KHOAN, MAT_KHAU, BRAND_NAME, SMS_TYPE) VALUES (@m, @u, 'user', 'pass', 'SHOP', '1')",
                    P("@m", "0100000008"), P("@u", bare));
                var bareAnswer = Service().GuiSMS(new SmsRequest { MaSoThue = "0100000008", SoDienThoaiNhan = "0900000000", NoiDung = "Hoa don moi" });
                Assert.Equal("E", bareAnswer.TrangThai);
                Assert.Equal("012", bareAnswer.Msg.Code);
            }
        }
    }
}
