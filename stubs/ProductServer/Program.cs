// STAND-IN product server for the XMLServer client framework (stubs/XMLServer), listening on
// 127.0.0.1 only, at the port of its App.config. At its start it registers its sample products
// (data/products.xml) on this machine, with their server URL pointing at it, and the browser
// control key that the framework's version check reads. It logs users in from its own user list,
// logs them out, refuses requests outside a live session, and answers each request with an XML
// echo of what it received, plus the product's sample GAEB data as ResponseData for a GAEB...Out
// command.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;
using Microsoft.Win32;

namespace ProductServer
{
    internal class Product
    {
        public string Guid, Name, Type, Version, FrameMode, Path, Data;
    }

    internal static class Program
    {
        private const string ProductsKey = @"SOFTWARE\HTML.Browser.Framework\Products";
        private const string BrowserKey = @"CLSID\{8856F961-340A-11D0-A96B-00C04FD705A2}\InProcServer32";

        private static readonly string Home = AppDomain.CurrentDomain.BaseDirectory;
        private static readonly Dictionary<string, string> Users = new Dictionary<string, string>();
        private static readonly List<Product> Products = new List<Product>();
        /// <summary>Live sessions: session id to the product it belongs to.</summary>
        private static readonly Dictionary<string, Product> Sessions = new Dictionary<string, Product>();

        private static int Main()
        {
            int port = int.Parse(ConfigurationManager.AppSettings["Port"]);
            XElement data = XElement.Load(System.IO.Path.Combine(Home, "data", "products.xml"));
            foreach (XElement user in data.Elements("User")) Users[(string)user.Attribute("Name")] = (string)user.Attribute("Password");
            foreach (XElement p in data.Elements("Product"))
                Products.Add(new Product
                {
                    Guid = (string)p.Attribute("Guid"), Name = (string)p.Attribute("Name"), Type = (string)p.Attribute("Type"),
                    Version = (string)p.Attribute("Version"), FrameMode = (string)p.Attribute("FrameMode"),
                    Path = (string)p.Attribute("Path"), Data = (string)p.Attribute("Data")
                });
            string baseUrl = "http://127.0.0.1:" + port + "/";
            Register(baseUrl);

            var listener = new HttpListener();
            listener.Prefixes.Add(baseUrl);
            listener.Start();
            Console.WriteLine("Product server listening on " + baseUrl);
            while (true)
            {
                HttpListenerContext ctx = listener.GetContext();
                try { Answer(ctx); }
                catch (Exception ex) { Refuse(ctx, 500, ex.Message); }
            }
        }

        private static void Register(string baseUrl)
        {
            foreach (Product p in Products)
                using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ProductsKey + "\\" + p.Guid))
                {
                    key.SetValue("ProductName", p.Name);
                    key.SetValue("ProductType", p.Type);
                    key.SetValue("Version", p.Version);
                    key.SetValue("ConnectionFrameMode", p.FrameMode);
                    key.SetValue("ConnectionServerUrl", baseUrl + p.Path);
                    key.SetValue("ConnectionServerRequestTimeout", 30000, RegistryValueKind.DWord);
                    key.SetValue("ConnectionCommunicationLogging", 0, RegistryValueKind.DWord);
                    key.SetValue("ConnectionNoGoDownloadExtensions", ".exe;.bat");
                    using (RegistryKey ui = key.CreateSubKey("UserInterface")) ui.SetValue("Description", p.Type + " sample product");
                }
            using (RegistryKey browser = Registry.ClassesRoot.CreateSubKey(BrowserKey))
                browser.SetValue("", typeof(nsAWS.nsWebBrowser.TWebBrowserExt).Assembly.Location);
        }

        private static void Answer(HttpListenerContext ctx)
        {
            string path = ctx.Request.Url.AbsolutePath.Trim('/');
            string pathSession = null;
            int open = path.IndexOf("/(");
            if (open >= 0)
            {
                int close = path.IndexOf(")/", open);
                pathSession = path.Substring(open + 2, close - open - 2);
                path = path.Substring(0, open) + path.Substring(close + 1);
            }
            Product product = Products.FirstOrDefault(p => p.Path == path);
            if (product == null) { Refuse(ctx, 404, "unknown product path " + path); return; }

            XElement request = XElement.Load(ctx.Request.InputStream);
            string action = (string)request.Attribute("Action");
            string text = (string)request.Element("Request") ?? "";
            string[] parameters = request.Elements("Param").Select(e => e.Value).ToArray();
            string session = pathSession ?? (string)request.Attribute("SessionId")
                ?? parameters.Where(p => p.StartsWith("SESSIONID=")).Select(p => p.Substring(10)).FirstOrDefault();

            if (action == "Create")
            {
                string password;
                if (!Users.TryGetValue((string)request.Attribute("User") ?? "", out password) || password != (string)request.Attribute("Password"))
                {
                    Refuse(ctx, 403, "Login refused");
                    return;
                }
                Send(ctx, Entry("", "text/plain", NewSession(product)));
                return;
            }
            if (product.FrameMode == "ASPNETFrameMode" && pathSession == null && text.Contains("<GetSessionId/>"))
            {
                Send(ctx, Entry("", "text/plain", NewSession(product)));
                return;
            }
            Product owner;
            lock (Sessions)
            {
                if (session == null || !Sessions.TryGetValue(session, out owner) || owner != product)
                {
                    Refuse(ctx, 403, "No live session");
                    return;
                }
                if (action == "Destroy") Sessions.Remove(session);
            }
            if (action == "Destroy") { Send(ctx, Entry("", "text/plain", "OK")); return; }

            // A request in the ASP.NET frame mode carries the product's request as CDATA.
            XElement requestXml = text.TrimStart().StartsWith("<") ? XElement.Parse(text) : null;
            XCData wrapped = requestXml?.DescendantNodes().OfType<XCData>().FirstOrDefault();
            if (wrapped != null) requestXml = XElement.Parse(wrapped.Value);
            XElement command = requestXml?.Elements().FirstOrDefault();
            string commandName = command == null ? "" : command.Name.LocalName;
            XElement requestData = request.Elements("Data").FirstOrDefault(d => (string)d.Attribute("Name") == "RequestData");
            var answer = new XElement("Response",
                new XAttribute("Product", product.Name), new XAttribute("Session", session), new XAttribute("Command", commandName),
                parameters.Select(p => new XElement("Param", p)),
                requestData == null ? null : new XElement("RequestData", Encoding.Unicode.GetString(Convert.FromBase64String(requestData.Value)).TrimStart('\uFEFF')));
            var entries = new List<XElement> { Entry("", "text/xml", answer.ToString()) };
            if (commandName.EndsWith("GAEBOutCommand"))
                entries.Add(Entry("ResponseData", "text/xml", File.ReadAllText(System.IO.Path.Combine(Home, "data", product.Data))));
            Send(ctx, entries.ToArray());
        }

        private static string NewSession(Product product)
        {
            string id = System.Guid.NewGuid().ToString();
            lock (Sessions) Sessions[id] = product;
            return id;
        }

        private static XElement Entry(string name, string contentType, string text)
        {
            return new XElement("Entry", new XAttribute("Name", name), new XAttribute("ContentType", contentType),
                new XAttribute("Encoding", "utf-8"), Convert.ToBase64String(Encoding.UTF8.GetBytes(text)));
        }

        private static void Send(HttpListenerContext ctx, params XElement[] entries)
        {
            byte[] body = Encoding.UTF8.GetBytes(new XElement("XSResponse", entries).ToString());
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.OutputStream.Write(body, 0, body.Length);
            ctx.Response.Close();
        }

        private static void Refuse(HttpListenerContext ctx, int status, string message)
        {
            ctx.Response.StatusCode = status;
            byte[] body = Encoding.UTF8.GetBytes(message);
            ctx.Response.OutputStream.Write(body, 0, body.Length);
            ctx.Response.Close();
        }
    }
}
