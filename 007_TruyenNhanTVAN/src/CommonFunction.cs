/*
 * ConvertCompress and ConvertDecompress turn UTF-8 text into GZip bytes and back. The other
 * methods parse a TDiep XML message: they read the message type MLTDiep from TDiep/TTChung, copy
 * notice fields into entity objects passed by ref, and choose one of the XML_ helpers by message
 * type, and for receipt notices also by MA_LOAI, to gather error or reason texts into a GChu
 * string of newline-ended lines. Each helper loads the XML string again on its own. The XML_
 * helpers return an empty string on any failure, while the Lay methods and DocPhanHoiXMLThongDiep
 * rethrow.
 */
using System;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Xml;
using System.Drawing.Imaging;
using System.Text;

namespace TruyenNhanTVAN
{
    public class CommonFunction
    {
        public static byte[] ConvertCompress(string strInput)
        {
            byte[] data = Encoding.UTF8.GetBytes(strInput);
            using (MemoryStream ms = new MemoryStream())
            {
                using (GZipStream gzip = new GZipStream(ms, CompressionMode.Compress))
                {
                    gzip.Write(data, 0, data.Length);
                    // Closing the GZipStream writes the last compressed block and the footer into
                    // ms, so ToArray must come after Close; MemoryStream.ToArray still works once
                    // the stream is closed.
                    gzip.Close();
                    return ms.ToArray();
                }
            }
        }

        public static string ConvertDecompress(byte[] gzip)
        {
            // null gives an empty string; bytes that are not GZip data throw InvalidDataException
            // while reading.
            if (gzip == null) return "";
            // Create a GZIP stream with decompression mode.
            // ... Then create a buffer and write into while reading from the GZIP stream.
            using (GZipStream stream = new GZipStream(new MemoryStream(gzip), CompressionMode.Decompress))
            {
                // Reads in 4096-byte chunks until Read returns 0, because a single Read may return
                // less than the whole content.
                const int size = 4096;
                byte[] buffer = new byte[size];
                using (MemoryStream memory = new MemoryStream())
                {
                    int count = 0;
                    do
                    {
                        count = stream.Read(buffer, 0, size);
                        if (count > 0)
                            memory.Write(buffer, 0, count);
                    }
                    while (count > 0);
                    return Encoding.UTF8.GetString(memory.ToArray());
                }
            }
        }

        /// <summary>
        /// Builds one text block per node, one field per line, each block closed by a separator
        /// line; an empty list gives only the opening separator. Every node must contain MCCQT and
        /// the five DLHDon/TTChung fields, because a missing element makes SelectSingleNode return
        /// null and reading InnerText throws, which is rethrown.
        /// </summary>
        public static string DocPhanHoiXMLThongDiep(XmlNodeList xmlNodeList)
        {
            try
            {
                string result = "=============================================" + Environment.NewLine;
                PhanHoiThongDiepEntity phanHoiThongDiepEntity;
                foreach (XmlNode node in xmlNodeList)
                {
                    phanHoiThongDiepEntity = new PhanHoiThongDiepEntity();
                    phanHoiThongDiepEntity.MCCQT = Common.CheckNullString(node.SelectSingleNode("MCCQT").InnerText);
                    phanHoiThongDiepEntity.THDon = Common.CheckNullString(node.SelectSingleNode("DLHDon/TTChung/THDon").InnerText);
                    phanHoiThongDiepEntity.KHMSHDon = Common.CheckNullString(node.SelectSingleNode("DLHDon/TTChung/KHMSHDon").InnerText);
                    phanHoiThongDiepEntity.KHHDon = Common.CheckNullString(node.SelectSingleNode("DLHDon/TTChung/KHHDon").InnerText);
                    phanHoiThongDiepEntity.SHDon = Common.CheckNullString(node.SelectSingleNode("DLHDon/TTChung/SHDon").InnerText);
                    phanHoiThongDiepEntity.NLap = Common.CheckNullString(node.SelectSingleNode("DLHDon/TTChung/NLap").InnerText);

                    result = result + "=== Mã cơ quan thuế cấp: " + phanHoiThongDiepEntity.MCCQT + " ===" + Environment.NewLine;
                    result = result + "Thông tin hóa đơn " + phanHoiThongDiepEntity.THDon + Environment.NewLine;
                    result = result + "Mẫu số hóa đơn: " + phanHoiThongDiepEntity.KHMSHDon + Environment.NewLine;
                    result = result + "Ký hiệu hóa đơn: " + phanHoiThongDiepEntity.KHHDon + Environment.NewLine;
                    result = result + "Số hóa đơn: " + phanHoiThongDiepEntity.SHDon + Environment.NewLine;
                    result = result + "Ngày hóa đơn: " + phanHoiThongDiepEntity.NLap + Environment.NewLine;
                    result = result + "=============================================" + Environment.NewLine;
                }
                return result;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Fills a new ThongTinKyThuatEntity with MLTDiep and the MTa description; when several
        /// nodes match, the last one wins. Returns true or throws; malformed XML throws from
        /// LoadXml.
        /// </summary>
        public static bool LayThongTinThongDiep(string strXML, ref ThongTinKyThuatEntity obThongtin)
        {
            try
            {
                XmlDocument _XMLDocument = new XmlDocument();
                _XMLDocument.LoadXml(strXML);
                // XPaths are relative to the document, so the root element must be TDiep with no
                // namespace; if the elements sit in a default namespace, these unprefixed paths
                // find nothing.
                XmlNodeList xmlNodeList = _XMLDocument.SelectNodes("TDiep/TTChung");
                obThongtin = new ThongTinKyThuatEntity();
                foreach (XmlNode node in xmlNodeList)
                {
                    if (node.SelectSingleNode("MLTDiep") != null)
                    {
                        // Goes through Convert.ToInt32, so empty or non-numeric MLTDiep text
                        // throws FormatException.
                        obThongtin.MLTDiep = Common.CheckNullInt(node.SelectSingleNode("MLTDiep").InnerText);
                    }
                }

                xmlNodeList = _XMLDocument.SelectNodes("TDiep/DLieu");
                foreach (XmlNode node in xmlNodeList)
                {
                    if (node.SelectSingleNode("MTa") != null)
                    {
                        obThongtin.NoiDung = Common.CheckNullString(node.SelectSingleNode("MTa").InnerText);
                    }
                }

                // For type 999 the description comes from the last DSLDo/LDo/MTa, replacing any
                // value read from DLieu/MTa above.
                if (obThongtin.MLTDiep == 999)
                {
                    xmlNodeList = _XMLDocument.SelectNodes("TDiep/DLieu/TBao/DSLDo/LDo");
                    foreach (XmlNode node in xmlNodeList)
                    {
                        if (node.SelectSingleNode("MTa") != null)
                        {
                            obThongtin.NoiDung = Common.CheckNullString(node.SelectSingleNode("MTa").InnerText);
                        }
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// obThongBao is replaced with a new entity before parsing, so values the caller set are
        /// lost. So, Ten and NTBao come from the last DLTBao that contains them. Returns true or
        /// throws.
        /// </summary>
        public static bool LayThongTinThongBaoTiepNhan(string strXML, ref ThongBaoTiepNhanEntity obThongBao, int MA_LOAI)
        {
            try
            {
                XmlDocument _XMLDocument = new XmlDocument();
                _XMLDocument.LoadXml(strXML);
                XmlNodeList xmlNodeList;
                int mltDiep = 0;
                //LAY MA LOAI THONG DIEP
                obThongBao = new ThongBaoTiepNhanEntity();
                xmlNodeList = _XMLDocument.SelectNodes("TDiep/TTChung");
                foreach (XmlNode node in xmlNodeList)
                {
                    if (node.SelectSingleNode("MLTDiep") != null)
                    {
                        mltDiep = Common.CheckNullInt(node.SelectSingleNode("MLTDiep").InnerText);
                    }
                }
                xmlNodeList = _XMLDocument.SelectNodes("TDiep/DLieu/TBao/DLTBao");
                foreach (XmlNode node in xmlNodeList)
                {
                    if (node.SelectSingleNode("So") != null)
                    {
                        obThongBao.So = Common.CheckNullString(node.SelectSingleNode("So").InnerText);
                    }
                    if (node.SelectSingleNode("Ten") != null)
                    {
                        obThongBao.Ten = Common.CheckNullString(node.SelectSingleNode("Ten").InnerText);
                    }
                    if (node.SelectSingleNode("NTBao") != null)
                    {
                        obThongBao.NTBao = Common.CheckNullString(node.SelectSingleNode("NTBao").InnerText);
                    }
                }
                // GChu is filled only for these pairs: 102 uses XML_DSLDKCNhan; 204 with
                // BangDuLieuTongHop uses XML_LBTHKXDau; 204 or 999 with GuiHoaDonCapMa use
                // XML_LCMa_DSLDo; 204 with ThongBaoSaiSot uses XML_LHDKMa_DSLDo. For example, 204
                // with ThongBaoSaiSot goes to XML_LHDKMa_DSLDo. Any other pair leaves GChu null.
                if (mltDiep == 102)
                {
                    obThongBao.GChu = XML_DSLDKCNhan(strXML);
                }
                else if (mltDiep == 204 && MA_LOAI == (int)EnumLoaiThongDiep.BangDuLieuTongHop)//loi bien the Hoa don
                {
                    obThongBao.GChu = XML_LBTHKXDau(strXML);
                }
                else if (mltDiep == 204 && MA_LOAI == (int)EnumLoaiThongDiep.GuiHoaDonCapMa)//thay the phat hanh
                {
                    obThongBao.GChu = XML_LCMa_DSLDo(strXML);
                }
                else if (mltDiep == 999 && MA_LOAI == (int)EnumLoaiThongDiep.GuiHoaDonCapMa)//thay the phat hanh
                {
                    obThongBao.GChu = XML_LCMa_DSLDo(strXML);
                }
                else if (mltDiep == 204 && MA_LOAI == (int)EnumLoaiThongDiep.ThongBaoSaiSot)//kiem tra cap phat hoa don
                {
                    obThongBao.GChu = XML_LHDKMa_DSLDo(strXML);
                }

                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// The entity is created inside the TBao loop, so with several TBao nodes only the last one
        /// is kept. When there is no TBao node, obThongBao keeps whatever the caller passed, and if
        /// that is null the later assignments throw NullReferenceException.
        /// </summary>
        public static bool LayThongTinThongBaoChapNhan(string strXML, ref ThongBaoChapNhanEntity obThongBao)
        {
            try
            {
                XmlDocument _XMLDocument = new XmlDocument();
                _XMLDocument.LoadXml(strXML);
                XmlNodeList xmlNodeList;
                int mltDiep = 0;
                //LAY MA LOAI THONG DIEP
                xmlNodeList = _XMLDocument.SelectNodes("TDiep/TTChung");
                foreach (XmlNode node in xmlNodeList)
                {
                    if (node.SelectSingleNode("MLTDiep") != null)
                    {
                        mltDiep = Common.CheckNullInt(node.SelectSingleNode("MLTDiep").InnerText);
                    }
                }
                xmlNodeList = _XMLDocument.SelectNodes("TDiep/DLieu/TBao");
                foreach (XmlNode node in xmlNodeList)
                {
                    obThongBao = new ThongBaoChapNhanEntity();
                    if (node.SelectSingleNode("STBao/So") != null)
                    {
                        obThongBao.So = Common.CheckNullString(node.SelectSingleNode("STBao/So").InnerText);
                    }
                    if (node.SelectSingleNode("STBao/NTBao") != null)
                    {
                        obThongBao.NTBao = Common.CheckNullString(node.SelectSingleNode("STBao/NTBao").InnerText);
                    }
                }
                xmlNodeList = _XMLDocument.SelectNodes("TDiep/DLieu/TBao/DLTBao");
                foreach (XmlNode node in xmlNodeList)
                {
                    if (node.SelectSingleNode("Ten") != null)
                    {
                        obThongBao.Ten = Common.CheckNullString(node.SelectSingleNode("Ten").InnerText);
                    }
                }
                // Type 102 takes reason texts and 202 takes the per-invoice summary; one value
                // cannot be both, so at most one of these two branches sets GChu.
                if (mltDiep == 102)
                {
                    obThongBao.GChu = XML_DSLDKCNhan(strXML);
                }
                if (mltDiep == 202)
                {
                    obThongBao.GChu = XML_DSHDCMa(strXML);
                }
                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Builds one labeled line per HDon, for example " Mẫu số:1 Ký hiệu:X Số HĐ:5 Mã CQT:Y".
        /// The newline is added only after MCCQT, so an invoice without MCCQT runs on into the next
        /// one.
        /// </summary>
        public static string XML_DSHDCMa(string strXML)
        {
            try
            {
                string lyDo = "";
                XmlDocument _doc = new XmlDocument();
                _doc.LoadXml(strXML);
                XmlNodeList xmlNodeList = _doc.SelectNodes("TDiep/DLieu/HDon");
                foreach (XmlNode node in xmlNodeList)
                {
                    if (node.SelectSingleNode("DLHDon/TTChung/KHMSHDon") != null)
                    {
                        lyDo = lyDo + " Mẫu số:" + Common.CheckNullString(node.SelectSingleNode("DLHDon/TTChung/KHMSHDon").InnerText);
                    }
                    if (node.SelectSingleNode("DLHDon/TTChung/KHHDon") != null)
                    {
                        lyDo = lyDo + " Ký hiệu:" + Common.CheckNullString(node.SelectSingleNode("DLHDon/TTChung/KHHDon").InnerText);
                    }
                    if (node.SelectSingleNode("DLHDon/TTChung/SHDon") != null)
                    {
                        lyDo = lyDo + " Số HĐ:" + Common.CheckNullString(node.SelectSingleNode("DLHDon/TTChung/SHDon").InnerText);
                    }
                    if (node.SelectSingleNode("MCCQT") != null)
                    {
                        lyDo = lyDo + " Mã CQT:" + Common.CheckNullString(node.SelectSingleNode("MCCQT").InnerText) + Environment.NewLine;
                    }
                }
                return lyDo;
            }
            catch (Exception)
            {
            }
            // Reached only when an exception is caught, so malformed XML gives the same empty
            // string as a message with no matching nodes.
            return "";
        }

        /// <summary>
        /// Collects MTLoi and then HDXLy for every LDTTChung under the LBTHKXDau path, each on its
        /// own line.
        /// </summary>
        public static string XML_LBTHKXDau(string strXML)
        {
            try
            {
                string lyDo = "";
                XmlDocument _doc = new XmlDocument();
                _doc.LoadXml(strXML);
                XmlNodeList xmlNodeList = _doc.SelectNodes("TDiep/DLieu/TBao/DLTBao/LBTHKXDau/DSBTHop/BTHop/DSLDTTChung/LDTTChung");
                foreach (XmlNode node in xmlNodeList)
                {
                    if (node.SelectSingleNode("MTLoi") != null)
                    {
                        lyDo = lyDo + Common.CheckNullString(node.SelectSingleNode("MTLoi").InnerText) + Environment.NewLine;
                    }
                    if (node.SelectSingleNode("HDXLy") != null)
                    {
                        lyDo = lyDo + Common.CheckNullString(node.SelectSingleNode("HDXLy").InnerText) + Environment.NewLine;
                    }
                }
                return lyDo;
            }
            catch (Exception)
            {
            }
            return "";
        }

        /// <summary>
        /// Collects MTLoi of every LDo under LHDKMa/DSHDo/HDon, with the lines of all invoices
        /// joined in document order.
        /// </summary>
        public static string XML_LHDKMa_DSLDo(string strXML)
        {
            try
            {
                string lyDo = "";
                XmlDocument _doc = new XmlDocument();
                _doc.LoadXml(strXML);
                XmlNodeList xmlNodeList = _doc.SelectNodes("TDiep/DLieu/TBao/DLTBao/LHDKMa/DSHDo/HDon/DSLDo/LDo");
                foreach (XmlNode node in xmlNodeList)
                {
                    if (node.SelectSingleNode("MTLoi") != null)
                    {
                        lyDo = lyDo + Common.CheckNullString(node.SelectSingleNode("MTLoi").InnerText) + Environment.NewLine;
                    }
                }
                return lyDo;
            }
            catch (Exception)
            {
            }
            return "";
        }

        /// <summary>
        /// Collects MTLoi of every LDo under LCMa/DSLDo, one per line.
        /// </summary>
        public static string XML_LCMa_DSLDo(string strXML)
        {
            try
            {
                string lyDo = "";
                XmlDocument _doc = new XmlDocument();
                _doc.LoadXml(strXML);
                XmlNodeList xmlNodeList = _doc.SelectNodes("TDiep/DLieu/TBao/DLTBao/LCMa/DSLDo/LDo");
                foreach (XmlNode node in xmlNodeList)
                {
                    if (node.SelectSingleNode("MTLoi") != null)
                    {
                        lyDo = lyDo + Common.CheckNullString(node.SelectSingleNode("MTLoi").InnerText) + Environment.NewLine;
                    }
                }
                return lyDo;
            }
            catch (Exception)
            {
            }
            return "";
        }
        /// <summary>
        /// Reads MTa rather than MTLoi, from each DSLDKCNhan/LDo, one per line.
        /// </summary>
        public static string XML_DSLDKCNhan(string strXML)
        {
            try
            {
                string lyDo = "";
                XmlDocument _doc = new XmlDocument();
                _doc.LoadXml(strXML);
                XmlNodeList xmlNodeList = _doc.SelectNodes("TDiep/DLieu/TBao/DLTBao/DSLDKCNhan/LDo");
                foreach (XmlNode node in xmlNodeList)
                {
                    if (node.SelectSingleNode("MTa") != null)
                    {
                        lyDo = lyDo + Common.CheckNullString(node.SelectSingleNode("MTa").InnerText) + Environment.NewLine;
                    }
                }
                return lyDo;
            }
            catch (Exception)
            {
            }
            return "";
        }
    }
}
