// Stand-in for the TVAN intermediary service: computes, from a sent message, the replies that the tax
// authority and the intermediary send back (-1 format error, 999 technical receipt, 102/103 for a
// registration, 202 with an issued MCCQT or 204 for an invoice for a code, 204 for 203/300/400, 301 for
// an error notice). Stage 1, 2, 3 is the order in which they become ready.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml;

namespace TvanStandIn
{
    public static class TvanReplies
    {
        public class EnvelopeInfo
        {
            public string MTDiep, MLTDiep, MST, MNGui, MNNhan, SLuong;
        }

        public class Reply
        {
            public int Stage, MLTDiep;
            public string MNGui, MNNhan, MTDiep, MTDTChieu, Xml;
        }

        private class Loi
        {
            public string MLoi, MTa, HDXLy;
            public Loi(string mLoi, string mTa, string hdXLy = "") { MLoi = mLoi; MTa = mTa; HDXLy = hdXLy; }
        }

        private static int soThongBao;

        public static bool MaSoThueHopLe(string mst)
        {
            return mst != null && Regex.IsMatch(mst, @"^\d{10}(-\d{3})?$");
        }

        public static List<Reply> TinhPhanHoi(EnvelopeInfo info, string xml)
        {
            List<Reply> replies = new List<Reply>();
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.LoadXml(xml);
            }
            catch (XmlException ex)
            {
                replies.Add(LoiDinhDang(info, "Thông điệp không đúng định dạng XML: " + ex.Message));
                return replies;
            }
            if (info.MLTDiep != "1000")
            {
                replies.AddRange(PhanHoiThongDiep(info, doc.DocumentElement));
                return replies;
            }
            // A batch (1000): an Envelope whose TDieps holds type 200 messages, each answered on its own.
            if (doc.DocumentElement.Name != "Envelope")
            {
                replies.Add(LoiDinhDang(info, "Thông điệp 1000 không có thẻ Envelope"));
                return replies;
            }
            List<Loi> loiLo = KiemTraTTChung(doc.DocumentElement, info);
            foreach (XmlNode con in doc.DocumentElement.SelectNodes("TDieps/TDiep"))
            {
                EnvelopeInfo infoCon = new EnvelopeInfo
                {
                    MTDiep = Doc(con, "TTChung/MTDiep"),
                    MLTDiep = Doc(con, "TTChung/MLTDiep"),
                    MST = info.MST,
                    MNGui = Doc(con, "TTChung/MNGui"),
                    MNNhan = Doc(con, "TTChung/MNNhan"),
                    SLuong = Doc(con, "TTChung/SLuong")
                };
                List<Loi> loiCon = new List<Loi>(loiLo);
                if (infoCon.MLTDiep != "200") loiCon.Add(new Loi("10010", "Thông điệp con không phải loại 200"));
                if (loiCon.Count > 0) replies.Add(BienNhanKyThuat(infoCon, loiCon));
                else replies.AddRange(PhanHoiThongDiep(infoCon, (XmlElement)con));
            }
            return replies;
        }

        private static List<Reply> PhanHoiThongDiep(EnvelopeInfo info, XmlElement tDiep)
        {
            List<Reply> replies = new List<Reply>();
            if (tDiep.Name != "TDiep" || tDiep.SelectSingleNode("TTChung") == null)
            {
                replies.Add(LoiDinhDang(info, "Thông điệp không có thẻ TDiep/TTChung"));
                return replies;
            }
            List<Loi> loi = KiemTraTTChung(tDiep, info);
            XmlNode dLieu = tDiep.SelectSingleNode("DLieu");
            if (dLieu == null) loi.Add(new Loi("10006", "Thông điệp không có dữ liệu (DLieu)"));
            replies.Add(BienNhanKyThuat(info, loi));
            if (loi.Count > 0) return replies;
            switch (info.MLTDiep)
            {
                case "100": replies.AddRange(PhanHoiToKhai(info, dLieu)); break;
                case "200": replies.Add(PhanHoiHoaDonCapMa(info, dLieu)); break;
                case "203": replies.Add(PhanHoiHoaDonKhongMa(info, dLieu)); break;
                case "300": replies.AddRange(PhanHoiThongBaoSaiSot(info, dLieu)); break;
                case "400": replies.Add(PhanHoiBangTongHop(info, dLieu)); break;
            }
            return replies;
        }

        /// <summary>The header must agree with the envelope and carry a valid tax code and a known type.</summary>
        private static List<Loi> KiemTraTTChung(XmlNode goc, EnvelopeInfo info)
        {
            List<Loi> loi = new List<Loi>();
            if (Doc(goc, "TTChung/MTDiep") != info.MTDiep) loi.Add(new Loi("10001", "Mã thông điệp trong dữ liệu khác mã thông điệp gửi"));
            if (Doc(goc, "TTChung/MLTDiep") != info.MLTDiep) loi.Add(new Loi("10002", "Mã loại thông điệp trong dữ liệu khác mã loại thông điệp gửi"));
            if (Array.IndexOf(new[] { "100", "200", "203", "300", "400", "1000" }, info.MLTDiep) < 0) loi.Add(new Loi("10003", "Loại thông điệp không được hỗ trợ: " + info.MLTDiep));
            if (Doc(goc, "TTChung/MST") != info.MST) loi.Add(new Loi("10004", "Mã số thuế trong dữ liệu khác mã số thuế gửi"));
            if (!MaSoThueHopLe(info.MST)) loi.Add(new Loi("10005", "Mã số thuế không hợp lệ: " + info.MST));
            if (Doc(goc, "TTChung/SLuong") != info.SLuong) loi.Add(new Loi("10007", "Số lượng trong dữ liệu khác số lượng gửi"));
            return loi;
        }

        private static Reply BienNhanKyThuat(EnvelopeInfo info, List<Loi> loi)
        {
            StringBuilder tBao = new StringBuilder("<TBao>");
            tBao.Append("<MTDiep>" + E(info.MTDiep) + "</MTDiep><MNGui>" + E(info.MNGui) + "</MNGui><NNhan>" + Ngay(true) + "</NNhan>");
            tBao.Append("<TTTNhan>" + (loi.Count > 0 ? 1 : 0) + "</TTTNhan>");
            if (loi.Count > 0)
            {
                tBao.Append("<DSLDo>");
                foreach (Loi l in loi) tBao.Append("<LDo><MLoi>" + l.MLoi + "</MLoi><MTa>" + E(l.MTa) + "</MTa></LDo>");
                tBao.Append("</DSLDo>");
            }
            tBao.Append("</TBao>");
            return TaoPhanHoi(info, 1, 999, tBao.ToString());
        }

        private static Reply LoiDinhDang(EnvelopeInfo info, string moTa)
        {
            return TaoPhanHoi(info, 1, -1, "<MTa>" + E(moTa) + "</MTa>");
        }

        /// <summary>100: 102 accepts (THop 1) a form whose tax code is the sender's and whose taxpayer is named, else refuses (THop 2); 103 follows an acceptance.</summary>
        private static List<Reply> PhanHoiToKhai(EnvelopeInfo info, XmlNode dLieu)
        {
            List<Reply> replies = new List<Reply>();
            XmlNode ttChung = dLieu.SelectSingleNode("TKhai/DLTKhai/TTChung");
            List<Loi> loi = new List<Loi>();
            if (ttChung == null) loi.Add(new Loi("20001", "Không có tờ khai (TKhai/DLTKhai/TTChung)"));
            else
            {
                if (Doc(ttChung, "MST") != info.MST) loi.Add(new Loi("20002", "Mã số thuế trên tờ khai khác mã số thuế gửi"));
                if (Doc(ttChung, "TNNT") == "") loi.Add(new Loi("20003", "Tờ khai không có tên người nộp thuế"));
            }
            StringBuilder tBao = new StringBuilder("<TBao><DLTBao><PBan>2.0.0</PBan><MSo>01/TB-TNĐT</MSo>");
            tBao.Append("<Ten>Thông báo về việc tiếp nhận/không tiếp nhận tờ khai đăng ký sử dụng hóa đơn điện tử</Ten>");
            tBao.Append("<So>" + SoThongBao("TB-TNĐT") + "</So><DDanh>" + E(Doc(ttChung, "DDanh")) + "</DDanh><NTBao>" + Ngay(false) + "</NTBao>");
            tBao.Append("<MST>" + E(info.MST) + "</MST><TNNT>" + E(Doc(ttChung, "TNNT")) + "</TNNT><TGNhan>" + Ngay(true) + "</TGNhan>");
            tBao.Append("<MGDDTu>" + E(info.MTDiep) + "</MGDDTu><THop>" + (loi.Count > 0 ? 2 : 1) + "</THop>");
            if (loi.Count > 0)
            {
                tBao.Append("<DSLDKCNhan>");
                foreach (Loi l in loi) tBao.Append("<LDo><MLoi>" + l.MLoi + "</MLoi><MTa>" + E(l.MTa) + "</MTa></LDo>");
                tBao.Append("</DSLDKCNhan>");
            }
            tBao.Append("</DLTBao></TBao>");
            replies.Add(TaoPhanHoi(info, 2, 102, tBao.ToString()));
            if (loi.Count > 0) return replies;
            tBao = new StringBuilder("<TBao><STBao><So>" + SoThongBao("TB-ĐKĐT") + "</So><NTBao>" + Ngay(false) + "</NTBao></STBao>");
            tBao.Append("<DLTBao><PBan>2.0.0</PBan><MSo>01/TB-ĐKĐT</MSo><Ten>Thông báo về việc chấp nhận đăng ký sử dụng hóa đơn điện tử</Ten>");
            tBao.Append("<MST>" + E(info.MST) + "</MST><TNNT>" + E(Doc(ttChung, "TNNT")) + "</TNNT><TTXNCQT>1</TTXNCQT></DLTBao></TBao>");
            replies.Add(TaoPhanHoi(info, 3, 103, tBao.ToString()));
            return replies;
        }

        /// <summary>200: 202 returns the invoice with the code the authority issues (MCCQT, from a hash of the invoice data), 204 (LTBao 1) refuses it.</summary>
        private static Reply PhanHoiHoaDonCapMa(EnvelopeInfo info, XmlNode dLieu)
        {
            XmlNode hDon = dLieu.SelectSingleNode("HDon");
            List<Loi> loi = hDon == null ? new List<Loi> { new Loi("30001", "Không có hóa đơn (HDon)", "Gửi lại hóa đơn") } : KiemTraHoaDon(hDon, info.MST);
            if (loi.Count > 0)
            {
                StringBuilder tBao = new StringBuilder(DauThongBaoKiemTra(info, 1));
                tBao.Append("<LCMa><DSLDo>");
                foreach (Loi l in loi) tBao.Append(LDoHoaDon(l));
                tBao.Append("</DSLDo></LCMa></DLTBao></TBao>");
                return TaoPhanHoi(info, 2, 204, tBao.ToString());
            }
            XmlNode dlhDon = hDon.SelectSingleNode("DLHDon");
            string mccqt;
            // The code here is "00" followed by the first 32 hex digits of a SHA-256 hash of the
            // DLHDon markup, so sending the same invoice data again always yields the same MCCQT.
            // The tax authority assigns its own codes instead of deriving them from the invoice
            // this way.
            using (SHA256 sha = SHA256.Create())
                mccqt = "00" + BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(dlhDon.OuterXml))).Replace("-", "").Substring(0, 32);
            XmlElement ma = hDon.OwnerDocument.CreateElement("MCCQT");
            ma.InnerText = mccqt;
            hDon.InsertAfter(ma, dlhDon);
            return TaoPhanHoi(info, 3, 202, hDon.OuterXml);
        }

        /// <summary>203: 204 with LTBao 2 when every invoice passes, LTBao 3 listing the invoices that don't.</summary>
        private static Reply PhanHoiHoaDonKhongMa(EnvelopeInfo info, XmlNode dLieu)
        {
            StringBuilder dsHDon = new StringBuilder();
            XmlNodeList hDons = dLieu.SelectNodes("HDon");
            foreach (XmlNode hDon in hDons)
            {
                List<Loi> loi = KiemTraHoaDon(hDon, info.MST);
                if (loi.Count > 0) dsHDon.Append(HDonLoi(hDon.SelectSingleNode("DLHDon/TTChung"), loi));
            }
            if (hDons.Count == 0) dsHDon.Append(HDonLoi(null, new List<Loi> { new Loi("30001", "Không có hóa đơn (HDon)", "Gửi lại hóa đơn") }));
            return TaoPhanHoi(info, 2, 204, DauThongBaoKiemTra(info, dsHDon.Length > 0 ? 3 : 2)
                + (dsHDon.Length > 0 ? "<LHDKMa><DSHDon>" + dsHDon + "</DSHDon></LHDKMa>" : "") + "</DLTBao></TBao>");
        }

        /// <summary>300: 204 (LTBao 2) receives the notice; 301 accepts it, or refuses it listing each invoice with no reason or an unknown kind of notice (TCTBao).</summary>
        private static List<Reply> PhanHoiThongBaoSaiSot(EnvelopeInfo info, XmlNode dLieu)
        {
            List<Reply> replies = new List<Reply>();
            XmlNode dlTBao = dLieu.SelectSingleNode("TBao/DLTBao");
            if (dlTBao == null || Doc(dlTBao, "MST") != info.MST)
            {
                string moTa = dlTBao == null ? "Không có thông báo (TBao/DLTBao)" : "Mã số thuế trên thông báo khác mã số thuế gửi";
                replies.Add(TaoPhanHoi(info, 2, 204, DauThongBaoKiemTra(info, 3) + "<LHDKMa><DSHDon>" + HDonLoi(null, new List<Loi> { new Loi("40001", moTa) }) + "</DSHDon></LHDKMa></DLTBao></TBao>"));
                return replies;
            }
            replies.Add(TaoPhanHoi(info, 2, 204, DauThongBaoKiemTra(info, 2) + "</DLTBao></TBao>"));
            StringBuilder dsTuChoi = new StringBuilder();
            foreach (XmlNode hDon in dlTBao.SelectNodes("DSHDon/HDon"))
            {
                List<string> lyDo = new List<string>();
                if (Doc(hDon, "LDo") == "") lyDo.Add("Không có lý do sai sót");
                if (Array.IndexOf(new[] { "1", "2", "3", "4" }, Doc(hDon, "TCTBao")) < 0) lyDo.Add("Tính chất thông báo không hợp lệ: " + Doc(hDon, "TCTBao"));
                if (lyDo.Count == 0) continue;
                dsTuChoi.Append("<HDon><KHMSHDon>" + E(Doc(hDon, "KHMSHDon")) + "</KHMSHDon><KHHDon>" + E(Doc(hDon, "KHHDon")) + "</KHHDon><SHDon>" + E(Doc(hDon, "SHDon")) + "</SHDon><DSLDKTNhan>");
                foreach (string l in lyDo) dsTuChoi.Append("<LDo><MTa>" + E(l) + "</MTa></LDo>");
                dsTuChoi.Append("</DSLDKTNhan></HDon>");
            }
            StringBuilder tBao = new StringBuilder("<TBao><STBao><So>" + SoThongBao("TB-SSĐT") + "</So><NTBao>" + Ngay(false) + "</NTBao></STBao>");
            tBao.Append("<DLTBao><PBan>2.0.0</PBan><MSo>01/TB-SSĐT</MSo><Ten>Thông báo về việc tiếp nhận và kết quả xử lý về việc hóa đơn điện tử đã lập có sai sót</Ten>");
            tBao.Append("<MST>" + E(info.MST) + "</MST><DSHDon>" + dsTuChoi + "</DSHDon></DLTBao>");
            if (dsTuChoi.Length > 0) tBao.Append("<DSLDKTNhan><LDo><MLoi>40002</MLoi><MTLoi>Thông báo có hóa đơn không được tiếp nhận</MTLoi><HDXLy>Lập lại thông báo sai sót</HDXLy></LDo></DSLDKTNhan>");
            tBao.Append("</TBao>");
            replies.Add(TaoPhanHoi(info, 3, 301, tBao.ToString()));
            return replies;
        }

        /// <summary>400: 204 with LTBao 2 accepts the summary table; LTBao 4 refuses it when its tax code is not the sender's or a row's total is not its amount plus tax.</summary>
        private static Reply PhanHoiBangTongHop(EnvelopeInfo info, XmlNode dLieu)
        {
            XmlNode dlbtHop = dLieu.SelectSingleNode("BTHDLieu/DLBTHop");
            List<Loi> loiChung = new List<Loi>();
            StringBuilder dsHDon = new StringBuilder();
            if (dlbtHop == null) loiChung.Add(new Loi("50001", "Không có bảng tổng hợp (BTHDLieu/DLBTHop)", "Gửi lại bảng tổng hợp"));
            else
            {
                if (Doc(dlbtHop, "TTChung/MST") != info.MST) loiChung.Add(new Loi("50002", "Mã số thuế trên bảng tổng hợp khác mã số thuế gửi", "Lập lại bảng tổng hợp"));
                foreach (XmlNode row in dlbtHop.SelectNodes("NDBTHDLieu/DSDLieu/DLieu"))
                {
                    decimal tien = So(Doc(row, "TTCThue")), thue = So(Doc(row, "TgTThue")), tong = So(Doc(row, "TgTTToan"));
                    if (Math.Abs(tien + thue - tong) > 1m)
                        dsHDon.Append("<HDon><KHMSHDon>" + E(Doc(row, "KHMSHDon")) + "</KHMSHDon><KHHDon>" + E(Doc(row, "KHHDon")) + "</KHHDon><SHDon>" + E(Doc(row, "SHDon")) + "</SHDon><DSLDo>"
                            + LDoHoaDon(new Loi("50003", "Tổng tiền thanh toán khác tổng tiền chưa thuế cộng tiền thuế", "Kiểm tra lại số tiền")) + "</DSLDo></HDon>");
                }
            }
            if (loiChung.Count == 0 && dsHDon.Length == 0) return TaoPhanHoi(info, 2, 204, DauThongBaoKiemTra(info, 2) + "</DLTBao></TBao>");
            StringBuilder tBao = new StringBuilder(DauThongBaoKiemTra(info, 4));
            tBao.Append("<LBTHKXDau><DSBTHop><BTHop><SBTHDLieu>" + E(Doc(dlbtHop, "TTChung/SBTHDLieu")) + "</SBTHDLieu><DSLDTTChung>");
            foreach (Loi l in loiChung) tBao.Append("<LDTTChung><MLoi>" + l.MLoi + "</MLoi><MTLoi>" + E(l.MTa) + "</MTLoi><HDXLy>" + E(l.HDXLy) + "</HDXLy></LDTTChung>");
            tBao.Append("</DSLDTTChung>");
            if (dsHDon.Length > 0) tBao.Append("<DSLHDon>" + dsHDon + "</DSLHDon>");
            tBao.Append("</BTHop></DSBTHop></LBTHKXDau></DLTBao></TBao>");
            return TaoPhanHoi(info, 2, 204, tBao.ToString());
        }

        private static List<Loi> KiemTraHoaDon(XmlNode hDon, string mst)
        {
            List<Loi> loi = new List<Loi>();
            foreach (string the in new[] { "KHMSHDon", "KHHDon", "SHDon", "NLap" })
                if (Doc(hDon, "DLHDon/TTChung/" + the) == "") loi.Add(new Loi("30002", "Hóa đơn thiếu " + the, "Bổ sung " + the));
            if (Doc(hDon, "DLHDon/NDHDon/NBan/MST") != mst) loi.Add(new Loi("30003", "Mã số thuế người bán khác mã số thuế gửi", "Kiểm tra lại người bán"));
            return loi;
        }

        private static string HDonLoi(XmlNode ttChung, List<Loi> loi)
        {
            StringBuilder hDon = new StringBuilder("<HDon>");
            if (ttChung != null)
                hDon.Append("<KHMSHDon>" + E(Doc(ttChung, "KHMSHDon")) + "</KHMSHDon><KHHDon>" + E(Doc(ttChung, "KHHDon")) + "</KHHDon><SHDon>" + E(Doc(ttChung, "SHDon")) + "</SHDon>");
            hDon.Append("<DSLDo>");
            foreach (Loi l in loi) hDon.Append(LDoHoaDon(l));
            return hDon.Append("</DSLDo></HDon>").ToString();
        }

        private static string LDoHoaDon(Loi l)
        {
            return "<LDo><MLoi>" + l.MLoi + "</MLoi><MTLoi>" + E(l.MTa) + "</MTLoi><HDXLy>" + E(l.HDXLy) + "</HDXLy></LDo>";
        }

        /// <summary>Start of a 204 (01/TB-KTDL), left open after LTBao.</summary>
        private static string DauThongBaoKiemTra(EnvelopeInfo info, int lTBao)
        {
            return "<TBao><DLTBao><PBan>2.0.0</PBan><MSo>01/TB-KTDL</MSo><Ten>Thông báo về việc kết quả kiểm tra dữ liệu hóa đơn điện tử</Ten>"
                + "<So>" + SoThongBao("TB-KTDL") + "</So><NTBao>" + Ngay(false) + "</NTBao><MST>" + E(info.MST) + "</MST>"
                + "<MGDDTu>" + E(info.MTDiep) + "</MGDDTu><TGNhan>" + Ngay(true) + "</TGNhan><LTBao>" + lTBao + "</LTBao>";
        }

        private static Reply TaoPhanHoi(EnvelopeInfo info, int stage, int mltDiep, string dLieu)
        {
            Reply reply = new Reply
            {
                Stage = stage,
                MLTDiep = mltDiep,
                // A format error comes from the intermediary itself, every other reply from the authority.
                MNGui = mltDiep == -1 ? info.MNNhan : "TCT",
                MNNhan = info.MNGui,
                MTDiep = (mltDiep == -1 ? info.MNNhan : "TCT") + Guid.NewGuid().ToString("N").ToUpper(),
                MTDTChieu = info.MTDiep
            };
            // Every reply is built without a signature: no DSCKS element is added, and the invoice
            // returned in a 202 keeps only the signatures it was sent with. The tax authority's
            // own replies carry its digital signature.
            reply.Xml = "<TDiep><TTChung><PBan>2.0.0</PBan><MNGui>" + E(reply.MNGui) + "</MNGui><MNNhan>" + E(reply.MNNhan) + "</MNNhan>"
                + "<MLTDiep>" + mltDiep + "</MLTDiep><MTDiep>" + E(reply.MTDiep) + "</MTDiep><MTDTChieu>" + E(info.MTDiep) + "</MTDTChieu>"
                + "<MST>" + E(info.MST) + "</MST><SLuong>1</SLuong></TTChung><DLieu>" + dLieu + "</DLieu></TDiep>";
            return reply;
        }

        private static string SoThongBao(string loai)
        {
            return Interlocked.Increment(ref soThongBao) + "/" + loai;
        }

        private static string Ngay(bool coGio)
        {
            return DateTime.Now.ToString(coGio ? "yyyy-MM-ddTHH:mm:ss" : "yyyy-MM-dd");
        }

        private static decimal So(string value)
        {
            decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal result);
            return result;
        }

        private static string Doc(XmlNode node, string path)
        {
            XmlNode found = node?.SelectSingleNode(path);
            return found == null ? "" : found.InnerText.Trim();
        }

        private static string E(string value)
        {
            return SecurityElement.Escape(value ?? "");
        }
    }
}
