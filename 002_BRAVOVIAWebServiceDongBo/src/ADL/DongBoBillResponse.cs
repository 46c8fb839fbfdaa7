/*
 * Serializable response that adds a synchronization reference string and an optional MsgError to
 * the inherited clsResponseBase fields.
 */
namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;

    [Serializable]
    public class DongBoBillResponse : clsResponseBase
    {
        #region Properties

        public string DongBoBillReference { get; set; }
        public MsgError MsgError { get; set; }

        #endregion
    }
}
