// Stand-in for the TVAN intermediary service: a SOAP 1.1 endpoint on 127.0.0.1 (HttpListener) with the
// operations DangKyTaiKhoan, SendMessage and RequestMessage and the EnvelopeAuthorize header. A sent
// message (LZ4 of its XML) is read and its replies are computed by TvanReplies; RequestMessage returns
// the replies that are ready as LZ4 of <TDiepTraVe>, or "not ready yet" (MsgCode 3) before that.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security;
using System.Text;
using System.Threading;
using System.Xml;
using K4os.Compression.LZ4;

namespace TvanStandIn
{
    public sealed class TvanServer : IDisposable
    {
        private const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
        private const string ServiceNs = "http://tempuri.org/";

        private readonly HttpListener listener = new HttpListener();
        private readonly TimeSpan delay;
        private readonly Dictionary<string, SentMessage> messages = new Dictionary<string, SentMessage>();
        private readonly Thread thread;

        public string Url { get; }

        public TvanServer(int port, TimeSpan replyDelay)
        {
            delay = replyDelay;
            Url = "http://127.0.0.1:" + port + "/";
            listener.Prefixes.Add(Url);
            listener.Start();
            thread = new Thread(Loop) { IsBackground = true };
            thread.Start();
        }

        private class SentMessage
        {
            public string UserName;
            public DateTime ReceivedAt;
            public List<TvanReplies.Reply> Replies;
        }

        private void Loop()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try { context = listener.GetContext(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Handle(context));
            }
        }

        private void Handle(HttpListenerContext context)
        {
            string response;
            int status = 200;
            try
            {
                XmlDocument request = new XmlDocument();
                using (StreamReader reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                    request.LoadXml(reader.ReadToEnd());
                XmlNamespaceManager ns = new XmlNamespaceManager(request.NameTable);
                ns.AddNamespace("soap", SoapNs);
                XmlElement operation = request.SelectSingleNode("/soap:Envelope/soap:Body/*", ns) as XmlElement;
                XmlNode header = request.SelectSingleNode("/soap:Envelope/soap:Header/*[local-name()='EnvelopeAuthorize']", ns);
                if (operation == null) throw new InvalidOperationException("No SOAP body");
                Result result;
                string authError = CheckAuthorize(header);
                if (authError != null) result = Result.Fail(2, authError);
                else if (operation.LocalName == "DangKyTaiKhoan") result = DangKyTaiKhoan(operation);
                else if (operation.LocalName == "SendMessage") result = SendMessage(operation, Text(header, "UserName"));
                else if (operation.LocalName == "RequestMessage") result = RequestMessage(Text(operation, "maThongDiep"), Text(header, "UserName"));
                else throw new InvalidOperationException("Unknown operation " + operation.LocalName);
                response = Envelope("<" + operation.LocalName + "Response xmlns=\"" + ServiceNs + "\"><" + operation.LocalName + "Result>"
                    + "<Success>" + (result.Success ? "true" : "false") + "</Success><MsgCode>" + result.MsgCode + "</MsgCode>"
                    + "<MsgText>" + SecurityElement.Escape(result.MsgText ?? "") + "</MsgText>"
                    + (result.TDiep != null ? "<TDiep>" + Convert.ToBase64String(result.TDiep) + "</TDiep>" : "")
                    + "</" + operation.LocalName + "Result></" + operation.LocalName + "Response>");
            }
            catch (Exception ex)
            {
                status = 500;
                response = Envelope("<soap:Fault><faultcode>soap:Client</faultcode><faultstring>" + SecurityElement.Escape(ex.Message) + "</faultstring></soap:Fault>");
            }
            byte[] bytes = Encoding.UTF8.GetBytes(response);
            context.Response.StatusCode = status;
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        private static string Envelope(string body)
        {
            return "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"" + SoapNs + "\"><soap:Body>" + body + "</soap:Body></soap:Envelope>";
        }

        private static string Text(XmlNode parent, string localName)
        {
            if (parent == null) return "";
            foreach (XmlNode child in parent.ChildNodes)
                if (child.LocalName == localName) return child.InnerText;
            return "";
        }

        private static XmlNode Child(XmlNode parent, string localName)
        {
            return parent?.ChildNodes.Cast<XmlNode>().FirstOrDefault(c => c.LocalName == localName);
        }

        /// <summary>Both the taxpayer's login and the software supplier's login must be sent.</summary>
        private static string CheckAuthorize(XmlNode header)
        {
            foreach (string name in new[] { "UserName", "Password", "UserNameNCC", "PasswordNCC", "AppSendCode" })
                if (string.IsNullOrEmpty(Text(header, name))) return "Thiếu thông tin xác thực: " + name;
            return null;
        }

        private static Result DangKyTaiKhoan(XmlNode operation)
        {
            XmlNode dto = Child(operation, "dto");
            string mst = Text(dto, "MaSoThue");
            if (!TvanReplies.MaSoThueHopLe(mst)) return Result.Fail(5, "Mã số thuế không hợp lệ: " + mst);
            if (string.IsNullOrEmpty(Text(dto, "TenNNT"))) return Result.Fail(4, "Thiếu tên người nộp thuế");
            return Result.Ok(null);
        }

        private Result SendMessage(XmlNode operation, string userName)
        {
            XmlNode envelope = Child(operation, "envelope");
            XmlNode info = Child(envelope, "Info");
            string code = Text(info, "MTDiep");
            if (info == null || string.IsNullOrEmpty(code)) return Result.Fail(4, "Thiếu thông tin thông điệp");
            string xml;
            try
            {
                xml = Encoding.UTF8.GetString(LZ4Pickler.Unpickle(Convert.FromBase64String(Text(envelope, "Data"))));
            }
            catch (Exception ex)
            {
                return Result.Fail(4, "Dữ liệu nén không hợp lệ: " + ex.Message);
            }
            TvanReplies.EnvelopeInfo envelopeInfo = new TvanReplies.EnvelopeInfo
            {
                MTDiep = code,
                MLTDiep = Text(info, "MLTDiep"),
                MST = Text(info, "MST"),
                MNGui = Text(info, "MNGui"),
                MNNhan = Text(info, "MNNhan"),
                SLuong = Text(info, "SLuong")
            };
            DateTime now = DateTime.Now;
            lock (messages)
            {
                if (messages.ContainsKey(code)) return Result.Fail(4, "Mã thông điệp đã tồn tại: " + code);
                List<TvanReplies.Reply> replies = TvanReplies.TinhPhanHoi(envelopeInfo, xml);
                messages[code] = new SentMessage { UserName = userName, ReceivedAt = now, Replies = replies };
                // The replies of a batch's children can also be asked for by each child's code.
                foreach (string childCode in replies.Select(r => r.MTDTChieu).Where(c => c != code).Distinct())
                    messages[childCode] = new SentMessage { UserName = userName, ReceivedAt = now, Replies = replies.Where(r => r.MTDTChieu == childCode).ToList() };
            }
            return Result.Ok(null);
        }

        private Result RequestMessage(string code, string userName)
        {
            SentMessage message;
            lock (messages)
            {
                if (!messages.TryGetValue(code, out message)) return Result.Fail(4, "Không tìm thấy thông điệp: " + code);
            }
            if (message.UserName != userName) return Result.Fail(5, "Thông điệp không thuộc tài khoản " + userName);
            // Stage n is ready n delays after the message came in; the newest replies are listed first.
            List<TvanReplies.Reply> ready = message.Replies.Where(r => message.ReceivedAt + TimeSpan.FromTicks(delay.Ticks * r.Stage) <= DateTime.Now)
                .OrderByDescending(r => r.Stage).ToList();
            if (ready.Count == 0) return Result.Fail(3, "Thông điệp chưa có phản hồi");
            StringBuilder list = new StringBuilder("<?xml version=\"1.0\" encoding=\"utf-8\"?><TDiepTraVe>");
            foreach (TvanReplies.Reply reply in ready)
            {
                list.Append("<ThongDiep><MLTDiep>" + reply.MLTDiep + "</MLTDiep><MNGui>" + SecurityElement.Escape(reply.MNGui) + "</MNGui>");
                list.Append("<MNNhan>" + SecurityElement.Escape(reply.MNNhan) + "</MNNhan><MTDiep>" + reply.MTDiep + "</MTDiep>");
                list.Append("<MTDTChieuDNToTVAN>" + SecurityElement.Escape(reply.MTDTChieu) + "</MTDTChieuDNToTVAN>");
                list.Append("<NgayNhan>" + (message.ReceivedAt + TimeSpan.FromTicks(delay.Ticks * reply.Stage)).ToString("yyyy-MM-ddTHH:mm:ss") + "</NgayNhan>");
                list.Append("<XmlData>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(reply.Xml)) + "</XmlData></ThongDiep>");
            }
            list.Append("</TDiepTraVe>");
            return Result.Ok(LZ4Pickler.Pickle(Encoding.UTF8.GetBytes(list.ToString())));
        }

        private class Result
        {
            public bool Success;
            public int MsgCode;
            public string MsgText;
            public byte[] TDiep;

            public static Result Ok(byte[] tDiep) { return new Result { Success = true, MsgCode = 1, MsgText = "", TDiep = tDiep }; }
            public static Result Fail(int code, string text) { return new Result { Success = false, MsgCode = code, MsgText = text }; }
        }

        public void Dispose()
        {
            listener.Close();
        }
    }
}
