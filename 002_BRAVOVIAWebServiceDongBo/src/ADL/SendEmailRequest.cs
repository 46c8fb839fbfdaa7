/*
 * Holds an e-mail to send: recipient address and body, plus the tax code, branch, version and
 * transaction fields inherited from clsRequestBase.
 */
namespace BRAVOVIA.WebServiceDongBo.ADL
{
    using System;

    /// <summary>
    /// An e-mail to send.
    /// </summary>
    [Serializable]
    public class SendEmailRequest : clsRequestBase
    {
        #region Properties
        public string EmailNguoiNhan { get; set; }
        public string NoiDung { get; set; }
        #endregion
    }
}
