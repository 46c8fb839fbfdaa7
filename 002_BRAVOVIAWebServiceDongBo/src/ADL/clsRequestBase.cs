namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;

    /// <summary>
    /// Fields every request to the service carries.
    /// </summary>
    [Serializable]
    public class clsRequestBase
    {
        #region Properties
        public string MaSoThue { get; set; }
        public string MaChiNhanh { get; set; }
        public string DBVersion { get; set; }
        public string TransactionId { get; set; }
        #endregion
    }
}
