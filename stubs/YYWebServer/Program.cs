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
using System.Text.RegularExpressions;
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
        private const string Failure = "1";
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
            HttpListenerRequest req = ctx.Request;
            // RawUrl, not Url: Mono's Url turns an escaped '#' in a file name into a fragment.
            string path = req.RawUrl.Split('?')[0];
            string note = "";
            try
            {
                if (req.HttpMethod == "POST" && path.Equals("/YYWebService.asmx", StringComparison.OrdinalIgnoreCase))
                    note = Soap(ctx);
                else if (req.HttpMethod == "GET" && path.StartsWith("/update/"))
                    note = ServeFile(ctx, UpdateFolder(LoadData()), path.Substring("/update/".Length));
                else if (req.HttpMethod == "GET" && path.StartsWith("/files/"))
                    note = ServeFile(ctx, Path.Combine(Path.GetDirectoryName(dataPath), "files"), path.Substring("/files/".Length));
                else
                    note = Send(ctx, 404, "text/plain; charset=utf-8", Utf8.GetBytes("未找到"));
            }
            catch (Exception ex)
            {
                note = "error " + ex.Message;
                try { Send(ctx, 500, "text/plain; charset=utf-8", Utf8.GetBytes("服务端错误：" + ex.Message)); } catch { }
            }
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") + " " + req.HttpMethod + " " + path + " " + note);
        }

        // One SOAP 1.1 document/literal wrapped call: the method is the body's first element (or
        // the SOAPAction header); the reply is a string holding an XML document.
        private static string Soap(HttpListenerContext ctx)
        {
            var doc = new XmlDocument { XmlResolver = null };
            doc.Load(ctx.Request.InputStream);
            var nsm = new XmlNamespaceManager(doc.NameTable);
            nsm.AddNamespace("soap", SoapNs);
            XmlElement call = doc.SelectSingleNode("/soap:Envelope/soap:Body/*", nsm) as XmlElement;
            string method = call != null ? call.LocalName
                : (ctx.Request.Headers["SOAPAction"] ?? "").Trim('"').Split('/').Last();
            string reply;
            switch (method)
            {
                case "login":
                    XmlElement p = call == null ? null : call.ChildNodes.OfType<XmlElement>().FirstOrDefault(e => e.LocalName == "machineCode");
                    reply = Login(p == null ? "" : p.InnerText);
                    break;
                case "FetchNotice":
                    reply = FetchNotice();
                    break;
                case "getBbcb":
                    reply = GetBbcb();
                    break;
                default:
                    Fault(ctx, "soap:Client", "未知的方法：" + method);
                    return "fault " + method;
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
            return method + " -> " + reply;
        }

        private static string Login(string code)
        {
            XDocument data;
            try { data = LoadData(); } catch (Exception ex) { return DataError(ex); }
            string key = Regex.Replace(code, "\\s", "");
            XElement t = data.Root.Elements("terminal").FirstOrDefault(e => Regex.Replace(Attr(e, "code"), "\\s", "") == key);
            if (t == null)
                return Reply(Failure, "本机机器码未登记，请联系管理员登记后再试。机器码：" + code);
            return Reply(Success, "",
                new XElement("s296", Attr(t, "valid")),
                new XElement("s340", Attr(t, "validMsg")),
                new XElement("s388", Attr(t, "messageServer")),
                new XElement("s434", Attr(t, "dispatcherServer")),
                new XElement("s482", Attr(t, "queue")),
                new XElement("s530", Attr(t, "qrContent")),
                new XElement("s576", ""));
        }

        private static string FetchNotice()
        {
            XDocument data;
            try { data = LoadData(); } catch (Exception ex) { return DataError(ex); }
            XElement n = data.Root.Element("notice");
            return Reply(Success, "",
                new XElement("s624", Attr(n, "version")),
                new XElement("s660", Attr(n, "manualOnly") == "1" ? Success : "0"),
                new XElement("s704"), new XElement("s746"), new XElement("s792"),
                new XElement("s828"), new XElement("s874"), new XElement("s920"));
        }

        private static string GetBbcb()
        {
            XDocument data;
            try { data = LoadData(); } catch (Exception ex) { return DataError(ex); }
            string version = Attr(data.Root.Element("notice"), "version");
            string folder = UpdateFolder(data);
            string[] files = Directory.Exists(folder) ? Directory.GetFiles(folder) : new string[0];
            Array.Sort(files, StringComparer.Ordinal);
            var list = new XElement("s966", files.Select(f => new XElement("i",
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

        private static string DataError(Exception ex)
        {
            return Reply(Failure, "服务端数据文件读取失败：" + ex.Message);
        }

        private static XDocument LoadData()
        {
            return XDocument.Load(dataPath);
        }

        private static string Attr(XElement e, string name)
        {
            XAttribute a = e == null ? null : e.Attribute(name);
            return a == null ? "" : a.Value;
        }

        private static string UpdateFolder(XDocument data)
        {
            string folder = Attr(data.Root.Element("update"), "folder");
            return Path.Combine(Path.GetDirectoryName(dataPath), folder == "" ? "update" : folder);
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

        // Serves one plain file name from the folder; anything with a path part is refused.
        private static string ServeFile(HttpListenerContext ctx, string folder, string escapedName)
        {
            string name = Uri.UnescapeDataString(escapedName);
            string full = Path.Combine(folder, name);
            if (name.Length == 0 || name == "." || name == ".." || name.IndexOfAny(new[] { '/', '\\' }) >= 0
                || name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 || !File.Exists(full))
                return Send(ctx, 404, "text/plain; charset=utf-8", Utf8.GetBytes("文件不存在：" + name));
            string type = name.EndsWith(".html", StringComparison.OrdinalIgnoreCase) || name.EndsWith(".htm", StringComparison.OrdinalIgnoreCase)
                ? "text/html; charset=utf-8" : "application/octet-stream";
            return Send(ctx, 200, type, File.ReadAllBytes(full)) + " " + name;
        }

        private static void Fault(HttpListenerContext ctx, string code, string text)
        {
            var env = new XElement(XName.Get("Envelope", SoapNs), new XAttribute(XNamespace.Xmlns + "soap", SoapNs),
                new XElement(XName.Get("Body", SoapNs), new XElement(XName.Get("Fault", SoapNs),
                    new XElement("faultcode", code), new XElement("faultstring", text))));
            Send(ctx, 500, "text/xml; charset=utf-8", Utf8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?>" + env.ToString(SaveOptions.DisableFormatting)));
        }

        private static string Send(HttpListenerContext ctx, int status, string type, byte[] body)
        {
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = type;
            ctx.Response.ContentLength64 = body.Length;
            ctx.Response.OutputStream.Write(body, 0, body.Length);
            ctx.Response.Close();
            return status.ToString();
        }
    }
}
