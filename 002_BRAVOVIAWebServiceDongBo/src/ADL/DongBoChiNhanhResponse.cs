/*
 * Serializable response that adds a status string and a MsgError to the shared clsResponseBase
 * fields.
 */
namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;
    [Serializable]
    public class DongBoChiNhanhResponse : clsResponseBase
    {
        #region Properties
        public string TrangThai { get; set; }
        public MsgError MsgError { get; set; }
        #endregion
    }
}
