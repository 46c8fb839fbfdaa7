/*
 * Serializable response that adds a reference id string and a MsgError on top of clsResponseBase.
 */
namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;

    [Serializable]
    public class DongBoHoaDonResponse : clsResponseBase
    {
        #region Properties

        public string DongBoReferenceId { get; set; }
        public MsgError MsgError { get; set; }
        #endregion
    }
}
