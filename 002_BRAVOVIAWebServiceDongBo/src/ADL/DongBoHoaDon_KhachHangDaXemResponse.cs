namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;

    /// <summary>
    /// The next invoice the buyer viewed that is not yet pulled.
    /// </summary>
    [Serializable]
    public class DongBoHoaDon_KhachHangDaXemResponse : clsResponseBase
    {
        #region Properties
        public string GUID_DHOADON { get; set; }
        public string ContentHD { get; set; }
        public string DongBoReferenceId { get; set; }
        public int SoBG { get; set; }
        public bool IsPDF { get; set; }
        public int IS_VIEW_CLIENT { get; set; }
        public MsgError MsgError { get; set; }
        #endregion
    }
}
