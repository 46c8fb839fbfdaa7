namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;

    [Serializable]
    public class SmsResponse : clsResponseBase
    {
        #region Properties

        /// <summary>
        /// Gateway status of the text message send.
        /// </summary>
        public string TrangThai { get; set; }
        #endregion
    }
}
