/*
 * Tests the invoice XML builders of two HoadonExtensionBusiness classes, aliased Part005 and
 * Part006, against one local database. LocalDatabase creates that database, points Common's
 * connection string and log path at it and seeds the lookup rows an invoice names. Its Invoice
 * helper inserts a DHOADON header plus one goods line and returns the new id. Each test inserts
 * its own rows and calls a builder, mostly through Build. It then checks substrings or parsed
 * parts of the returned XML. Every test adds rows to the same shared database, so each one reads
 * back only the ids it created.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using HoaDonBangKeToXML_V2;
using TestSupport;
using Xunit;
using Part005 = HoaDonBangKeToXML.HoadonExtensionBusiness;
using Part006 = HoaDonBangKeToXML_V2.HoadonExtensionBusiness;

namespace HoaDonBangKeToXML_V2.Tests
{
    /// <summary>The local database, loaded from db/local.sql through the SQL Server stand-in, with the lookups an invoice names.</summary>
    public sealed class LocalDatabase : IDisposable
    {
        /// <summary>
        /// Started in the field initializer so the server exists before the constructor creates the
        /// database on it.
        /// </summary>
        private readonly SqlStandIn sql = SqlStandIn.Start();
        public readonly string ConnectionString;

        public LocalDatabase()
        {
            ConnectionString = sql.CreateDatabase("LOCALDB", "local");
            // Common's fields are set for the whole process, so the builders, which read them,
            // work against this database and write their logs into its data folder.
            Common.LogPath = sql.DataFolder;
            Common.sqlConnectionString = ConnectionString;
            Insert("SLOAI_HOA_DON", ("MA_LOAI_HOA_DON", "01GTKT"), ("TEN_LOAI_HOA_DON", "Hóa đơn giá trị gia tăng"));
            Insert("SHINHTHUCTT", ("MA_HINHTHUCTT", "TM/CK"), ("TEN_HINHTHUCTT", "Tiền mặt/Chuyển khoản"));
            Insert("SDVT", ("MA_DVT", "CAI"), ("TEN_DVT", "Cái"));
            Insert("SDONVI", ("MA_DV", "DV01"), ("TEN_DV", "Công ty A"), ("EMAIL", "a@a.vn"));
            // DOC_TIEN_AM_VN for DV01 is the text the negative-adjustment test expects at the
            // start of the spelled amount.
            Insert("SYSPARA", ("MA_DV", "DV01"), ("Code", "DOC_TIEN_AM_VN"), ("ECUSString", "Điều chỉnh giảm"));
        }

        public decimal Insert(string table, params (string Column, object Value)[] values)
        {
            string sql = "INSERT INTO " + table + " (" + string.Join(", ", values.Select(v => v.Column)) + ") VALUES ("
                + string.Join(", ", values.Select((v, i) => "@p" + i)) + "); SELECT SCOPE_IDENTITY()";
            using (var connection = new SqlConnection(ConnectionString))
            using (var command = new SqlCommand(sql, connection))
            {
                // AddWithValue infers each SQL type from the CLR value, so callers pass DateTime,
                // int, decimal or string as the column needs.
                for (int i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i].Value);
                connection.Open();
                // SCOPE_IDENTITY yields a numeric value, so the id comes back as decimal and is
                // passed on as decimal to the builders.
                return Convert.ToDecimal(command.ExecuteScalar());
            }
        }

        /// <summary>An invoice of Công ty A to Công ty B with one line (2 tables at 500,000 and 10% VAT); more columns override.</summary>
        public decimal Invoice(string mauSo, int isTT68, params (string Column, object Value)[] more)
        {
            // Default header whose totals agree with the goods line below: 2 × 500,000 =
            // 1,000,000, 10% VAT 100,000, total 1,100,000.
            var values = new Dictionary<string, object>
            {
                ["MAU_SO"] = mauSo, ["KY_HIEU"] = "C23TAA", ["SO_HOA_DON"] = "0000001", ["NGAY_HOA_DON"] = new DateTime(2023, 5, 1),
                ["MA_LOAI_HOA_DON"] = "01GTKT", ["MA_NT"] = "VND", ["TY_GIA"] = 1, ["IS_TT68"] = isTT68, ["MA_HINHTHUCTT"] = "TM/CK",
                ["TRANG_THAI_DIEU_CHINH"] = 1, ["THONG_BAO_BANG_KE"] = 0, ["BEN_BAN_MA_DV"] = "DV01", ["BEN_BAN_TEN_DV"] = "Công ty A",
                ["BEN_BAN_DIA_CHI"] = "Hà Nội", ["BEN_MUA_TEN_DV"] = "Công ty B", ["BEN_MUA_MA_DV"] = "0100000002", ["BEN_MUA_DIA_CHI"] = "Hải Phòng",
                ["TONG_TIEN_HANG"] = 1000000, ["TONG_TIEN_THUE"] = 100000, ["TONG_THANH_TOAN"] = 1100000,
                ["TONG_THANH_TOAN_BANG_CHU"] = "Một triệu một trăm nghìn đồng",
            };
            // Later pairs in more replace a default with the same column name or add a new column.
            foreach (var m in more) values[m.Column] = m.Value;
            decimal id = Insert("DHOADON", values.Select(v => (v.Key, v.Value)).ToArray());
            // Only the sign of TONG_TIEN_HANG reaches the line. With -100000 the sign is -1, and
            // the line gets DON_GIA -500000, THANH_TIEN -1000000 and VAT_TIEN -100000. SO_LUONG
            // stays 2, so the line amounts need not match overridden header totals.
            decimal sign = Convert.ToDecimal(values["TONG_TIEN_HANG"]) < 0 ? -1 : 1;
            Insert("DHOADON_HANG", ("DHOADONID", id), ("STT", 1), ("MA_HANG", "H01"), ("TEN_HANG", "Bàn gỗ"), ("MA_DVT", "CAI"), ("TEN_DVT", "Cái"),
                ("SO_LUONG", 2), ("DON_GIA", 500000 * sign), ("THANH_TIEN", 1000000 * sign), ("VAT", 10), ("VAT_TIEN", 100000 * sign), ("TINH_CHAT", 1));
            return id;
        }

        public void Dispose()
        {
            sql.Dispose();
        }
    }

    /// <summary>
    /// IClassFixture gives every test in this class the same LocalDatabase instance.
    /// </summary>
    public class InvoiceXmlTests : IClassFixture<LocalDatabase>
    {
        /// <summary>
        /// Matches the six-argument builders so that method groups such as Part005.CreateHDDTXML
        /// convert to it directly.
        /// </summary>
        private delegate string Builder(decimal id, ref MsgError error, SqlConnection connection, string url, bool isBangKe_ShowHangChung, int glbIsSuDungHoaDonExtension);

        private readonly LocalDatabase db;

        public InvoiceXmlTests(LocalDatabase db)
        {
            this.db = db;
        }

        private string Build(Builder builder, decimal id)
        {
            MsgError error = null;
            string xml;
            using (var connection = new SqlConnection(db.ConnectionString))
                xml = builder(id, ref error, connection, "", true, 0);
            // The error text becomes the failure message, so a builder that reports a problem
            // shows it here.
            Assert.True(error == null, error?.ToString());
            return xml;
        }

        [Fact]
        public void Part005_CreateHDDTXML_ChoosesTheFormatByIsTT68()
        {
            // A DPHATHANH_KHOITAO row with IS_TT68 1, which the fourth call links to an invoice
            // whose own IS_TT68 is 0.
            decimal khoiTao68 = db.Insert("DPHATHANH_KHOITAO", ("MA_DV", "DV01"), ("IS_TT68", 1));

            // IS_TT68 1, 2 and 3 give data68, data92 and data123. An invoice with IS_TT68 0 still
            // gets data68 through its linked row, and the form number 01GTKT0/001 with 0 gives the
            // inv:invoiceData format.
            Assert.Contains("<DLHDon id='data68'>", Build(Part005.CreateHDDTXML, db.Invoice("1", 1)));
            Assert.Contains("<DLHDon id='data92'>", Build(Part005.CreateHDDTXML, db.Invoice("1", 2)));
            Assert.Contains("<DLHDon id='data123'>", Build(Part005.CreateHDDTXML, db.Invoice("1", 3)));
            Assert.Contains("<DLHDon id='data68'>", Build(Part005.CreateHDDTXML, db.Invoice("1", 0, ("DPHATHANH_KHOITAOID", khoiTao68))));
            Assert.Contains("<inv:invoiceData id='data'>", Build(Part005.CreateHDDTXML, db.Invoice("01GTKT0/001", 0)));
        }

        [Fact]
        public void Part006_CreateHDDTXML_GivesTT123WhateverIsTT68()
        {
            // Even with IS_TT68 1, this builder writes the data123 element, with a capital Id
            // attribute.
            string xml = Build(Part006.CreateHDDTXML, db.Invoice("1", 1));

            Assert.Contains("<DLHDon Id='data123'>", xml);
            Assert.Contains("<NMua><Ten>Công ty B</Ten><MST>0100000002</MST>", xml);
            Assert.Contains("<THHDVu>Bàn gỗ</THHDVu>", xml);
            Assert.Contains("<TgTTTBChu>Một triệu một trăm nghìn đồng</TgTTTBChu>", xml);
        }

        [Fact]
        public void Part006_CreateHDDTXML_TT68_WritesTheInvoice()
        {
            string xml = Build(Part006.CreateHDDTXML_TT68, db.Invoice("1", 1));

            Assert.Contains("<DLHDon id='data68'>", xml);
            Assert.Contains("<Ten>Bàn gỗ</Ten>", xml);
            Assert.Contains("<TgTTTBSo>1100000</TgTTTBSo>", xml);
        }

        [Fact]
        public void TT68_OfAFreeTextPaymentAndAnOtherFee_IsWellFormed_OfEachPart()
        {
            // An empty MA_HINHTHUCTT makes the free text HINH_THUC_TT appear, and its ampersand
            // must come out escaped. TONG_PHI_KHAC 5000 must give exactly one fee entry.
            var more = new (string, object)[] { ("MA_HINHTHUCTT", ""), ("HINH_THUC_TT", "TM & CK"), ("TONG_PHI_KHAC", 5000) };
            foreach (string xml in new[] { Build(Part005.CreateHDDTXML, db.Invoice("1", 1, more)), Build(Part006.CreateHDDTXML_TT68, db.Invoice("1", 1, more)) })
            {
                // Parsing proves the output is well-formed XML, and Single() requires exactly one
                // DSLPhi element.
                var fee = System.Xml.Linq.XElement.Parse(xml).Descendants("DSLPhi").Single();
                Assert.Equal("<DSLPhi><LPhi><TLPhi>Phí khác</TLPhi><TPhi>5000</TPhi></LPhi></DSLPhi>", fee.ToString(System.Xml.Linq.SaveOptions.DisableFormatting));
                Assert.Contains("<DLieu>TM &amp; CK</DLieu>", xml);
            }
        }

        [Fact]
        public void Part006_CreateHDDTXML_TT32_KhuyenNghi_WritesTheInvoice()
        {
            string xml = Build(Part006.CreateHDDTXML_TT32_KhuyenNghi, db.Invoice("1", 2));

            Assert.Contains("<DLHDon id='data92'>", xml);
            Assert.Contains("<THHDVu>Bàn gỗ</THHDVu>", xml);
            Assert.Contains("<TgTTTBSo>1100000</TgTTTBSo>", xml);
        }

        [Fact]
        public void Part006_CreateHDDTXML_TT32_WritesTheInvoice()
        {
            string xml = Build(Part006.CreateHDDTXML_TT32, db.Invoice("01GTKT0/001", 0));

            Assert.Contains("<inv:printType>HD</inv:printType>", xml);
            Assert.Contains("<inv:itemName>Bàn gỗ</inv:itemName>", xml);
            Assert.Contains("<inv:totalAmountWithVAT>1100000</inv:totalAmountWithVAT>", xml);
        }

        [Fact]
        public void CreateHDDTXML_TT32_OfAListInvoice_GivesTheListXml()
        {
            // As a list invoice, the single summary line has an empty item name and the 1,000,000
            // amount without VAT.
            string xml = Build(Part006.CreateHDDTXML_TT32, db.Invoice("01GTKT0/001", 0, ("THONG_BAO_BANG_KE", 1)));

            Assert.Contains("<inv:THONG_BAO_BANG_KE>1</inv:THONG_BAO_BANG_KE>", xml);
            Assert.Contains("<inv:itemName></inv:itemName>", xml);
            Assert.Contains("<inv:itemTotalAmountWithoutVat>1000000</inv:itemTotalAmountWithoutVat>", xml);

            // Two 5% lines of which only the first is reduced by 30% give a breakdown at 3.5% and one at 5%.
            decimal id = db.Invoice("01GTKT0/001", 0, ("THONG_BAO_BANG_KE", 1), ("TONG_TIEN_HANG_5", 2000000), ("TONG_TIEN_THUE_5", 85000));
            using (var connection = new SqlConnection(db.ConnectionString))
            using (var command = new SqlCommand("UPDATE DHOADON_HANG SET VAT = 5, VAT_TIEN = 35000, IS_GIAM_TRU_30 = 30 WHERE DHOADONID = @id", connection))
            {
                command.Parameters.AddWithValue("@id", id);
                connection.Open();
                command.ExecuteNonQuery();
            }
            // Second line at plain 5%: 1,000,000 × 5% = 50,000.
            db.Insert("DHOADON_HANG", ("DHOADONID", id), ("STT", 2), ("MA_HANG", "H02"), ("TEN_HANG", "Ghế"), ("SO_LUONG", 1), ("DON_GIA", 1000000),
                ("THANH_TIEN", 1000000), ("VAT", 5), ("VAT_TIEN", 50000), ("TINH_CHAT", 1));
            xml = Build(Part006.CreateHDDTXML_TT32, id);
            // Each rate must appear as its own breakdown, with percentage, taxable amount and tax
            // in that order and with no whitespace between them.
            Assert.Contains("<inv:vatPercentage>3.5</inv:vatPercentage><inv:vatTaxableAmount>1000000</inv:vatTaxableAmount><inv:vatTaxAmount>35000</inv:vatTaxAmount>", xml);
            Assert.Contains("<inv:vatPercentage>5</inv:vatPercentage><inv:vatTaxableAmount>1000000</inv:vatTaxableAmount><inv:vatTaxAmount>50000</inv:vatTaxAmount>", xml);
        }

        [Fact]
        public void CreateHDDTXML_OfAMissingInvoice_GivesTheErrorThroughMsgError()
        {
            MsgError error = null;
            string xml;
            using (var connection = new SqlConnection(db.ConnectionString))
                xml = Part006.CreateHDDTXML(987654, ref error, connection, "");

            // A failed build returns an empty string and reports the error through error.
            Assert.Equal("", xml);
            Assert.Equal(MsgLib.LoiXuatHoaDon.Code, error.Code);
        }

        [Fact]
        public void CreateHDDTXML_TT123_OfANegativeAdjustment_SpellsTheAmountWithTheDocTienAmText()
        {
            // The original invoice, which the adjustment below names through DHOADONID_GOC and the
            // _GOC columns.
            decimal goc = db.Invoice("1", 3);
            decimal id = db.Invoice("1", 3, ("TRANG_THAI_DIEU_CHINH", 5), ("DHOADONID_GOC", goc), ("MAU_SO_GOC", "1"), ("KY_HIEU_GOC", "C23TAA"),
                ("SO_HOA_DON_GOC", "0000001"), ("NGAY_HOA_DON_GOC", new DateTime(2023, 5, 1)), ("TONG_TIEN_HANG", -100000), ("TONG_TIEN_THUE", 0),
                ("TONG_THANH_TOAN", -100000), ("TONG_THANH_TOAN_BANG_CHU", Common.SpellTien(-100000, "VND", "")));

            // Wrapped in a lambda so the call goes through Build.
            Assert.Contains("<TgTTTBChu>Điều chỉnh giảm một trăm nghìn đồng</TgTTTBChu>", Build((decimal i, ref MsgError e, SqlConnection c, string u, bool b, int x) => Part006.CreateHDDTXML_TT123(i, ref e, c, u, b, x), id));
        }

        [Fact]
        public void TotalsOfAnAdjustmentInvoice_HoldNoFieldOfTheLastGoodsLine()
        {
            // Shared adjustment columns, including a fresh original invoice and MA_LOAI_HOA_DON
            // "01", applied to one data123 and one data92 invoice.
            var adjustment = new (string, object)[] { ("TRANG_THAI_DIEU_CHINH", 5), ("DHOADONID_GOC", db.Invoice("1", 3)), ("MAU_SO_GOC", "1"),
                ("KY_HIEU_GOC", "C23TAA"), ("SO_HOA_DON_GOC", "0000001"), ("NGAY_HOA_DON_GOC", new DateTime(2023, 5, 1)), ("MA_LOAI_HOA_DON", "01") };
            decimal tt123 = db.Invoice("1", 3, adjustment), tt32 = db.Invoice("1", 2, adjustment);
            // Marks the goods line of both adjustment invoices as an adjusted line.
            using (var connection = new SqlConnection(db.ConnectionString))
            using (var command = new SqlCommand("UPDATE DHOADON_HANG SET IS_DIEU_CHINH = 1 WHERE DHOADONID IN (@a, @b)", connection))
            {
                command.Parameters.AddWithValue("@a", tt123);
                command.Parameters.AddWithValue("@b", tt32);
                connection.Open();
                command.ExecuteNonQuery();
            }

            // The line's fields (TCDChinh, the tax) go in the line's TTKhac and not again in the totals.
            foreach (string xml in new[] { Build(Part005.CreateHDDTXML, tt123), Build(Part006.CreateHDDTXML_TT32_KhuyenNghi, tt32) })
            {
                // The text before <TToan> must hold the line field "Tiền thuế", and the totals
                // section must hold no TTKhac. If <TToan> were absent, IndexOf would give -1 and
                // Substring would throw, which also fails the test.
                int totals = xml.IndexOf("<TToan>");
                Assert.Contains("<TTruong>Tiền thuế</TTruong>", xml.Substring(0, totals));
                Assert.DoesNotContain("<TTKhac>", xml.Substring(totals, xml.IndexOf("</TToan>") - totals));
            }
        }

        [Fact]
        public void CreateBIENLAI_XML_WritesTheReceipt_OfEachPart()
        {
            // A receipt row with its own MAU_SO and KY_HIEU, and the buyer given as a person's
            // name rather than a company.
            decimal id = db.Insert("DHOADON_BIEN_LAI", ("MAU_SO", "01BLP0-001"), ("KY_HIEU", "AA-23P"), ("SO_HOA_DON", "0000001"),
                ("NGAY_HOA_DON", new DateTime(2023, 5, 1)), ("MA_LOAI_HOA_DON", "01GTKT"), ("MA_NT", "VND"), ("TY_GIA", 1), ("MA_HINHTHUCTT", "TM/CK"),
                ("BEN_BAN_MA_DV", "DV01"), ("BEN_BAN_TEN_DV", "Công ty A"), ("BEN_MUA_HO_TEN", "Nguyễn Văn C"), ("TONG_THANH_TOAN", 50000),
                ("TONG_THANH_TOAN_BANG_CHU", "Năm mươi nghìn đồng"));
            MsgError error005 = null, error006 = null;
            string xml005, xml006;
            using (var connection = new SqlConnection(db.ConnectionString))
            {
                // Both parts take the id as a string and 0 for their fourth argument, and share
                // one connection.
                xml005 = Part005.CreateBIENLAI_XML(id.ToString(), ref error005, connection, 0, "");
                xml006 = Part006.CreateBIENLAI_XML(id.ToString(), ref error006, connection, 0, "");
            }

            Assert.Null(error005);
            Assert.Null(error006);
            foreach (string xml in new[] { xml005, xml006 })
            {
                Assert.Contains("Nguyễn Văn C", xml);
                Assert.Contains("Năm mươi nghìn đồng", xml);
            }
        }

        [Fact]
        public void CreateBIENBAN_XML_WritesTheReport_OfEachPart()
        {
            // A report tied to a fresh data123 invoice; LI_DO_DIEU_CHINH must come out as
            // inv:invoiceNote.
            decimal id = db.Insert("DHOADON_BIENBAN", ("DHOADONID", db.Invoice("1", 3)), ("MAU_SO", "1"), ("KY_HIEU", "C23TAA"), ("SO_HOA_DON", "0000001"),
                ("NGAY_HOA_DON", new DateTime(2023, 5, 1)), ("SO_BIEN_BAN", "BB01"), ("LOAI_BIEN_BAN", "1"), ("NGAY_BIEN_BAN", new DateTime(2023, 5, 10)),
                ("TRANG_THAI_KY", 0), ("BEN_BAN_MA_DV", "DV01"), ("BEN_BAN_TEN_DV", "Công ty A"), ("BEN_MUA_TEN_DV", "Công ty B"), ("LI_DO_DIEU_CHINH", "Sai đơn giá"));
            // A detail line giving the wrong and the right content; NOI_DUNG_DUNG must come out as
            // inv:itemContensTrue.
            db.Insert("DHOADON_BIENBAN_CHITIET", ("DHOADON_BIEN_BANID", id), ("STT_HANG", 1), ("MA_HANG", "H01"), ("TEN_HANG", "Bàn gỗ"),
                ("NOI_DUNG_SAI", "500.000"), ("NOI_DUNG_DUNG", "450.000"));
            MsgError error005 = null, error006 = null;
            string xml005, xml006;
            using (var connection = new SqlConnection(db.ConnectionString))
            {
                xml005 = Part005.CreateBIENBAN_XML(id.ToString(), ref error005, connection, "");
                xml006 = Part006.CreateBIENBAN_XML(id.ToString(), ref error006, connection, "");
            }

            Assert.Null(error005);
            Assert.Null(error006);
            foreach (string xml in new[] { xml005, xml006 })
            {
                Assert.Contains("<inv:invoiceNote>Sai đơn giá</inv:invoiceNote>", xml);
                Assert.Contains("<inv:itemContensTrue>450.000</inv:itemContensTrue>", xml);
            }
        }
    }
}
