namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;

    /// <summary>
    /// A text message for the SMS gateway configured for MaSoThue.
    /// </summary>
    [Serializable]
    public class SmsRequest : clsRequestBase
    {
        #region Properties
        public string SoDienThoaiNhan { get; set; }
        public string NoiDung { get; set; }
        #endregion
    }
}
