/*
 * Invoice record with no behavior; NGAY_HOA_DON is a DateTime that cannot be null, so an unset
 * date reads as DateTime.MinValue.
 */
using System;

namespace TruyenNhanTVAN
{
    public class clsThongTinHoaDon
    {
        public decimal DHOADONID { get; set; }
        public string MAU_SO { get; set; }
        public string KY_HIEU { get; set; }
        public string SO_HOA_DON { get; set; }
        public DateTime NGAY_HOA_DON { get; set; }
        public string THONG_BAO { get; set; }
    }
}
