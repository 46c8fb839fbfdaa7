/*
 * SOAP header holding a user name and password; IsValid checks both, trimmed, against
 * Common.UserName and Common.Password.
 */
using System;
using System.Web;
using System.Xml.Serialization;
using System.Web.Services;
using System.Web.Services.Protocols;

namespace HoaDonBangKeToXML_V2
{
    public class Authentication : SoapHeader  
    {  

         //Properties  
         public string userName { get; set; }  
         public string password { get; set; }  

         //Methods  
         public bool IsValid()  
         {  
             // Both must match; a null header field throws here because ToString is called on it.
             return this.userName.ToString().Trim() == Common.UserName.Trim() && this.password.ToString().Trim() == Common.Password.Trim();
         }  
     }  
}
