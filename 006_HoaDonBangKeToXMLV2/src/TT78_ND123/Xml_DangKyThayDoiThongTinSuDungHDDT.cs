/*
 * Models a declaration document as nested classes for XmlSerializer, rooted at TKhai, with data in
 * DLTKhai and a signature container DSCKS. The TKhai constructor builds the whole tree and fills
 * it with defaults, so callers can set fields by path without null checks. XmlHelper.MakeStringXML
 * turns a filled TKhai into an XML string and reports the outcome in an OutputTaoXML object
 * instead of throwing. The nested classes map one-to-one onto element names: each public property
 * or field becomes a child element, and Id becomes an attribute.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.ComponentModel.DataAnnotations;
using HoaDonBangKeToXML_V2.TT78_ND123;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;


namespace HoaDonBangKeToXML_V2.TT78_ND123
{
    public class Xml_DangKyThayDoiThongTinSuDungHDDT
    {
        public Xml_DangKyThayDoiThongTinSuDungHDDT()
        {

        }
        public static class XmlHelper
        {
            /// <summary>
            /// Serializes with root element "TKhai" into a writer that is disposed by the using
            /// block. Any exception is caught, so failure shows only as Trans being false and
            /// ErrMsg holding "ERR_CATCHING: " plus the message.
            /// </summary>
            public static OutputTaoXML MakeStringXML(TKhai toKhai)
            {
                OutputTaoXML OutTaoXML = new OutputTaoXML();
                try
                {
                    XmlSerializer serializer = new XmlSerializer(typeof(TKhai), new XmlRootAttribute("TKhai"));
                    string _return = "";
                    using (Utf8StringWriter sw = new Utf8StringWriter())
                    {
                        XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
                        // Mapping the empty prefix to the empty namespace stops XmlSerializer from
                        // writing the default xmlns:xsi and xmlns:xsd declarations on the root.
                        ns.Add("", "");
                        serializer.Serialize(sw, toKhai, ns);
                        _return = sw.ToString();
                    }
                    OutTaoXML.XmlGenerated = _return;
                    OutTaoXML.Trans = true;
                }
                catch (Exception ex) { OutTaoXML.ErrMsg = "ERR_CATCHING: " + ex.Message; }
                return OutTaoXML;
            }
            /// <summary>
            /// Trans is true only after serialization finishes. On failure, XmlGenerated keeps its
            /// "" default.
            /// </summary>
            public class OutputTaoXML
            {
                public bool Trans { set; get; } = false;
                public string ErrMsg { set; get; } = "";
                public string XmlGenerated { set; get; } = "";
            }
        }
        /// <summary>
        /// XmlSerializer does not use [Serializable]; the output comes from the public members
        /// only.
        /// </summary>
        [Serializable]
        public class TKhai
        {
            public DLTKhai DLTKhai { get; set; }
            public DSCKS DSCKS { get; set; }

            /// <summary>
            /// String fields start as "" rather than null because XmlSerializer writes empty
            /// strings as empty elements but leaves out null ones. This way every TTChung element
            /// appears even if the caller sets nothing.
            /// </summary>
            public TKhai()
            {
                DLTKhai = new DLTKhai();
                DSCKS = new DSCKS();

                this.DLTKhai.TTChung = new TTChung();
                // "2.0.0" has five characters, which fits the StringLength(6) limit on PBan.
                this.DLTKhai.TTChung.PBan = "2.0.0";
                this.DLTKhai.TTChung.MSo = "";
                this.DLTKhai.TTChung.Ten = "";
                this.DLTKhai.TTChung.HThuc = 1;
                this.DLTKhai.TTChung.TNNT = "";
                this.DLTKhai.TTChung.MST = "";
                this.DLTKhai.TTChung.CQTQLy = "";
                this.DLTKhai.TTChung.MCQTQLy = "";
                this.DLTKhai.TTChung.NLHe = "";
                this.DLTKhai.TTChung.DCLHe = "";
                this.DLTKhai.TTChung.DCTDTu = "";
                this.DLTKhai.TTChung.DTLHe = "";
                this.DLTKhai.TTChung.DDanh = "";
                // The full current time is stored, but NLap is serialized with DataType "date", so
                // only the yyyy-MM-dd part reaches the XML.
                this.DLTKhai.TTChung.NLap = DateTime.Now;

                this.DLTKhai.NDTKhai = new NDTKhai();
                this.DLTKhai.NDTKhai.HTHDon = new HTHDon();
                this.DLTKhai.NDTKhai.HTHDon.CMa = 0;
                this.DLTKhai.NDTKhai.HTHDon.KCMa = 0;

                this.DLTKhai.NDTKhai.HTGDLHDDT = new HTGDLHDDT();
                this.DLTKhai.NDTKhai.HTGDLHDDT.NNTDBKKhan = 0;
                this.DLTKhai.NDTKhai.HTGDLHDDT.NNTKTDNUBND = 0;
                this.DLTKhai.NDTKhai.HTGDLHDDT.CDLTTDCQT = 0;
                // All these flags are ints that start at 0, except CDLQTCTN, which starts at 1.
                this.DLTKhai.NDTKhai.HTGDLHDDT.CDLQTCTN = 1;

                this.DLTKhai.NDTKhai.PThuc = new PThuc();
                this.DLTKhai.NDTKhai.PThuc.CDDu = 0;
                this.DLTKhai.NDTKhai.PThuc.CBTHop = 0;

                this.DLTKhai.NDTKhai.LHDSDung = new LHDSDung();
                this.DLTKhai.NDTKhai.LHDSDung.HDGTGT = 0;
                this.DLTKhai.NDTKhai.LHDSDung.HDBHang = 0;
                this.DLTKhai.NDTKhai.LHDSDung.HDBTSCong = 0;
                this.DLTKhai.NDTKhai.LHDSDung.HDBHDTQGia = 0;
                this.DLTKhai.NDTKhai.LHDSDung.HDKhac = 0;
                this.DLTKhai.NDTKhai.LHDSDung.CTu = 0;

                // An empty list still serializes as an empty DSCTSSDung element. Each CTS added
                // later becomes a CTS child of it.
                this.DLTKhai.NDTKhai.DSCTSSDung = new List<CTS>();
            }
        }
        /// <summary>
        /// Both slots are typed object and start null, so a fresh TKhai writes DSCKS as an empty
        /// element.
        /// </summary>
        public class DSCKS
        {
            public object NNT { set; get; }
            public object CCKSKhac { get; set; }
        }
        public class DLTKhai
        {
            /// <summary>
            /// Id is a public field, and XmlSerializer writes public fields too. So every new
            /// DLTKhai carries Id="data123" as an attribute unless it is reassigned.
            /// </summary>
            [XmlAttribute(AttributeName = "Id")]
            public string Id = "data123";

            public TTChung TTChung { set; get; }
            public NDTKhai NDTKhai { get; set; }
        }
        public class TTChung
        {
            /// <summary>
            /// Required and StringLength take effect only when a DataAnnotations validator runs.
            /// XmlSerializer ignores them.
            /// </summary>
            [Required, StringLength(6)]
            public string PBan { get; set; }
            public string MSo { get; set; }
            public string Ten { get; set; }
            public int HThuc { get; set; }
            public string TNNT { get; set; }
            public string MST { get; set; }
            public string CQTQLy { get; set; }
            public string MCQTQLy { get; set; }
            public string NLHe { get; set; }
            public string DCLHe { get; set; }
            public string DCTDTu { get; set; }
            public string DTLHe { get; set; }
            public string DDanh { get; set; }
            [XmlElement(DataType = "date")]
            public DateTime NLap { set; get; }
        }
        public class NDTKhai
        {
            public HTHDon HTHDon { get; set; }
            public HTGDLHDDT HTGDLHDDT { get; set; }
            public PThuc PThuc { get; set; }
            public LHDSDung LHDSDung { get; set; }
            public List<CTS> DSCTSSDung { get; set; }
        }

        public class HTHDon
        {
            public int CMa { get; set; }
            public int KCMa { get; set; }
        }
        public class HTGDLHDDT
        {
            public int NNTDBKKhan { get; set; }
            public int NNTKTDNUBND { get; set; }
            public int CDLTTDCQT { get; set; }
            public int CDLQTCTN { get; set; }
        }

        public class PThuc
        {
            public int CDDu { get; set; }
            public int CBTHop { get; set; }
        }

        public class LHDSDung
        {
            public int HDGTGT { get; set; }
            public int HDBHang { get; set; }
            public int HDBTSCong { get; set; }
            public int HDBHDTQGia { get; set; }
            public int HDKhac { get; set; }
            public int CTu { get; set; }
        }
        public class CTS
        {
            public int? STT { get; set; }
            public string TTChuc { get; set; }
            public string Seri { get; set; }
            /// <summary>
            /// TNgay and DNgay have no DataType, so they are written with their time part. Being
            /// non-nullable, they always appear, as DateTime.MinValue when unset.
            /// </summary>
            public DateTime TNgay { get; set; }
            public DateTime DNgay { get; set; }
            public int HThuc { get; set; }
        }
    }
}
