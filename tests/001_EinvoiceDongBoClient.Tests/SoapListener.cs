using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Linq;
using TestSupport;

namespace EinvoiceDongBoClient.Tests
{
    /// <summary>
    /// A loopback HTTP listener standing for the sync web service: it keeps every SOAP call it gets
    /// and answers each with the SOAP body that the test's responder gives for the called operation.
    /// </summary>
    internal sealed class SoapListener : IDisposable
    {
        public static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        public static readonly XNamespace Inv = "http://vendor.example/inv/";

        private readonly HttpListener listener = new HttpListener();
        public readonly List<XDocument> Requests = new List<XDocument>();
        public readonly string Url;

        public SoapListener(Func<XElement, string> responder)
        {
            Url = "http://127.0.0.1:" + Loopback.FreePort() + "/DongBoService.asmx";
            listener.Prefixes.Add(Url.Replace("DongBoService.asmx", ""));
            listener.Start();
            Task.Run(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext ctx;
                    try { ctx = listener.GetContext(); } catch (Exception) { return; }
                    XDocument request;
                    using (var reader = new StreamReader(ctx.Request.InputStream))
                        request = XDocument.Parse(reader.ReadToEnd());
                    lock (Requests) Requests.Add(request);
                    var body = responder(Call(request));
                    var bytes = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" + body + "</soap:Body></soap:Envelope>");
                    ctx.Response.ContentType = "text/xml; charset=utf-8";
                    ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                    ctx.Response.Close();
                }
            });
        }

        /// <summary>The operation element of a request's SOAP body.</summary>
        public static XElement Call(XDocument request)
        {
            return request.Root.Element(Soap + "Body").Elements().Single();
        }

        /// <summary>A response of the named operation whose result holds the given members.</summary>
        public static string Response(string operation, string members)
        {
            return "<" + operation + "Response xmlns=\"http://vendor.example/inv/\"><" + operation + "Result>" + members + "</" + operation + "Result></" + operation + "Response>";
        }

        public void Dispose()
        {
            listener.Close();
        }
    }
}
