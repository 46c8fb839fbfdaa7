namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;

    /// <summary>
    /// Fields every answer of the service carries; TransactionStatus is 1 on success.
    /// </summary>
    [Serializable]
    public class clsResponseBase
    {
        #region Properties
        public string MaSoThue { get; set; }
        public string MaChiNhanh { get; set; }
        public string DBVersion { get; set; }
        public string TransactionId { get; set; }
        public int TransactionStatus { get; set; }
        public MsgError Msg { get; set; }
        #endregion
    }
}
