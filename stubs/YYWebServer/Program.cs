// Stand-in for the business web service YYWebService, for running and testing the program here.
// A small HTTP server on 127.0.0.1 that answers the program's SOAP calls (login, FetchNotice,
// getBbcb) from a data file the user edits (re-read on every request), and serves the update files.
// Reply elements are named s<id> after the XPath tokens of the hidden-string stand-in; the success
// code is the token ".//s98".
// Usage: mono YYWebServer.exe [port=8085] [data file=data.xml beside the exe]
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Linq;

namespace YYWebServer
{
    internal static class Program
    {
        private const string Tns = "http://tempuri.org/";
        private const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
        private const string Success = ".//s98";
        private static readonly Encoding Utf8 = new UTF8Encoding(false);
        private static int port = 8085;
        private static string dataPath;

        private static int Main(string[] args)
        {
            if (args.Length > 0) port = int.Parse(args[0]);
            dataPath = Path.GetFullPath(args.Length > 1 ? args[1]
                : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.xml"));
            Console.OutputEncoding = Utf8;
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine("YYWebServer stand-in on http://127.0.0.1:" + port + "/YYWebService.asmx, data file " + dataPath);
            while (true)
            {
                HttpListenerContext ctx = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Handle(ctx));
            }
        }

        private static void Handle(HttpListenerContext ctx)
        {
            // RawUrl, not Url: Mono's Url turns an escaped '#' in a file name into a fragment.
            string path = ctx.Request.RawUrl.Split('?')[0];
            try
            {
                if (ctx.Request.HttpMethod == "POST")
                    Soap(ctx);
                else if (path.StartsWith("/update/"))
                    ServeUpdate(ctx, Uri.UnescapeDataString(path.Substring("/update/".Length)));
                else
                    Send(ctx, 404, "text/plain", new byte[0]);
            }
            catch (Exception)
            {
                // Answered 500; a client already gone must not end the server, as an exception on
                // a pool thread would.
                try { Send(ctx, 500, "text/plain", new byte[0]); } catch (Exception) { }
            }
        }

        // One SOAP 1.1 document/literal wrapped call: the method is the body's first element; the
        // reply is a string holding an XML document.
        private static void Soap(HttpListenerContext ctx)
        {
            var doc = new XmlDocument();
            doc.Load(ctx.Request.InputStream);
            XmlElement call = (XmlElement)doc.DocumentElement["Body", SoapNs].FirstChild;
            string method = call.LocalName;
            string reply;
            // The program calls only login, FetchNotice and getBbcb; a data file that does not load
            // gives a failure reply with the reason.
            try
            {
                XDocument data = XDocument.Load(dataPath);
                reply = method == "login" ? Login(data, call["machineCode", Tns].InnerText)
                    : method == "FetchNotice" ? FetchNotice(data) : GetBbcb(data);
            }
            catch (Exception ex)
            {
                reply = Reply("1", "服务端数据文件读取失败：" + ex.Message);
            }
            var sb = new StringBuilder();
            using (XmlWriter w = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                w.WriteStartElement("soap", "Envelope", SoapNs);
                w.WriteAttributeString("xmlns", "xsi", null, "http://www.w3.org/2001/XMLSchema-instance");
                w.WriteAttributeString("xmlns", "xsd", null, "http://www.w3.org/2001/XMLSchema");
                w.WriteStartElement("soap", "Body", SoapNs);
                w.WriteStartElement(method + "Response", Tns);
                w.WriteElementString(method + "Result", Tns, reply);
                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteEndElement();
            }
            Send(ctx, 200, "text/xml; charset=utf-8", Utf8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?>" + sb));
        }

        private static string Login(XDocument data, string code)
        {
            XElement t = data.Root.Elements("terminal").FirstOrDefault(e => Attr(e, "code") == code);
            if (t == null)
                return Reply("1", "本机机器码未登记，请联系管理员登记后再试。机器码：" + code);
            return Reply(Success, "",
                new XElement("s296", Attr(t, "valid")),
                new XElement("s340", Attr(t, "validMsg")),
                new XElement("s388", Attr(t, "messageServer")),
                new XElement("s434", Attr(t, "dispatcherServer")),
                new XElement("s482", Attr(t, "queue")),
                new XElement("s530", Attr(t, "qrContent")),
                new XElement("s576", ""));
        }

        private static string FetchNotice(XDocument data)
        {
            XElement n = data.Root.Element("notice");
            return Reply(Success, "",
                new XElement("s624", Attr(n, "version")),
                new XElement("s660", Attr(n, "manualOnly") == "1" ? Success : "0"),
                new XElement("s704"), new XElement("s746"), new XElement("s792"),
                new XElement("s828"), new XElement("s874"), new XElement("s920"));
        }

        private static string GetBbcb(XDocument data)
        {
            string version = Attr(data.Root.Element("notice"), "version");
            string folder = UpdateFolder(data);
            string[] files = Directory.Exists(folder) ? Directory.GetFiles(folder) : new string[0];
            var list = new XElement("s966", files.OrderBy(f => f, StringComparer.Ordinal).Select(f => new XElement("i",
                new XElement("s998", "http://127.0.0.1:" + port + "/update/" + EscapeName(Path.GetFileName(f))),
                new XElement("s1006", version),
                new XElement("s1020"), new XElement("s1036"), new XElement("s1044"))));
            return Reply(Success, "", list);
        }

        private static string Reply(string code, string msg, params XElement[] rest)
        {
            var r = new XElement("r", new XElement("s0", code), new XElement("s50", msg), rest);
            return r.ToString(SaveOptions.DisableFormatting);
        }

        private static string Attr(XElement e, string name)
        {
            return (string)e.Attribute(name) ?? "";
        }

        private static string UpdateFolder(XDocument data)
        {
            return Path.Combine(Path.GetDirectoryName(dataPath), Attr(data.Root.Element("update"), "folder"));
        }

        // Escapes ASCII characters that are not plain URL characters (space, '#', '@', '%', ...);
        // other letters, Chinese included, stay as they are, since the updater names the
        // downloaded file after the URL's last part.
        private static string EscapeName(string name)
        {
            var sb = new StringBuilder();
            foreach (char c in name)
            {
                if (c > 127 || char.IsLetterOrDigit(c) || "-._~".IndexOf(c) >= 0) sb.Append(c);
                else sb.Append(Uri.EscapeDataString(c.ToString()));
            }
            return sb.ToString();
        }

        // Serves one file of the update folder by name.
        private static void ServeUpdate(HttpListenerContext ctx, string name)
        {
            string full = Path.Combine(UpdateFolder(XDocument.Load(dataPath)), name);
            if (File.Exists(full))
                Send(ctx, 200, "application/octet-stream", File.ReadAllBytes(full));
            else
                Send(ctx, 404, "text/plain", new byte[0]);
        }

        private static void Send(HttpListenerContext ctx, int status, string type, byte[] body)
        {
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = type;
            ctx.Response.ContentLength64 = body.Length;
            ctx.Response.OutputStream.Write(body, 0, body.Length);
            ctx.Response.Close();
        }
    }
}
