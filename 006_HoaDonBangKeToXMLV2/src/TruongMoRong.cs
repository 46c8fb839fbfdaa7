namespace HoaDonBangKeToXML_V2
{
    /// <summary>
    /// An active extension field of DCAUHINH_MORONG: its column name and its caption.
    /// </summary>
    public class TruongMoRong
    {
        public string TenTruong { get; set; }
        public string MoTa { get; set; }
    }
}
