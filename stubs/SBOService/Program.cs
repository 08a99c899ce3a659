// STAND-IN of the online SOAP service SBOService, listening on 127.0.0.1 only, at the port of its
// App.config. BeginSession checks user and password against its catalogue's user list (a wrong one
// gets a SOAP fault with the message, and no session), InitializeGui, HomeGui gives the URL of its
// GUI page for the session, EndSession ends the session. The GUI page lists the catalogue's groups
// as links; following one adds that group to the session's choice, which GetData returns with the
// catalogue's name and version.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace SBOServiceStandIn
{
    internal static class Program
    {
        private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        private static readonly XNamespace Ns = "http://weltetro.de/SBOService/V1";
        private static XElement _catalogue;
        private static string _baseUrl;
        /// <summary>Live sessions: session id to the ids of the groups chosen on the GUI page.</summary>
        private static readonly Dictionary<string, List<string>> Sessions = new Dictionary<string, List<string>>();

        private static void Main()
        {
            _catalogue = XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "catalogue.xml"));
            _baseUrl = "http://127.0.0.1:" + ConfigurationManager.AppSettings["Port"] + "/";
            var listener = new HttpListener();
            listener.Prefixes.Add(_baseUrl);
            listener.Start();
            Console.WriteLine("SBOService stand-in listening on " + _baseUrl + "SBOService.asmx");
            while (true)
            {
                HttpListenerContext ctx = listener.GetContext();
                try
                {
                    if (ctx.Request.HttpMethod == "POST") Soap11(ctx);
                    else Gui(ctx);
                }
                catch (Exception ex) { Send(ctx, 500, "text/plain", ex.Message); }
            }
        }

        private static void Soap11(HttpListenerContext ctx)
        {
            XElement call = XElement.Load(ctx.Request.InputStream).Element(Soap + "Body").Elements().First();
            string method = call.Name.LocalName;
            Func<string, string> arg = name => (string)call.Element(Ns + name);
            XElement result;
            if (method == "BeginSession")
            {
                bool known = _catalogue.Elements("User").Any(u => (string)u.Attribute("Name") == arg("login") && (string)u.Attribute("Password") == arg("password"));
                if (!known) { Fault(ctx, "Anmeldung fehlgeschlagen: Benutzer oder Passwort ist falsch."); return; }
                string id = Guid.NewGuid().ToString();
                lock (Sessions) Sessions[id] = new List<string>();
                result = new XElement(Ns + "Result", new XElement(Ns + "Session", new XElement(Ns + "Id", id)));
            }
            else
            {
                List<string> chosen;
                lock (Sessions)
                    if (!Sessions.TryGetValue(arg("sessionId") ?? "", out chosen)) { Fault(ctx, "Die Sitzung ist nicht gültig."); return; }
                result = new XElement(Ns + "Result");
                if (method == "HomeGui") result.Add(new XElement(Ns + "GuiUrl", _baseUrl + "gui/" + arg("sessionId")));
                else if (method == "EndSession") { lock (Sessions) Sessions.Remove(arg("sessionId")); result = null; }
                else if (method == "GetData")
                    lock (Sessions)
                        result.Add(new XElement(Ns + "Groups", Groups().Where(g => chosen.Contains(GroupId(g)))),
                            new XElement(Ns + "CatalogName", (string)_catalogue.Attribute("Name")),
                            new XElement(Ns + "CatalogVersionYear", (string)_catalogue.Attribute("VersionYear")),
                            new XElement(Ns + "CatalogVersionMonth", (string)_catalogue.Attribute("VersionMonth")));
                else if (method != "InitializeGui") { Fault(ctx, "Unbekannte Methode " + method); return; }
            }
            if (result != null) result.Name = Ns + (method + "Result");
            Send(ctx, 200, "text/xml; charset=utf-8", Envelope(new XElement(Ns + (method + "Response"), result)));
        }

        private static IEnumerable<XElement> Groups() => _catalogue.Elements(Ns + "SBOGroup");

        private static string GroupId(XElement group) => (string)group.Element(Ns + "Id");

        /// <summary>GET /gui/{session}[/choose/{group id}]: the group list, after adding a chosen group.</summary>
        private static void Gui(HttpListenerContext ctx)
        {
            string[] parts = ctx.Request.Url.AbsolutePath.Trim('/').Split('/');
            List<string> chosen;
            lock (Sessions)
            {
                if (parts.Length < 2 || parts[0] != "gui" || !Sessions.TryGetValue(parts[1], out chosen)) { Send(ctx, 404, "text/plain", "Keine Sitzung"); return; }
                if (parts.Length == 4 && parts[2] == "choose" && !chosen.Contains(parts[3])) chosen.Add(parts[3]);
            }
            var html = new StringBuilder("<html><head><title>" + WebUtility.HtmlEncode((string)_catalogue.Attribute("Name")) + "</title></head><body><h1>Leistungsbereiche</h1><ul>");
            foreach (XElement g in Groups())
                html.Append("<li><a href=\"/gui/" + parts[1] + "/choose/" + GroupId(g) + "\">" + WebUtility.HtmlEncode((string)g.Element(Ns + "BriefDescription")) + "</a></li>");
            html.Append("</ul><p>Gewählt: " + chosen.Count + "</p></body></html>");
            Send(ctx, 200, "text/html; charset=utf-8", html.ToString());
        }

        private static string Envelope(XElement content) =>
            "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap),
                new XAttribute(XNamespace.Xmlns + "xsi", "http://www.w3.org/2001/XMLSchema-instance"), new XElement(Soap + "Body", content));

        private static void Fault(HttpListenerContext ctx, string message)
        {
            Send(ctx, 500, "text/xml; charset=utf-8", Envelope(new XElement(Soap + "Fault",
                new XElement("faultcode", "soap:Client"), new XElement("faultstring", message))));
        }

        private static void Send(HttpListenerContext ctx, int status, string contentType, string text)
        {
            byte[] body = Encoding.UTF8.GetBytes(text);
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = contentType;
            ctx.Response.OutputStream.Write(body, 0, body.Length);
            ctx.Response.Close();
        }
    }
}
