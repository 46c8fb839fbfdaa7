namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;
    using System.Data;

    /// <summary>
    /// Invoice rows (or template rows) with their file rows and attachment rows.
    /// </summary>
    [Serializable]
    public class DongBoHoaDonRequest : clsRequestBase
    {
        #region Properties
        public DataSet DataHoaDon { get; set; }
        public DataSet DataFile { get; set; }
        public DataSet DataCT { get; set; }
        #endregion
    }
}
