/*
 * Drives the service hosted by the shared "web" fixture over real HTTP. One test posts hand-built
 * SOAP envelopes. It checks that the system-information call returns a key ending in 0100000001,
 * while the invoice and payment sync methods both answer with code 002. The other test seeds a
 * local database and runs the client executable under mono against the hosted URL. It then checks
 * that the client marked the queued row with status E. Both tests use the fixture's port and SQL
 * server, so they need the one site the "web" collection starts.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Xml.Linq;
using Xunit;

namespace BRAVOVIAWebServiceDongBo.Tests
{
    /// <summary>
    /// The site as host/start serves it: Global loads the settings and runs the licence check,
    /// which no key passes, so the licensed methods refuse.
    /// </summary>
    [Collection("web")]
    public class HostedServiceTests
    {
        /// <summary>
        /// Result elements are looked up in this namespace, so a response written in any other
        /// namespace makes Single() throw and fails the test.
        /// </summary>
        static readonly XNamespace Inv = "http://vendor.example/inv/";
        readonly WebFixture web;

        /// <summary>
        /// xUnit passes in the single WebFixture of the "web" collection, so the site is started
        /// once and shared by both tests.
        /// </summary>
        public HostedServiceTests(WebFixture web) { this.web = web; }

        /// <summary>
        /// Builds a SOAP 1.1 envelope by string concatenation, posts it to the hosted .asmx
        /// endpoint and parses the whole response envelope. body is inserted as is, so it must
        /// already be XML that is valid inside the method element. The header carries fixed
        /// credentials unless header is false.
        /// </summary>
        XElement Soap(string method, string body, bool header = true)
        {
            string envelope = "<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Header>"
                + (header ? "<Authentication xmlns=\"http://vendor.example/inv/\"><userName>u</userName><password>p</password></Authentication>" : "")
                + "</soap:Header><soap:Body><" + method + " xmlns=\"http://vendor.example/inv/\">" + body + "</" + method + "></soap:Body></soap:Envelope>";
            using (var client = new WebClient())
            {
                client.Headers["Content-Type"] = "text/xml; charset=utf-8";
                // ASP.NET web services pick the method from the quoted SOAPAction, so it names the
                // same method as the body element.
                client.Headers["SOAPAction"] = "\"http://vendor.example/inv/" + method + "\"";
                client.Encoding = System.Text.Encoding.UTF8;
                // UploadString throws WebException on an error status such as a SOAP fault, so a
                // fault fails the test instead of being parsed.
                return XElement.Parse(client.UploadString("http://127.0.0.1:" + web.Port + "/DongBoService.asmx", envelope));
            }
        }

        [Fact]
        public void ProductKeyIsGivenAndLicensedMethodsRefuse()
        {
            // The WSDL lists the sync method, so the refusals below come from the service's check
            // and not from an unknown operation.
            Assert.Contains("name=\"DongBoThongTinHoaDon\"", web.Url("DongBoService.asmx?WSDL").Result);
            // Called without the Authentication header; the result element's text is the key.
            string key = (string)Soap("LayThongTinHeThong", "", false).Descendants(Inv + "LayThongTinHeThongResult").Single();
            Assert.EndsWith("0100000001", key);

            // The refusal is read from the response: Code 002 together with TransactionStatus 0.
            var refused = Soap("DongBoThongTinHoaDon", "<dongBo><TransactionId>T9</TransactionId></dongBo>");
            Assert.Equal("002", (string)refused.Descendants(Inv + "Code").Single());
            Assert.Equal("0", (string)refused.Descendants(Inv + "TransactionStatus").Single());
            Assert.Equal("002", (string)Soap("DongBoThanhToan", "<GUID_DHOADON>x</GUID_DHOADON>").Descendants(Inv + "Code").Single());
        }
    
        [Fact]
        public void ClientInvoiceSyncThroughTheHostedServiceRecordsTheRefusal()
        {
            string local = web.Sql.CreateDatabase("LOCALDB", "local");
            var gzip = new MemoryStream();
            // The GZipStream must be disposed before gzip.ToArray() so the compressed data is
            // flushed; ToArray still works on the closed MemoryStream.
            using (var z = new GZipStream(gzip, CompressionMode.Compress)) z.Write(new byte[] { 60, 72, 47, 62 }, 0, 4);
            using (var conn = new SqlConnection(local))
            {
                // The later rows refer to DHOADONID 1, the identity this first row is expected to
                // get in the freshly created database.
                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "INSERT INTO DHOADON (GUID_DHOADON, BEN_BAN_MA_DV, IS_BEN_BAN_KY_SO, NGAY_XAC_THUC) VALUES ('G-1', '0100000000', 1, GETDATE())");
                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "INSERT INTO DHOADON_DIENTU_FILE (DHOADONID, NOI_DUNG) VALUES (1, @x)", new SqlParameter("@x", gzip.ToArray()));
                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "INSERT INTO DHOADON_FILE (DHOADONID, MA_DV, GUID_DHOADON, FILE_NAME) VALUES (1, '0100000000', 'G-1', 'hd.pdf')");
                // TRANG_THAI 'N' is the queued state the client picks up; the test later expects
                // the client to change it.
                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "INSERT INTO EINVOICE_SEND_WEBSITE (DHOADONID, TRANG_THAI) VALUES (1, 'N')");
            }

            // The client as its start command runs it, with its settings pointed at this test's databases.
            string bin = Path.GetDirectoryName(typeof(HostedServiceTests).Assembly.Location);
            // A unique temporary folder keeps runs apart; the config written beside the exe is
            // what the client reads as its app settings.
            string dir = Path.Combine(Path.GetTempPath(), "client-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            foreach (string file in new[] { "EinvoiceDongBoClient.exe", "BRAVOVIAWS.dll", "SqlHelper.dll" })
                File.Copy(Path.Combine(bin, file), Path.Combine(dir, file));
            File.WriteAllText(Path.Combine(dir, "EinvoiceDongBoClient.exe.config"), "<configuration><appSettings>"
                + "<add key=\"conn\" value=\"" + local + "\" /><add key=\"url\" value=\"http://127.0.0.1:" + web.Port + "/DongBoService.asmx\" />"
                + "<add key=\"UserName\" value=\"dongbo\" /><add key=\"Password\" value=\"dongbo\" /><add key=\"mst\" value=\"0100000000\" />"
                + "<add key=\"SoLuongHoaDonDongBo\" value=\"10\" /><add key=\"LoaiFileDongBo\" value=\"XML\" /></appSettings></configuration>");
            // Runs the client under mono from the copied folder; MONO_IOMAP=all lets mono resolve
            // Windows-style paths and case differences.
            var start = new ProcessStartInfo("mono", "EinvoiceDongBoClient.exe") { WorkingDirectory = dir, UseShellExecute = false };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            // Waits with no timeout and ignores the exit code; the outcome is judged only from the
            // database afterwards.
            using (var client = Process.Start(start)) client.WaitForExit();
            Directory.Delete(dir, true);

            using (var conn = new SqlConnection(local))
            {
                // E and the note "DONGBO-" are what the client records for the refused sync.
                Assert.Equal("E", SqlHelper.ExecuteScalar(conn, CommandType.Text, "SELECT TRANG_THAI FROM EINVOICE_SEND_WEBSITE"));
                Assert.Equal("DONGBO-", SqlHelper.ExecuteScalar(conn, CommandType.Text, "SELECT GHI_CHU FROM EINVOICE_SEND_WEBSITE"));
            }
        }
    }
}
