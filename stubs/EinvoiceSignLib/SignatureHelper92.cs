// Replacement for the outside library EinvoiceSignLib: signs a notice XML with an enveloped XML
// signature (RSA-SHA256) made with the caller's certificate.
using System;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Xml;

namespace EinvoiceSignLib
{
    public class SignatureHelper92
    {
        /// <summary>
        /// Signs the element whose Id is sIdKy. The Signature goes under the element named by
        /// sNodeChuKy (an XPath), or, when it is empty, under DSCKS/NNT of the root when that
        /// exists, else under the root. Returns the signed XML, or "" when it can't be signed.
        /// </summary>
        public static string Sign123_ThongBao(X509Certificate2 cert, XmlDocument doc, string sIdKy, string sNodeChuKy)
        {
            if (cert == null || !cert.HasPrivateKey || doc == null || doc.DocumentElement == null) return "";
            SignedXml signedXml = new SignedXml(doc);
            signedXml.SigningKey = cert.GetRSAPrivateKey();
            signedXml.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256";
            Reference reference = new Reference("#" + sIdKy);
            reference.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256";
            reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
            signedXml.AddReference(reference);
            KeyInfo keyInfo = new KeyInfo();
            keyInfo.AddClause(new KeyInfoX509Data(cert));
            signedXml.KeyInfo = keyInfo;
            signedXml.ComputeSignature();

            XmlNode parent = string.IsNullOrEmpty(sNodeChuKy) ? doc.DocumentElement.SelectSingleNode("DSCKS/NNT") : doc.SelectSingleNode(sNodeChuKy);
            if (parent == null) parent = doc.DocumentElement;
            parent.AppendChild(doc.ImportNode(signedXml.GetXml(), true));
            return doc.OuterXml;
        }
    }
}
