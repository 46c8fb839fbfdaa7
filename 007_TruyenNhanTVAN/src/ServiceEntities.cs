//------------------------------------------------------------------------------
// Web reference ServiceEntities: SOAP 1.1 client of the TVAN intermediary service
// (DangKyTaiKhoan, SendMessage, RequestMessage, with the EnvelopeAuthorize header),
// written in the form of a generated proxy.
//------------------------------------------------------------------------------
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace ServiceEntities
{
    [WebServiceBinding(Name = "ServiceSoap", Namespace = "http://tempuri.org/")]
    public partial class Service : SoapHttpClientProtocol
    {
        /// <summary>
        /// The SoapHeader attributes below name this field. Whatever it holds at call time is
        /// serialized as the EnvelopeAuthorize header, so assign it before calling any method.
        /// </summary>
        public EnvelopeAuthorize EnvelopeAuthorizeValue;

        /// <summary>
        /// Only the endpoint is set here; the namespace and the SOAP actions come from the
        /// attributes.
        /// </summary>
        public Service(string url)
        {
            this.Url = url;
        }

        /// <summary>
        /// Uses wrapped, literal style: the request body is a DangKyTaiKhoan element in the
        /// tempuri.org namespace, with dto as its only child.
        /// </summary>
        [SoapHeader("EnvelopeAuthorizeValue")]
        [SoapDocumentMethod("http://tempuri.org/DangKyTaiKhoan", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public MsgResult DangKyTaiKhoan(SDoanhNghiepKhoiTaoDto dto)
        {
            // Invoke serializes the arguments in order and returns the response parts. The first
            // part is the result, cast to MsgResult.
            object[] results = this.Invoke("DangKyTaiKhoan", new object[] { dto });
            return (MsgResult)results[0];
        }

        [SoapHeader("EnvelopeAuthorizeValue")]
        [SoapDocumentMethod("http://tempuri.org/SendMessage", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public MsgResult SendMessage(Envelope envelope)
        {
            // The envelope's Info fields and its base64 Data both travel in the request body.
            object[] results = this.Invoke("SendMessage", new object[] { envelope });
            return (MsgResult)results[0];
        }

        [SoapHeader("EnvelopeAuthorizeValue")]
        [SoapDocumentMethod("http://tempuri.org/RequestMessage", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public MsgResult RequestMessage(string maThongDiep)
        {
            // Only the message code string is sent, wrapped in a RequestMessage element.
            object[] results = this.Invoke("RequestMessage", new object[] { maThongDiep });
            return (MsgResult)results[0];
        }
    }

    [XmlType(Namespace = "http://tempuri.org/")]
    [XmlRoot(Namespace = "http://tempuri.org/", IsNullable = false)]
    public partial class EnvelopeAuthorize : SoapHeader
    {
        /// <summary>
        /// The header carries two credential pairs, UserName/Password and UserNameNCC/PasswordNCC,
        /// plus AppSendCode. Each is written as a plain string element.
        /// </summary>
        public string UserName { get; set; }
        public string Password { get; set; }
        public string UserNameNCC { get; set; }
        public string PasswordNCC { get; set; }
        public string AppSendCode { get; set; }
    }

    [XmlType(Namespace = "http://tempuri.org/")]
    public partial class Envelope
    {
        public EnvelopeInfo Info { get; set; }
        /// <summary>
        /// DataType base64Binary makes XmlSerializer write the bytes as base64 text and decode them
        /// the same way on reading.
        /// </summary>
        [XmlElement(DataType = "base64Binary")]
        public byte[] Data { get; set; }
    }

    [XmlType(Namespace = "http://tempuri.org/")]
    public partial class EnvelopeInfo
    {
        public string PBan { get; set; }
        public string MNGui { get; set; }
        public string MNNhan { get; set; }
        /// <summary>
        /// MLTDiep takes the numeric message type code, for example 400 for
        /// EnumLoaiThongDiep.BangDuLieuTongHop.
        /// </summary>
        public int MLTDiep { get; set; }
        public string MTDiep { get; set; }
        public string MTDTChieu { get; set; }
        public string MST { get; set; }
        /// <summary>
        /// Being an int, SLuong is always serialized, as 0 when it is never set.
        /// </summary>
        public int SLuong { get; set; }
    }

    [XmlType(Namespace = "http://tempuri.org/")]
    public partial class MsgResult
    {
        public bool Success { get; set; }
        public int MsgCode { get; set; }
        public string MsgText { get; set; }
        /// <summary>
        /// TDiep is decoded from base64 into bytes. It stays null when the response has no TDiep
        /// element.
        /// </summary>
        [XmlElement(DataType = "base64Binary")]
        public byte[] TDiep { get; set; }
    }

    [XmlType(Namespace = "http://tempuri.org/")]
    public partial class SDoanhNghiepKhoiTaoDto
    {
        public string MaSoThue { get; set; }
        public string TenNNT { get; set; }
        public string Email { get; set; }
        public string DienThoaiLienHe { get; set; }
        /// <summary>
        /// Being an int, IsDBDoanhNghiep is sent as 0 unless it is set.
        /// </summary>
        public int IsDBDoanhNghiep { get; set; }
    }
}
