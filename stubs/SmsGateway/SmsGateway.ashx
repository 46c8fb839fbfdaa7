<%@ WebHandler Language="C#" Class="SmsGateway" %>
// Stand-in for the SMS gateway that DongBoService.GuiSMS posts to (the address in DCONFIG_SMS),
// served by the web host (002_BRAVOVIAWebServiceDongBo/host/start). It takes the form post and
// answers in the Code and Desc headers from what it was sent: 0 for a message with a receiver and
// a text, 1 without a receiver, 2 without a text. Nothing is sent on.
using System.Web;

public class SmsGateway : IHttpHandler
{
    public bool IsReusable { get { return true; } }

    public void ProcessRequest(HttpContext context)
    {
        string receiver = context.Request.Form["receiver"];
        string sms = context.Request.Form["sms"];
        int code = 0;
        string desc;
        if (string.IsNullOrEmpty(receiver)) { code = 1; desc = "receiver is missing"; }
        else if (string.IsNullOrEmpty(sms)) { code = 2; desc = "sms is missing"; }
        else desc = string.Format("accepted {0} characters for {1} from {2}", sms.Length, receiver, context.Request.Form["brandname"]);
        context.Response.AppendHeader("Code", code.ToString());
        context.Response.AppendHeader("Desc", desc);
        context.Response.Write(desc);
    }
}
