/*
 * Defines the invoice object model that XmlSerializer maps onto an HDon XML document. HDon holds
 * DLHDon, which has general data in TTChung and content in NDHDon (seller, buyer, goods rows and
 * totals), together with QR data, a code, a signature container and an optional EVTARONode. Most
 * constructors create their child objects and empty TTKhai lists, so a new HDon can be filled by
 * path, as CreateDataTemp does. A null reference member is left out of the XML, while an empty
 * string or empty list gives an empty element. The StringLength and Required attributes take
 * effect only under a DataAnnotations validator, not during serialization.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.ComponentModel.DataAnnotations;

namespace HoaDonBangKeToXML_V2
{
    /// <summary>
    /// The outer class only groups the nested types. Callers reach them as
    /// XmlThongTu78_NghiDinh123.HDon and so on.
    /// </summary>
    public class XmlThongTu78_NghiDinh123
    {
        public XmlThongTu78_NghiDinh123() { }

        [Serializable]
        public class HDon
        {
            public HDon()
            {
                DLHDon = new DLHDon();
                DSCKS = new DSCKS();
                // A null reference-type property is left out of the XML, so there is no EVTARONode
                // element unless a caller assigns one.
                EVTARONode = null;
            }
            public DLHDon DLHDon { get; set; }
            /// <summary>
            /// The constructor sets neither DLQRCode nor MCCQT. Both stay null and are left out of
            /// the XML until assigned.
            /// </summary>
            [StringLength(512)]
            public string DLQRCode { get; set; }
            [StringLength(34)]
            public string MCCQT { get; set; }
            public DSCKS DSCKS { get; set; }
            public EVTARONode EVTARONode { get; set; }
        }

        public class DLHDon
        {
            /// <summary>
            /// Id is a public field serialized as the attribute Id="data123" unless it is
            /// reassigned.
            /// </summary>
            [XmlAttribute(AttributeName = "Id")]
            public string Id = "data123";
            public DLHDon()
            {
                TTChung = new TTChung();
                NDHDon = new NDHDon();
                // An empty TTKhai list still writes an empty TTKhai element. CreateDataTemp leaves
                // this one in place but sets the TTChung, NBan and NMua lists to null, which
                // removes those elements.
                TTKhac = new List<TTin>();
            }

            public TTChung TTChung { get; set; }
            public NDHDon NDHDon { get; set; }
            public List<TTin> TTKhac { get; set; }
        }
        public class TTin
        {
            public string TTruong { get; set; }
            public string KDLieu { get; set; }
            public string DLieu { get; set; }
        }

        public class TTChung
        {
            [StringLength(6)]
            [Required]
            public string PBan { get; set; }
            [StringLength(6)]
            public string SDo { get; set; }
            [StringLength(100)]
            [Required]
            public string THDon { get; set; }
            /// <summary>
            /// A one-character KHMSHDon and a KHHDon of up to six characters match how
            /// CreateDataTemp splits a single symbol into its first character and the rest.
            /// </summary>
            [StringLength(1)]
            public string KHMSHDon { get; set; }
            [StringLength(6)]
            public string KHHDon { get; set; }
            [StringLength(8)]
            public string SHDon { get; set; }
            [StringLength(20)]
            public string MHSo { get; set; }
            [StringLength(50)]
            public string SBKe { get; set; }
            /// <summary>
            /// These are nullable DateTimes with no DataType, so a value set here is written with
            /// its time part.
            /// </summary>
            public DateTime? NLap { get; set; }
            public DateTime? NBKe { get; set; }
            [StringLength(3)]
            [Required]
            public string DVTTe { get; set; }
            /// <summary>
            /// TGia is a decimal value type, so it is always written: 0 by default, and 1 when set
            /// by CreateDataTemp.
            /// </summary>
            public decimal TGia { get; set; }
            [StringLength(50)]
            public string HTTToan { get; set; }
            [StringLength(14)]
            public string MSTDVNUNLHDon { get; set; }
            [StringLength(400)]
            public string TDVNUNLHDon { get; set; }
            [StringLength(400)]
            public string DCDVNUNLHDon { get; set; }
            /// <summary>
            /// Because MSTTCGP has an initializer, it is written even when the caller never sets
            /// it, unlike the other strings in this class.
            /// </summary>
            [StringLength(14)]
            public string MSTTCGP { get; set; } = "0000000000";

            /// <summary>
            /// TTHDLQuan is not created by the constructor. It is left out of the XML unless a
            /// caller assigns one.
            /// </summary>
            public TTHDLQuan TTHDLQuan { get; set; }
            public List<TTin> TTKhac { get; set; }

            public TTChung()
            {
                TTKhac = new List<TTin>();
            }
        }

        public class TTHDLQuan
        {
            [StringLength(1)]
            [Required]
            public string TCHDon { get; set; }
            [StringLength(1)]
            [Required]
            public string LHDCLQuan { get; set; }
            [StringLength(11)]
            public string KHMSHDCLQuan { get; set; }
            [StringLength(8)]
            public string KHHDCLQuan { get; set; }
            [StringLength(8)]
            public string SHDCLQuan { get; set; }
            /// <summary>
            /// NLHDCLQuan is non-nullable, so whenever TTHDLQuan is present this element is
            /// written, as DateTime.MinValue if unset.
            /// </summary>
            public DateTime NLHDCLQuan { get; set; }
            [StringLength(255)]
            public string GChu { get; set; }
        }

        public class NDHDon
        {
            public NDHDon()
            {
                NBan = new NBan();
                NMua = new NMua();
                DSHHDVu = new DSHHDVu();
                TToan = new TToan();
            }

            public NBan NBan { get; set; }
            public NMua NMua { get; set; }
            public DSHHDVu DSHHDVu { get; set; }
            public TToan TToan { get; set; }
        }

        public class NBan
        {
            public string Ten { get; set; }
            public string MST { get; set; }
            public string DChi { get; set; }
            public string SDThoai { get; set; }
            public string DCTDTu { get; set; }
            public string STKNHang { get; set; }
            public string TNHang { get; set; }
            public string Fax { get; set; }
            public string Website { get; set; }
            public List<TTin> TTKhac { get; set; }

            public NBan()
            {
                TTKhac = new List<TTin>();
            }
        }

        public class NMua
        {
            public string Ten { get; set; }
            public string MST { get; set; }
            public string DChi { get; set; }
            public string MKHang { get; set; }
            public string SDThoai { get; set; }
            public string DCTDTu { get; set; }
            public string HVTNMHang { get; set; }
            public string STKNHang { get; set; }
            public string TNHang { get; set; }
            public List<TTin> TTKhac { get; set; }

            public NMua()
            {
                TTKhac = new List<TTin>();
            }
        }

        public class DSHHDVu
        {
            public DSHHDVu()
            {
                ListHHDVu = new List<HHDVu>();
            }

            /// <summary>
            /// Without an XmlElement attribute the list gets its own wrapper, so the XML nests as
            /// DSHHDVu, then ListHHDVu, then one HHDVu per row.
            /// </summary>
            public List<HHDVu> ListHHDVu { get; set; }
        }

        public class HHDVu
        {
            public HHDVu()
            {
                TTKhac = new List<TTin>();
            }

            /// <summary>
            /// Quantities, prices and amounts are strings, so any number formatting is left to the
            /// caller. MHHDVu, TLCKhau and STCKhau start null and are left out until set.
            /// </summary>
            public String TChat { get; set; }
            public string STT { get; set; }
            [StringLength(50)]
            public string MHHDVu { get; set; }
            [StringLength(500)]
            [Required]
            public string THHDVu { get; set; }

            public string DVTinh { get; set; }
            public string SLuong { get; set; }
            public string DGia { get; set; }
            public string TLCKhau { get; set; }
            public string STCKhau { get; set; }
            public string ThTien { get; set; }
            public string TSuat { get; set; }
            public List<TTin> TTKhac { get; set; }
        }

        public class TToan
        {
            public TToan()
            {
                THTTLTSuat = new THTTLTSuat();
                DSLPhi = new DSLPhi();
                TTKhac = new List<TTin>();
            }

            /// <summary>
            /// All totals are strings. THTTLTSuat, DSLPhi and TTKhac are created up front, so they
            /// appear as elements even when they are empty.
            /// </summary>
            public THTTLTSuat THTTLTSuat { get; set; }
            public string TgTCThue { get; set; }
            public string TgTThue { get; set; }
            public DSLPhi DSLPhi { get; set; }
            public string TTCKTMai { get; set; }
            public string TgTTTBSo { get; set; }
            public string TgTTTBChu { get; set; }
            public List<TTin> TTKhac { get; set; }
        }

        public class THTTLTSuat
        {
            public THTTLTSuat()
            {
                LTSuat = new List<LTSuat>();
            }

            /// <summary>
            /// The property has the same name as its item type, so the XML nests as THTTLTSuat,
            /// then LTSuat, then one LTSuat per rate.
            /// </summary>
            public List<LTSuat> LTSuat { get; set; }
        }

        public class LTSuat
        {
            public string TSuat { get; set; }
            public string ThTien { get; set; }
            public string TThue { get; set; }
        }

        public class LPhi
        {
            public string TLPhi { get; set; }
            public string TPhi { get; set; }
        }

        public class DSLPhi
        {
            public DSLPhi()
            {
                // DSLPhi holds a single LPhi, not a list. Its strings start null, so a new DSLPhi
                // writes an LPhi element with no children.
                LPhi = new LPhi();
            }
            public LPhi LPhi { get; set; }
        }

        /// <summary>
        /// All four slots are typed object and start null, so a new HDon writes DSCKS as an empty
        /// element.
        /// </summary>
        public class DSCKS
        {
            public object NBan { get; set; }
            public object NMua { get; set; }
            public object CQT { get; set; }
            public object CCKSKhac { get; set; }
        }

        public class EVTARONode
        {
            public EVTARONode()
            {
                // TTInHoaDon is created here so callers can set NguoiIn, HDChuyenDoi and NgayCD
                // directly.
                TTInHoaDon = new TTInHoaDon();
            }

            public TTInHoaDon TTInHoaDon { get; set; }
        }

        public class TTInHoaDon
        {
            public string NguoiIn { get; set; }
            /// <summary>
            /// HDChuyenDoi and NgayCD are value types, so both are always written once an
            /// EVTARONode is attached.
            /// </summary>
            public bool HDChuyenDoi { get; set; }
            public DateTime NgayCD { get; set; }
        }

    }
}
