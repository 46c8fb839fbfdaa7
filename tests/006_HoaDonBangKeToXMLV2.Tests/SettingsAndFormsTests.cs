/*
 * Tests the static Common settings loader, login check, certificate lookup, Vietnamese amount
 * spelling, QR image output and the XML templates and registration form writers. NewLogFolder
 * prepares a fresh folder with a cert.xml and points Common.LogPath at it, so each test that calls
 * LoadApp or GetChuKySo first calls NewLogFolder. Because every test reads or writes the same
 * static members of Common, the run is kept serial.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.IO;
using System.Xml.Linq;
using HoaDonBangKeToXML_V2;
using HoaDonBangKeToXML_V2.TT78_ND123;
using Xunit;

// Common keeps its settings in static members, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace HoaDonBangKeToXML_V2.Tests
{
    public class SettingsAndFormsTests
    {
        /// <summary>
        /// Creates a unique folder under the temp path and writes a cert.xml that lists one tax
        /// code with the path of the cert.pfx copied beside the test assembly. Each call gives a
        /// new folder, so Log.txt and cert.xml from one test are never read by another.
        /// </summary>
        private static string NewLogFolder()
        {
            string folder = Path.Combine(Path.GetTempPath(), "hdbk-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            string pfx = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cert.pfx");
            File.WriteAllText(Path.Combine(folder, "cert.xml"),
                "<certs><cert><masothue>0100000001</masothue><filepfx>" + pfx + "</filepfx><matkhau>123456</matkhau></cert></certs>");
            Common.LogPath = folder;
            return folder;
        }

        [Fact]
        public void LoadApp_ReadsTheServiceSettings_AndTheLicenceCheckRefusesAKeyThatIsNotOne()
        {
            string folder = NewLogFolder();
            // Set to true first so that the false checked below can only come from LoadApp itself.
            Common.IsValidService = true;

            Common.LoadApp();

            Assert.Equal("0100000001", Common.MaSoThue);
            Assert.Equal("HDDT", Common.SystemCode);
            Assert.StartsWith("Data Source=127.0.0.1", Common.sqlConnectionString);
            Assert.True(Common.IsLog);
            Assert.False(Common.IsValidService);
            // LoadApp writes its log into Log.txt inside LogPath, which is why the folder from
            // NewLogFolder is read here.
            Assert.Contains("IsLog True", File.ReadAllText(Path.Combine(folder, "Log.txt")));
        }

        [Fact]
        public void Authentication_MatchesTheConfiguredUserAndPassword()
        {
            NewLogFolder();
            Common.LoadApp();

            // The name with spaces around it is still accepted, while a wrong password is refused.
            Assert.True(new Authentication { userName = " dongbo ", password = "matkhau" }.IsValid());
            Assert.False(new Authentication { userName = "dongbo", password = "sai" }.IsValid());
        }

        [Fact]
        public void GetChuKySo_LoadsTheCertificateListedInCertXml()
        {
            NewLogFolder();
            Common.LoadApp();

            var cert = Common.GetChuKySo("0100000001");

            Assert.Equal("CN=0100000001", cert.Subject);
            Assert.True(cert.HasPrivateKey);
            // A tax code absent from cert.xml gives null rather than an exception.
            Assert.Null(Common.GetChuKySo("0999999999"));
        }

        [Fact]
        public void SpellTien_SpellsTheAmountInVietnameseWords()
        {
            Assert.Equal("Một triệu hai trăm ba mươi tư nghìn năm trăm sáu mươi lăm đồng", Common.SpellTien(1234565, "VND", ""));
            // A negative amount is spelled from its absolute value and prefixed with "(Âm)".
            Assert.Equal("(Âm) Năm trăm nghìn đồng", Common.SpellTien(-500000, "VND", ""));
            // 0.3 spells as zero, so a fraction below one đồng adds no words.
            Assert.Equal("Không đồng", Common.SpellTien(0.3, "VND", ""));
        }

        [Fact]
        public void SpellTien_ReadsTheTrillionGroup()
        {
            Assert.Equal("Một nghìn tỷ đồng", Common.SpellTien(1000000000000, "VND", ""));
            // 1002000000000 is read as 1002 tỷ, and the empty hundreds and tens of 002 come out as
            // "không trăm linh hai".
            Assert.Equal("Một nghìn không trăm linh hai tỷ đồng", Common.SpellTien(1002000000000, "VND", ""));
        }

        [Fact]
        public void GetStringBase64QRCode_DrawsAQrCodeThatReadsBack()
        {
            string text = "0100000001;1C23TAA;0000123;2023-05-01";

            string base64 = HoaDonToHTML.GetStringBase64QRCode(text);

            // The Base64 text must be a whole image that Bitmap can load, and ZXing must decode it
            // back to the same text.
            using (var bitmap = new Bitmap(new MemoryStream(Convert.FromBase64String(base64))))
                Assert.Equal(text, new ZXing.BarcodeReader().Decode(bitmap).Text);
        }

        [Fact]
        public void CreateDataTemp_GivesTheBlankTemplate_OfEachPart()
        {
            string msg;
            // The first character of the symbol "1C23TAA" ends up in KHMSHDon and the rest,
            // "C23TAA", in KHHDon. The blank template holds ten empty HHDVu rows.
            var tt68 = XDocument.Parse(HoaDonBangKeToXML.XMLSample_XmlTT78.CreateDataTemp(out msg, "1C23TAA", "Hóa đơn giá trị gia tăng",
                "Công ty A", "0100000001", "Hà Nội", "0241234567", "", "0011001", "Ngân hàng B", "0247654321"));
            Assert.Equal("", msg);
            Assert.Equal("1", (string)tt68.Root.Element("DLHDon").Element("TTChung").Element("KHMSHDon"));
            Assert.Equal("0100000001", (string)tt68.Root.Element("DLHDon").Element("NDHDon").Element("NBan").Element("MST"));
            Assert.Equal(10, tt68.Root.Element("DLHDon").Element("NDHDon").Element("DSHHDVu").Element("ListHHDVu").Elements("HHDVu").Count());

            // This overload takes the seller as an NBan object instead of separate strings.
            var nban = new XmlThongTu78_NghiDinh123.NBan { Ten = "Công ty A", MST = "0100000001", DChi = "Hà Nội" };
            var tt78 = XDocument.Parse(XMLSample_XmlTT78.CreateDataTemp(out msg, "1C23TAA", "Hóa đơn giá trị gia tăng", nban));
            Assert.Equal("", msg);
            Assert.Equal("C23TAA", (string)tt78.Root.Element("DLHDon").Element("TTChung").Element("KHHDon"));
            Assert.Equal("Công ty A", (string)tt78.Root.Element("DLHDon").Element("NDHDon").Element("NBan").Element("Ten"));
        }

        [Fact]
        public void MakeStringXML_WritesTheRegistrationForm()
        {
            // The constructor must already create DLTKhai and TTChung, as they are assigned
            // without being built here.
            var toKhai = new Xml_DangKyThayDoiThongTinSuDungHDDT.TKhai();
            toKhai.DLTKhai.TTChung.MST = "0100000001";
            toKhai.DLTKhai.TTChung.TNNT = "Công ty A";

            var output = Xml_DangKyThayDoiThongTinSuDungHDDT.XmlHelper.MakeStringXML(toKhai);

            // On failure ErrMsg becomes the assertion message.
            Assert.True(output.Trans, output.ErrMsg);
            var xml = XDocument.Parse(output.XmlGenerated);
            Assert.Equal("TKhai", xml.Root.Name.LocalName);
            Assert.Equal("0100000001", (string)xml.Root.Element("DLTKhai").Element("TTChung").Element("MST"));
        }
    }
}
