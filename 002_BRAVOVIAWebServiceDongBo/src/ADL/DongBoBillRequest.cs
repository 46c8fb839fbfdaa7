namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;
    using System.Data;

    /// <summary>
    /// A bill with its goods lines.
    /// </summary>
    [Serializable]
    public class DongBoBillRequest : clsRequestBase
    {
        #region Properties
        public DataSet DataHoaDon { get; set; }
        public DataSet DataHangHoa { get; set; }
        #endregion
    }
}
