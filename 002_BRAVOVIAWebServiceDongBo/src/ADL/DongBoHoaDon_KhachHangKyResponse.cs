namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;

    /// <summary>
    /// The next buyer-signed invoice not yet pulled: its XML, or its PDF when IsPDF.
    /// </summary>
    [Serializable]
    public class DongBoHoaDon_KhachHangKyResponse : clsResponseBase
    {
        #region Properties
        public string GUID_DHOADON { get; set; }
        public string ContentHD { get; set; }
        public string DongBoReferenceId { get; set; }
        public int SoBG { get; set; }
        public bool IsPDF { get; set; }
        public MsgError MsgError { get; set; }
        #endregion
    }
}
