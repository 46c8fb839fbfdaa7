namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;
    using System.Data;

    /// <summary>
    /// Report rows, or report template rows.
    /// </summary>
    [Serializable]
    public class DongBoBienBanRequest : clsRequestBase
    {
        #region Properties
        public DataSet BienBan { get; set; }
        #endregion
    }
}
