/*
 * Defines an invoice as a tree of nested classes: HDon holds the invoice data (DLHDon) and an
 * optional print-info node, DLHDon splits into the general header (TTChung) and the content
 * (NDHDon), and NDHDon holds seller, buyer, item list and tax totals. Single child objects are
 * created with their parent, so they can be filled in at once. Lists and EVTARONode start as null.
 */
using System;
using System.Collections.Generic;

namespace HoaDonBangKeToXML
{
    /// <summary>
    /// Invoice model of TT68 for the blank template (XMLSample_XmlTT78); element names come from the type
    /// and property names, the root name "HDon" is supplied when the serializer is built.
    /// </summary>
    public class XmlThongTu68
    {
        public class HDon
        {
            public DLHDon DLHDon { get; set; } = new DLHDon();
            /// <summary>
            /// EVTARONode is not created with HDon, unlike DLHDon, so the caller must assign it
            /// before setting TTInHoaDon.
            /// </summary>
            public EVTARONode EVTARONode { get; set; }
        }

        public class DLHDon
        {
            public TTChung TTChung { get; set; } = new TTChung();
            public NDHDon NDHDon { get; set; } = new NDHDon();
        }

        /// <summary>
        /// TTin is a generic name, data-type and value triple, the same shape as the TTin blocks
        /// built as strings elsewhere. It fills each TTKhac list.
        /// </summary>
        public class TTin
        {
            public string TTruong { get; set; }
            public string KDLieu { get; set; }
            public string DLieu { get; set; }
        }

        public class TTChung
        {
            /// <summary>
            /// Every header field is a string, so values such as TGia and TDLap must be formatted
            /// by the caller before assignment.
            /// </summary>
            public string PBan { get; set; }
            public string THDon { get; set; }
            public string KHMSHDon { get; set; }
            public string KHHDon { get; set; }
            public string SHDon { get; set; }
            public string TDLap { get; set; }
            public string DVTTe { get; set; }
            public string TGia { get; set; }
            /// <summary>
            /// No list property in this model is initialized, so each one must be created before
            /// items are added.
            /// </summary>
            public List<TTin> TTKhac { get; set; }
        }

        public class NDHDon
        {
            public NBan NBan { get; set; } = new NBan();
            public NMua NMua { get; set; } = new NMua();
            public DSHHDVu DSHHDVu { get; set; } = new DSHHDVu();
            public TToan TToan { get; set; } = new TToan();
        }

        public class NBan
        {
            public string Ten { get; set; }
            public string MST { get; set; }
            public string DChi { get; set; }
            public string SDThoai { get; set; }
            public string STKNHang { get; set; }
            public string TNHang { get; set; }
            public string Fax { get; set; }
            public List<TTin> TTKhac { get; set; }
        }

        public class NMua
        {
            public string Ten { get; set; }
            public string MST { get; set; }
            public string DChi { get; set; }
            public List<TTin> TTKhac { get; set; }
        }

        public class DSHHDVu
        {
            /// <summary>
            /// Adding the first item to ListHHDVu requires creating the list, or a
            /// NullReferenceException is thrown.
            /// </summary>
            public List<HHDVu> ListHHDVu { get; set; }
        }

        public class HHDVu
        {
            public string TChat { get; set; }
            public string STT { get; set; }
            public string Ten { get; set; }
            public string DVTinh { get; set; }
            public string SLuong { get; set; }
            public string DGia { get; set; }
            public string ThTien { get; set; }
            public string TSuat { get; set; }
        }

        public class TToan
        {
            public THTTLTSuat THTTLTSuat { get; set; } = new THTTLTSuat();
        }

        public class THTTLTSuat
        {
            public List<LTSuat> ListLTSuat { get; set; }
        }

        public class LTSuat
        {
            public string TSuat { get; set; }
            public string ThTien { get; set; }
            public string TThue { get; set; }
        }

        public class EVTARONode
        {
            public TTInHoaDon TTInHoaDon { get; set; } = new TTInHoaDon();
        }

        public class TTInHoaDon
        {
            public string NguoiIn { get; set; }
            /// <summary>
            /// HDChuyenDoi and NgayCD cannot be null, so they hold false and DateTime.MinValue
            /// unless set.
            /// </summary>
            public bool HDChuyenDoi { get; set; }
            public DateTime NgayCD { get; set; }
        }
    }
}
