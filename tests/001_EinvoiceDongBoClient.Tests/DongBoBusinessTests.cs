/*
 * Drives the sync client end to end. Each test takes a new database from the class fixture, seeds
 * it through Db.Exec and runs the client through ClientProcess for one job. The service is either
 * a SoapListener or a URL nobody answers. The test then checks the SOAP calls the listener kept
 * and the state the client wrote back. A queue row starts as 'N', and a successful send turns it
 * into 'S'. ConvertDecompress is the only code called in this process; every other check goes
 * through the client's own run.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using TestSupport;
using Xunit;

namespace EinvoiceDongBoClient.Tests
{
    /// <summary>
    /// The fixture is built once for the class, so all these tests share one server, but each
    /// test's own database keeps its rows and identity values apart.
    /// </summary>
    public class DongBoBusinessTests : IClassFixture<StandInFixture>
    {
        /// <summary>
        /// This is the same tax code ClientProcess writes as mst, so seeded seller rows belong to
        /// the configured unit.
        /// </summary>
        private const string Mst = "0100000000";
        private readonly StandInFixture fixture;

        public DongBoBusinessTests(StandInFixture fixture)
        {
            this.fixture = fixture;
        }

        /// <summary>
        /// The inner using closes the GZipStream before ToArray, and closing it writes the gzip
        /// trailer; reading the buffer while the stream is still open would give an incomplete
        /// archive.
        /// </summary>
        private static byte[] Gzip(string text)
        {
            using (var memory = new MemoryStream())
            {
                using (var stream = new GZipStream(memory, CompressionMode.Compress))
                {
                    var bytes = Encoding.UTF8.GetBytes(text);
                    stream.Write(bytes, 0, bytes.Length);
                }
                return memory.ToArray();
            }
        }

        /// <summary>
        /// Builds a service URL on a port from Loopback.FreePort where no listener is started, so
        /// any call the client makes fails with a connection error.
        /// </summary>
        private static string Unreachable()
        {
            return "http://127.0.0.1:" + Loopback.FreePort() + "/DongBoService.asmx";
        }

        /// <summary>
        /// Matches by local name alone, so the lookup ignores the namespace the data set columns
        /// were serialized in; First throws when no element has that name, which fails the test.
        /// </summary>
        private static string Value(XElement call, string name)
        {
            return call.Descendants().First(e => e.Name.LocalName == name).Value;
        }

        /// <summary>A signed invoice of the seller, queued for the web site, with its gzip XML, a file and an attachment.</summary>
        private static void SeedQueuedInvoice(string cs, byte[] xml)
        {
            // In a new database this row gets DHOADONID 1, which every following insert hard-codes
            // as its parent.
            Db.Exec(cs, "INSERT INTO DHOADON (GUID_DHOADON, BEN_BAN_MA_DV, IS_BEN_BAN_KY_SO, SELLER_IS_SIGN, NGAY_TAO, NGAY_XAC_THUC, NOI_DUNG_BANG_KE) VALUES (@p0, @p1, 1, 1, GETDATE(), GETDATE(), @p2)", "G-1", Mst, "bang ke");
            // The gzip bytes are stored as given; the XML sync test expects them back decompressed
            // as XML_DATA, with FILE_SIZE equal to this compressed length.
            Db.Exec(cs, "INSERT INTO DHOADON_DIENTU_FILE (DHOADONID, NOI_DUNG) VALUES (1, @p0)", xml);
            Db.Exec(cs, "INSERT INTO DHOADON_FILE (DHOADONID, MA_DV, GUID_DHOADON, FILE_NAME, FILE_ISSIGN) VALUES (1, @p0, @p1, @p2, 1)", Mst, "G-1", "hd.pdf");
            Db.Exec(cs, "INSERT INTO DHOADON_CT_KEM (DHOADONID, TEN_FILE, NOI_DUNG, DA_KY) VALUES (1, @p0, @p1, 1)", "kem.pdf", "QUJD");
            // Status 'N' puts the invoice in the website queue for the send jobs.
            Db.Exec(cs, "INSERT INTO EINVOICE_SEND_WEBSITE (DHOADONID, TRANG_THAI, NGAY_TAO) VALUES (1, 'N', GETDATE())");
        }

        /// <summary>A second signed invoice of the seller, queued, with no stored XML and no files.</summary>
        private static void QueueInvoiceWithoutFiles(string cs)
        {
            // This invoice becomes DHOADONID 2, the id the queue row below refers to; with no XML
            // or file rows, the send has only the invoice row to carry.
            Db.Exec(cs, "INSERT INTO DHOADON (GUID_DHOADON, BEN_BAN_MA_DV, IS_BEN_BAN_KY_SO, SELLER_IS_SIGN, NGAY_TAO) VALUES ('G-2', @p0, 1, 1, GETDATE())", Mst);
            Db.Exec(cs, "INSERT INTO EINVOICE_SEND_WEBSITE (DHOADONID, TRANG_THAI, NGAY_TAO) VALUES (2, 'N', GETDATE())");
        }

        [Fact]
        public void ConvertDecompress_InflatesGzipToUtf8Text()
        {
            // The Vietnamese letters test UTF-8 multibyte decoding, and the 10000 filler
            // characters make the body several kilobytes long.
            var text = "<HDon><TenHang>Cà phê sữa</TenHang></HDon>" + new string('x', 10000);

            Assert.Equal(text, DongBoBusiness.ConvertDecompress(Gzip(text)));
            // Null input yields an empty string rather than an exception.
            Assert.Equal("", DongBoBusiness.ConvertDecompress(null));
        }

        [Fact]
        public void MoveDataToDongBo_QueuesTodaysInvoicesAndNewTemplatesOnlyOnce()
        {
            var cs = fixture.NewLocalDatabase();
            // Invoice 1 is created today and invoice 2 yesterday, so only invoice 1 falls in the
            // day the job picks up.
            Db.Exec(cs, "INSERT INTO DHOADON (GUID_DHOADON, NGAY_TAO) VALUES ('G-1', GETDATE())");
            Db.Exec(cs, "INSERT INTO DHOADON (GUID_DHOADON, NGAY_TAO) VALUES ('G-2', @p0)", DateTime.Now.AddDays(-1));
            Db.Exec(cs, "INSERT INTO DPHATHANH_KHOITAO_TEMPLATE (GUID_DPHATHANH_KHOITAO) VALUES ('T-1')");

            // Running the job twice checks that it does not queue the same invoice or template
            // again; the unreachable URL means the queueing cannot depend on the service.
            ClientProcess.Run(Unreachable(), cs, "MoveDataToDongBo");
            ClientProcess.Run(Unreachable(), cs, "MoveDataToDongBo");

            // A total of one proves both that yesterday's invoice was skipped and that the second
            // run added nothing.
            Assert.Equal(1, Convert.ToInt32(Db.Exec(cs, "SELECT COUNT(*) FROM EINVOICE_SEND_WEBSITE")));
            Assert.Equal(1, Convert.ToInt32(Db.Exec(cs, "SELECT COUNT(*) FROM EINVOICE_SEND_WEBSITE WHERE DHOADONID = 1 AND TRANG_THAI = 'N'")));
            // The template queue row refers to the template's id, which is 1 in this new database.
            Assert.Equal(1, Convert.ToInt32(Db.Exec(cs, "SELECT COUNT(*) FROM EINVOICE_SEND_TEMPLATE WHERE DPHATHANH_KHOITAO_TMPLATEID = 1")));
        }

        [Fact]
        public void DongBoHoaDonWebsiteV2_WithoutTheService_LeavesTheInvoiceUnsynced()
        {
            var cs = fixture.NewLocalDatabase();
            SeedQueuedInvoice(cs, Gzip("<HDon/>"));

            // The empty job argument runs the sync these two tests name DongBoHoaDonWebsiteV2,
            // here with the XML file type.
            var output = ClientProcess.Run(Unreachable(), cs, "", "XML");

            // The client writes the exception to standard output, and that is how the failed call
            // is seen here.
            Assert.Contains("WebException", output);
            // A failed call leaves the queue row in 'N' and the invoice's synced flag NULL, so the
            // invoice stays queued.
            Assert.Equal("N", Db.Exec(cs, "SELECT TRANG_THAI FROM EINVOICE_SEND_WEBSITE"));
            Assert.Equal(DBNull.Value, Db.Exec(cs, "SELECT IS_DONG_BO_WEBSITE FROM DHOADON"));
        }

        [Fact]
        public void DongBoHoaDonWebsiteV2_SendsTheInvoiceXmlAndAttachments_AndMarksItSynced()
        {
            var cs = fixture.NewLocalDatabase();
            var gzip = Gzip("<HDon><SHDon>7</SHDon></HDon>");
            SeedQueuedInvoice(cs, gzip);
            // Every operation gets status 1 with reference REF-1, the reply the client treats as
            // accepted.
            using (var server = new SoapListener(call => SoapListener.Response(call.Name.LocalName, "<TransactionStatus>1</TransactionStatus><DongBoReferenceId>REF-1</DongBoReferenceId>")))
            {
                ClientProcess.Run(server.Url, cs, "", "XML");

                // Single asserts that one queued invoice led to exactly one call.
                var call = SoapListener.Call(server.Requests.Single());
                Assert.Equal(SoapListener.Inv + "DongBoThongTinHoaDon", call.Name);
                var dataFile = call.Descendants(SoapListener.Inv + "DataFile").Single();
                // XML_DATA carries the decompressed text, while FILE_SIZE carries the byte count
                // of the stored gzip, not the length of the text.
                Assert.Equal("<HDon><SHDon>7</SHDon></HDon>", Value(dataFile, "XML_DATA"));
                Assert.Equal(gzip.Length.ToString(), Value(dataFile, "FILE_SIZE"));
                // The attachment row travels in its own DataCT table.
                var dataCT = call.Descendants(SoapListener.Inv + "DataCT").Single();
                Assert.Equal("kem.pdf", Value(dataCT, "TEN_FILE"));
                Assert.Equal("1", Value(dataCT, "DA_KY"));
            }
            // On acceptance the queue row turns 'S' and keeps the service's reference, and the
            // invoice gets IS_DONG_BO_WEBSITE 1.
            Assert.Equal("S", Db.Exec(cs, "SELECT TRANG_THAI FROM EINVOICE_SEND_WEBSITE"));
            Assert.Equal("REF-1", Db.Exec(cs, "SELECT REFERENCE FROM EINVOICE_SEND_WEBSITE"));
            Assert.Equal(1, Convert.ToInt32(Db.Exec(cs, "SELECT IS_DONG_BO_WEBSITE FROM DHOADON")));

            // The second invoice is answered without a DongBoReferenceId and still ends as 'S', so
            // neither stored XML nor a reference is required.
            QueueInvoiceWithoutFiles(cs);
            using (var server = new SoapListener(call => SoapListener.Response(call.Name.LocalName, "<TransactionStatus>1</TransactionStatus>")))
                ClientProcess.Run(server.Url, cs, "", "XML");
            Assert.Equal("S", Db.Exec(cs, "SELECT TRANG_THAI FROM EINVOICE_SEND_WEBSITE WHERE DHOADONID = 2"));
        }

        [Fact]
        public void DongBoBill_SendsOnlyBillsOfEarlierShifts_AndRecordsTheServiceError()
        {
            var cs = fixture.NewLocalDatabase();
            // The shift dates are yesterday and now; only the bill of the earlier shift, id 1,
            // should be sent.
            Db.Exec(cs, "INSERT INTO DHOADON_IMPORT_XML (MA_DV, DATEOPENEDSHIFT, TRANG_THAI) VALUES (@p0, @p1, 0)", Mst, DateTime.Today.AddDays(-1));
            Db.Exec(cs, "INSERT INTO DHOADON_IMPORT_XML (MA_DV, DATEOPENEDSHIFT, TRANG_THAI) VALUES (@p0, @p1, 0)", Mst, DateTime.Now);
            // This reply has TransactionStatus 1 but also a MsgError, which shows that the error
            // decides the recorded state.
            using (var server = new SoapListener(call => SoapListener.Response(call.Name.LocalName, "<TransactionStatus>1</TransactionStatus><DongBoBillReference>B-1</DongBoBillReference><MsgError><Code>E1</Code><Description>Sai du lieu</Description></MsgError>")))
            {
                ClientProcess.Run(server.Url, cs, "DongBoBill");

                Assert.Equal("1", Value(SoapListener.Call(server.Requests.Single()), "DHOADON_IMPORT_XMLID"));
            }
            // The bill gets state 'E' with the error description as its note, and its reference is
            // still kept.
            Assert.Equal("E", Db.Exec(cs, "SELECT TRANG_THAI_DONG_BO FROM DHOADON_IMPORT_XML WHERE DHOADON_IMPORT_XMLID = 1"));
            Assert.Equal("Sai du lieu", Db.Exec(cs, "SELECT GHI_CHU_DONG_BO FROM DHOADON_IMPORT_XML WHERE DHOADON_IMPORT_XMLID = 1"));
            Assert.Equal("B-1", Db.Exec(cs, "SELECT REFERENCE_DONG_BO FROM DHOADON_IMPORT_XML WHERE DHOADON_IMPORT_XMLID = 1"));
            // Today's bill was not touched, so its sync state is still NULL.
            Assert.Equal(DBNull.Value, Db.Exec(cs, "SELECT TRANG_THAI_DONG_BO FROM DHOADON_IMPORT_XML WHERE DHOADON_IMPORT_XMLID = 2"));
        }

        [Fact]
        public void DongBoBienbanWebsite_SendsTemplatesThenReports_AndMarksThemSynced()
        {
            var cs = fixture.NewLocalDatabase();
            Db.Exec(cs, "INSERT INTO SBIENBAN_TEMPLATE (GUID_BIENBAN_TEMP, TEN) VALUES ('BT-1', 'mau')");
            Db.Exec(cs, "INSERT INTO DHOADON_BIENBAN (GUID_DHOADON_BIENBAN, GUID_DHOADON) VALUES ('BB-1', 'G-1')");
            using (var server = new SoapListener(call => SoapListener.Response(call.Name.LocalName, "<TransactionStatus>1</TransactionStatus><DongBoReferenceId>R</DongBoReferenceId>")))
            {
                ClientProcess.Run(server.Url, cs, "DongBoBienban_Website");

                // Templates are sent before reports, with one call each, in this order.
                Assert.Equal(new[] { "DongBoBienBanTemplate", "DongBoBienBan" }, server.Requests.Select(r => SoapListener.Call(r).Name.LocalName));
                Assert.Equal("BB-1", Value(SoapListener.Call(server.Requests[1]), "GUID_DHOADON_BIENBAN"));
            }
            // Both rows are flagged as synced, and the report also gets state 'S'.
            Assert.Equal(1, Convert.ToInt32(Db.Exec(cs, "SELECT IS_DONG_BO FROM SBIENBAN_TEMPLATE")));
            Assert.Equal(1, Convert.ToInt32(Db.Exec(cs, "SELECT IS_DONG_BO FROM DHOADON_BIENBAN")));
            Assert.Equal("S", Db.Exec(cs, "SELECT TRANG_THAI_DONG_BO FROM DHOADON_BIENBAN"));
        }

        [Fact]
        public void DongBoHoaDonKhachHangKy_PullsBuyerSignedInvoicesWithTheConfiguredAccount()
        {
            var cs = fixture.NewLocalDatabase();
            Db.Exec(cs, "INSERT INTO DHOADON (GUID_DHOADON) VALUES ('G-1')");
            Db.Exec(cs, "INSERT INTO DHOADON_DIEN_TU (DHOADONID, NOI_DUNG) VALUES (1, 'chua ky')");
            // call.Value is the text of the whole operation element, here only its GUID_DHOADON.
            // The empty first request gets invoice G-1, and any later request gets SoBG 0, after
            // which no more calls are made.
            using (var server = new SoapListener(call => SoapListener.Response(call.Name.LocalName, call.Value == ""
                ? "<TransactionStatus>1</TransactionStatus><GUID_DHOADON>G-1</GUID_DHOADON><ContentHD>&lt;HDon&gt;da ky&lt;/HDon&gt;</ContentHD><SoBG>1</SoBG><IsPDF>false</IsPDF>"
                : "<TransactionStatus>1</TransactionStatus><SoBG>0</SoBG>")))
            {
                ClientProcess.Run(server.Url, cs, "DongBoHoaDon_KhachHangKy");

                // The client sends an empty GUID first, then the GUID it has just received.
                Assert.Equal(new[] { "", "G-1" }, server.Requests.Select(r => SoapListener.Call(r).Element(SoapListener.Inv + "GUID_DHOADON").Value));
                // The credentials come from the config's UserName and Password and are sent in the
                // SOAP Authentication header.
                var auth = server.Requests[0].Root.Element(SoapListener.Soap + "Header").Element(SoapListener.Inv + "Authentication");
                Assert.Equal("user1", auth.Element(SoapListener.Inv + "userName").Value);
                Assert.Equal("pass1", auth.Element(SoapListener.Inv + "password").Value);
            }
            // The escaped ContentHD arrives as plain XML text and replaces the stored unsigned
            // content, and BUYER_IS_SIGN is set to 1.
            Assert.Equal("<HDon>da ky</HDon>", Db.Exec(cs, "SELECT NOI_DUNG FROM DHOADON_DIEN_TU"));
            Assert.Equal(1, Convert.ToInt32(Db.Exec(cs, "SELECT BUYER_IS_SIGN FROM DHOADON")));

            // A signed PDF with no local PDF file is passed over, and the pull goes on to the next.
            using (var server = new SoapListener(call => SoapListener.Response(call.Name.LocalName, call.Value == ""
                ? "<TransactionStatus>1</TransactionStatus><GUID_DHOADON>G-9</GUID_DHOADON><ContentHD>QUJD</ContentHD><SoBG>1</SoBG><IsPDF>true</IsPDF>"
                : call.Value == "G-9"
                ? "<TransactionStatus>1</TransactionStatus><GUID_DHOADON>G-1</GUID_DHOADON><ContentHD>&lt;HDon&gt;lan 2&lt;/HDon&gt;</ContentHD><SoBG>1</SoBG><IsPDF>false</IsPDF>"
                : "<TransactionStatus>1</TransactionStatus><SoBG>0</SoBG>")))
                ClientProcess.Run(server.Url, cs, "DongBoHoaDon_KhachHangKy");
            // The content of G-1 from the call after G-9 is stored, so the skipped PDF did not
            // stop the pull.
            Assert.Equal("<HDon>lan 2</HDon>", Db.Exec(cs, "SELECT NOI_DUNG FROM DHOADON_DIEN_TU"));
        }

        [Fact]
        public void DongBoHoaDonWebsite_SendsTheStoredFilesButZipsAndTheAttachments_AndMarksItSynced()
        {
            var cs = fixture.NewLocalDatabase();
            SeedQueuedInvoice(cs, Gzip("<HDon/>"));
            // Adds hd.zip beside the seeded hd.pdf; the only file name expected in DataFile below
            // is hd.pdf.
            Db.Exec(cs, "INSERT INTO DHOADON_FILE (DHOADONID, MA_DV, GUID_DHOADON, FILE_NAME) VALUES (1, @p0, 'G-1', 'hd.zip')", Mst);
            using (var server = new SoapListener(call => SoapListener.Response(call.Name.LocalName, "<TransactionStatus>1</TransactionStatus><DongBoReferenceId>REF-2</DongBoReferenceId>")))
            {
                ClientProcess.Run(server.Url, cs, "DongBoHoaDon_Website", "PDF");

                var call = SoapListener.Call(server.Requests.Single());
                var files = call.Descendants(SoapListener.Inv + "DataFile").Single().Descendants().Where(e => e.Name.LocalName == "FILE_NAME").Select(e => e.Value);
                Assert.Equal(new[] { "hd.pdf" }, files);
                // The seeded NOI_DUNG_BANG_KE text goes out as BANG_KE_DATA.
                Assert.Equal("bang ke", Value(call.Descendants(SoapListener.Inv + "DataFile").Single(), "BANG_KE_DATA"));
                Assert.Equal("kem.pdf", Value(call.Descendants(SoapListener.Inv + "DataCT").Single(), "TEN_FILE"));
            }
            Assert.Equal("S", Db.Exec(cs, "SELECT TRANG_THAI FROM EINVOICE_SEND_WEBSITE"));

            // As in the XML mode, an invoice with no files is still marked 'S'.
            QueueInvoiceWithoutFiles(cs);
            using (var server = new SoapListener(call => SoapListener.Response(call.Name.LocalName, "<TransactionStatus>1</TransactionStatus>")))
                ClientProcess.Run(server.Url, cs, "DongBoHoaDon_Website", "PDF");
            Assert.Equal("S", Db.Exec(cs, "SELECT TRANG_THAI FROM EINVOICE_SEND_WEBSITE WHERE DHOADONID = 2"));
        }

        [Fact]
        public void DongBoHoaDonTemplate_SendsTheQueuedTemplate_AndMarksItSynced()
        {
            var cs = fixture.NewLocalDatabase();
            // The issuance row supplies the MA_DV sent with the template, reached through
            // DPHATHANH_KHOITAOID 1.
            Db.Exec(cs, "INSERT INTO DPHATHANH_KHOITAO (MA_DV, MAU_SO) VALUES (@p0, '1')", Mst);
            Db.Exec(cs, "INSERT INTO DPHATHANH_KHOITAO_TEMPLATE (DPHATHANH_KHOITAOID, GUID_DPHATHANH_KHOITAO, TEN) VALUES (1, 'T-1', 'Mau 1')");
            // A queue row in state 'E' is still picked up and sent.
            Db.Exec(cs, "INSERT INTO EINVOICE_SEND_TEMPLATE (DPHATHANH_KHOITAO_TMPLATEID, TRANG_THAI) VALUES (1, 'E')");
            using (var server = new SoapListener(call => SoapListener.Response(call.Name.LocalName, "<TransactionStatus>1</TransactionStatus><DongBoReferenceId>T-REF</DongBoReferenceId>")))
            {
                ClientProcess.Run(server.Url, cs, "DongBoHoaDonTemplate");

                var call = SoapListener.Call(server.Requests.Single());
                Assert.Equal(SoapListener.Inv + "DongBoTemplateXSLT", call.Name);
                Assert.Equal(Mst, Value(call, "MA_DV"));
                Assert.Equal("T-1", Value(call, "GUID_DPHATHANH_KHOITAO"));
            }
            // Acceptance turns the row 'S' and stores the returned reference.
            Assert.Equal("S", Db.Exec(cs, "SELECT TRANG_THAI FROM EINVOICE_SEND_TEMPLATE"));
            Assert.Equal("T-REF", Db.Exec(cs, "SELECT REFERENCE FROM EINVOICE_SEND_TEMPLATE"));
        }

        [Fact]
        public void DongBoHoaDonKySo_SendsTheSignedInvoiceWithItsGoods_AndKeepsItQueuedWhenNotAccepted()
        {
            var cs = fixture.NewLocalDatabase();
            SeedQueuedInvoice(cs, Gzip("<HDon/>"));
            // Adds one goods line for invoice 1; the goods travel in DataFile and the invoice in
            // DataHoaDon.
            Db.Exec(cs, "INSERT INTO DHOADON_HANG (DHOADONID, STT, TEN_HANG) VALUES (1, 1, 'Hang 1')");
            // Queues invoice 1 for the signed-invoice send through GIAO_DICHID.
            Db.Exec(cs, "INSERT INTO EINVOICE_SEND (GIAO_DICHID, TRANG_THAI) VALUES (1, 'N')");
            // TransactionStatus 0 is a refusal.
            using (var server = new SoapListener(call => SoapListener.Response(call.Name.LocalName, "<TransactionStatus>0</TransactionStatus>")))
            {
                ClientProcess.Run(server.Url, cs, "DongBoHoaDonKySo");

                var call = SoapListener.Call(server.Requests.Single());
                Assert.Equal("Hang 1", Value(call.Descendants(SoapListener.Inv + "DataFile").Single(), "TEN_HANG"));
                Assert.Equal("G-1", Value(call.Descendants(SoapListener.Inv + "DataHoaDon").Single(), "GUID_DHOADON"));
            }
            // A refused send keeps the row in 'N'.
            Assert.Equal("N", Db.Exec(cs, "SELECT TRANG_THAI FROM EINVOICE_SEND"));
            Assert.Equal("Success", Db.Exec(cs, "SELECT GHI_CHU FROM EINVOICE_SEND"));
        }

        [Fact]
        public void DongBoHoaDonThanhToan_SendsThePaidInvoice_AndAddsTheMessageToItsNote()
        {
            var cs = fixture.NewLocalDatabase();
            SeedQueuedInvoice(cs, Gzip("<HDon/>"));
            // Marks the invoice for payment sync and presets its note.
            Db.Exec(cs, "UPDATE EINVOICE_SEND_WEBSITE SET TRANG_THAI_TT = 'N', GHI_CHU = 'Success'");
            using (var server = new SoapListener(call => SoapListener.Response(call.Name.LocalName, "<TransactionStatus>1</TransactionStatus>")))
            {
                ClientProcess.Run(server.Url, cs, "DongBoHoaDon_ThanhToan");

                Assert.Equal("G-1", SoapListener.Call(server.Requests.Single()).Element(SoapListener.Inv + "GUID_DHOADON").Value);
            }
            Assert.Equal("S", Db.Exec(cs, "SELECT TRANG_THAI_TT FROM EINVOICE_SEND_WEBSITE"));
            // The note grows by a space and 'Success' rather than being replaced.
            Assert.Equal("Success Success", Db.Exec(cs, "SELECT GHI_CHU FROM EINVOICE_SEND_WEBSITE"));
        }
    }
}
