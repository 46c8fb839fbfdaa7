/*
 * Serializable response that adds only a status string to clsResponseBase.
 */
namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;
    
    [Serializable]
    public class EmailResponse : clsResponseBase
    {
        #region Properties

        public string TrangThai { get; set; }

        #endregion
    }
}
