/*
 * Message data shapes with no behavior. clsThongTinThongDiep describes one message with its codes,
 * MST, count, size, type, XML body and a decimal ID. clsDanhSachThongDiepNhan wraps
 * clsDanhSachThongDiepTraVe, whose ThongDiep list holds clsThongDiepNhan items carrying codes,
 * type, a receive date, XML and an STT number. The lists start null until assigned.
 */
using System;
using System.Collections.Generic;

namespace TruyenNhanTVAN
{
    public class clsThongTinThongDiep
    {
        public string MTDiep { get; set; }
        public string MTDTChieu { get; set; }
        public string MST { get; set; }
        public int SLuong { get; set; }
        public decimal DungLuong { get; set; }
        public string MNGui { get; set; }
        public string MNNhan { get; set; }
        public int MLTDiep { get; set; }
        public string NoiDungXML { get; set; }
        public decimal IDNghiepVu { get; set; }
    }
    public class clsDanhSachThongDiepNhan
    {
        public clsDanhSachThongDiepTraVe TDiepTraVe { get; set; }
    }
    public class clsDanhSachThongDiepTraVe
    {
        public List<clsThongDiepNhan> ThongDiep { get; set; }
    }
    public class clsThongDiepNhan
    {
        public string MTDiep { get; set; }
        public string MTDTChieu { get; set; }
        public string MNGui { get; set; }
        public string MNNhan { get; set; }
        public int MLTDiep { get; set; }
        public DateTime NgayNhan { get; set; }
        public string XmlData { get; set; }
        public int STT { get; set; }
    }
}
