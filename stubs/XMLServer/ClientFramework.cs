// STAND-IN for the XMLServer client framework (nsXMLServer.nsClientFramework), which is not served
// here. It really talks HTTP: each request is POSTed to the URL the client connected to as an
// <XSRequest> document (action, login, session id, frames, request text or parameters, named data
// streams in base64), and the answer is an <XSResponse> document of named entries, each with its
// content type, encoding and data. The default entry has the empty name.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace nsXMLServer.nsClientFramework
{
    public class TXMLServerClient
    {
        /// <summary>Request timeout in milliseconds; 0 keeps the default.</summary>
        public int Timeout { get; set; }

        public Uri Url { get; private set; }

        /// <summary>Takes the server URL for the following requests; false when it is no http(s) URL.</summary>
        public bool Connect(string AUrl)
        {
            Uri url;
            if (!Uri.TryCreate(AUrl, UriKind.Absolute, out url) || !url.Scheme.StartsWith("http")) return false;
            Url = url;
            return true;
        }

        public void Disconnect()
        {
            Url = null;
        }

        public TXSRequestV3 GetEmptyXSRequestV3()
        {
            if (Url == null) throw new InvalidOperationException("TXMLServerClient is not connected");
            return new TXSRequestV3(this);
        }
    }

    public class TXSRequestV3
    {
        private readonly TXMLServerClient _client;
        private readonly XElement _request = new XElement("XSRequest", new XAttribute("Action", "Request"));

        internal TXSRequestV3(TXMLServerClient AClient)
        {
            _client = AClient;
        }

        private void SetParts(Guid ASessionId, string[] AFrames, string ARequest, string[] AParams)
        {
            if (ASessionId != Guid.Empty) _request.SetAttributeValue("SessionId", ASessionId.ToString());
            foreach (string frame in AFrames ?? new string[0]) _request.Add(new XElement("Frame", frame));
            if (ARequest != null) _request.Add(new XElement("Request", ARequest));
            foreach (string param in AParams ?? new string[0]) _request.Add(new XElement("Param", param));
        }

        /// <summary>Logs in: the server answers a new session id in the default entry.</summary>
        public void SetRequestActionCreate(string AUser, string APassword, string ARequest, string AFrame, string[] AParams)
        {
            _request.SetAttributeValue("Action", "Create");
            _request.SetAttributeValue("User", AUser);
            _request.SetAttributeValue("Password", APassword);
            SetParts(Guid.Empty, AFrame == null ? null : new[] { AFrame }, ARequest, AParams);
        }

        /// <summary>Logs the session out.</summary>
        public void SetRequestActionDestroy(Guid ASessionId, string ARequest, string AFrame, string[] AParams)
        {
            _request.SetAttributeValue("Action", "Destroy");
            SetParts(ASessionId, AFrame == null ? null : new[] { AFrame }, ARequest, AParams);
        }

        public void SetRequest(Guid ASessionId, string[] AFrames, string ARequest, string[] AParams)
        {
            SetParts(ASessionId, AFrames, ARequest, AParams);
        }

        /// <summary>A request made of form parameters (name=value).</summary>
        public void SetRequest(string[] AParams)
        {
            SetParts(Guid.Empty, null, null, AParams);
        }

        public void SetRequest(string ARequest)
        {
            SetParts(Guid.Empty, null, ARequest, null);
        }

        /// <summary>Adds a named data stream; its bytes are taken at once.</summary>
        public void AddRequestData(string AName, MemoryStream AData)
        {
            _request.Add(new XElement("Data", new XAttribute("Name", AName), Convert.ToBase64String(AData.ToArray())));
        }

        public TXSResponse ProcessRequest()
        {
            var http = (HttpWebRequest)WebRequest.Create(_client.Url);
            http.Method = "POST";
            http.ContentType = "text/xml; charset=utf-8";
            if (_client.Timeout > 0) http.Timeout = _client.Timeout;
            byte[] body = Encoding.UTF8.GetBytes(_request.ToString(SaveOptions.DisableFormatting));
            using (Stream s = http.GetRequestStream()) s.Write(body, 0, body.Length);
            using (var answer = (HttpWebResponse)http.GetResponse())
            using (Stream s = answer.GetResponseStream())
                return new TXSResponse(XElement.Load(s));
        }

        public void Close() { }
    }

    public class TXSResponse
    {
        private readonly Dictionary<string, TXSResponseEntry> _entries = new Dictionary<string, TXSResponseEntry>();

        internal TXSResponse(XElement AResponse)
        {
            foreach (XElement entry in AResponse.Elements("Entry"))
                _entries[(string)entry.Attribute("Name") ?? ""] = new TXSResponseEntry(
                    (string)entry.Attribute("ContentType"), (string)entry.Attribute("Encoding"),
                    new MemoryStream(Convert.FromBase64String(entry.Value)));
        }

        public TXSResponseEntry DefaultResponse => GetItem("");

        /// <summary>The entry of that name, or null.</summary>
        public TXSResponseEntry GetItem(string AName)
        {
            TXSResponseEntry entry;
            return _entries.TryGetValue(AName, out entry) ? entry : null;
        }

        public void Close()
        {
            foreach (TXSResponseEntry entry in _entries.Values) entry.EntryData.Close();
        }
    }

    public class TXSResponseEntry
    {
        internal TXSResponseEntry(string AContentType, string AContentEncoding, MemoryStream AData)
        {
            ContentType = AContentType ?? "";
            ContentEncoding = AContentEncoding;
            EntryData = AData;
        }

        public string ContentType { get; }

        /// <summary>The charset of the data, or null when the server named none.</summary>
        public string ContentEncoding { get; }

        public MemoryStream EntryData { get; }
    }
}

namespace nsXMLServer.nsDebugger.nsStartup
{
    /// <summary>STAND-IN for the XMLServer debugger start-up hook: no debugger is attached here.</summary>
    public class TXSDebuggerStartup
    {
        public void Init() { }
        public void Deinit() { }
    }
}

namespace nsXMLServer.nsDebugger.nsTypes
{
    /// <summary>STAND-IN for the debugger's thread-state hook: no debugger watches the states here.</summary>
    public static class TXSDebuggerInternal
    {
        public static void SetThreadState(string AThreadKey, string AState) { }
    }
}
