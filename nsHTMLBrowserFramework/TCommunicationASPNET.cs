/*
 * Talks to an ASP.NET server in two steps: a first client connects to the configured URL and asks
 * for a session id, then a second client connects to a URL with that id inserted as a path
 * segment, and every later request goes through that second client. InitServerConnection must run
 * before ExecuteXML, and DeinitServerConnection disconnects the session client before the base
 * client. Requests are wrapped in an XML envelope, either as one CDATA block or as URL-decoded
 * parameter lines, with optional extra text attached as a named UTF-16 data item. ExecuteXML
 * reports failures as UI state values, while connection setup logs its failures and rethrows them.
 */
namespace nsHTMLBrowserFramework
{
    using System;
    using System.IO;
    using System.Web;
    using System.Text;
    using System.Collections;
    using nsAWS.nsWebBrowser;
    using nsAWS.nsText.nsStringList;
    using nsXMLServer.nsClientFramework;
    using nsXMLServer.nsDebugger.nsTypes;
    using nsHTMLBrowserFramework.nsConfig;

    internal class TCommunicationASPNET : ICommunication
    {
        /// <summary>
        /// Item name under which FillRequest attaches the extra request text; RESPONSE_DATA_NAME is
        /// the matching item that THTMLBrowser reads back from a response.
        /// </summary>
        public const string REQUEST_DATA_NAME  = "RequestData";
        public const string RESPONSE_DATA_NAME = "ResponseData";

        private string _sSessionId = String.Empty;
        private string _sUrl = String.Empty;
        /// <summary>
        /// Session client, connected to the URL built by GetASPNET_Url; ExecuteXML sends all
        /// requests through it.
        /// </summary>
        private TXMLServerClient _xsClientASPNET;
        /// <summary>
        /// Base client, connected to the configured URL; besides fetching the session id it is the
        /// connected flag checked by InitServerConnection, DeinitServerConnection and ExecuteXML.
        /// </summary>
        private TXMLServerClient _xsClient;
        private TConfigData _uiCnf;
        private TLog _lLog;

        private string RequestASPNET_GetSessionId()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("<EVBEVIKWebRequestASPNET Version=\"1.0\"><GetSessionId/></EVBEVIKWebRequestASPNET>");
            return sb.ToString();
        }

        private string RequestASPNET_ProcessRequest(string ARequest)
        {
            StringBuilder sb = new StringBuilder();
            // Any "]]>" inside the request would close the CDATA section early, so it is split
            // across two sections: "a]]>b" becomes "a]]]]><![CDATA[>b", which a parser reads back
            // as "a]]" followed by ">b".
            sb.Append("<EVBEVIKWebRequestASPNET Version=\"1.0\"><ProcessRequest><![CDATA[" + ARequest.Replace("]]>", "]]]]><![CDATA[>") + "]]></ProcessRequest></EVBEVIKWebRequestASPNET>");
            return sb.ToString();
        }

        /// <summary>
        /// Decodes each parameter with the given encoding, so "x=a%26b" becomes "x=a&amp;b". A null
        /// array yields null, and a null encoding returns the array undecoded.
        /// </summary>
        private string[] UrlDecodeParams(string[] AParams, Encoding AEncoding)
        {
            ArrayList alRes;

            if (AParams == null) {
                return null;
            }
            if (AEncoding == null) {
                return AParams;
            }
            alRes = new ArrayList();
            foreach (string sParam in AParams) {
                alRes.Add(HttpUtility.UrlDecode(sParam, AEncoding));
            }
            return (string[])alRes.ToArray(typeof(string));
        }

        private void FillRequest(TXSRequestV3 AXSRequest, Encoding AEncoding, 
                                 bool AStreamDaten, string ARequest, string ARequestData)
        {
            string[]     sRequests;
            StreamWriter swData;

            // Null request or data are treated as empty strings, so the envelope and the split
            // below never see null.
            if (ARequest == null) {
                ARequest = String.Empty;
            }
            if (ARequestData == null) {
                ARequestData = String.Empty;
            }
            if (AStreamDaten) {
                AXSRequest.SetRequest(RequestASPNET_ProcessRequest(ARequest));
            } else {
                // Without stream mode the request is broken at every '&' and line break, so
                // "a=1&b=2\nc=3" becomes three entries that are URL-decoded before being set.
                sRequests = ARequest.Split('&', '\n');
                sRequests = UrlDecodeParams(sRequests, AEncoding);
                AXSRequest.SetRequest(sRequests);
            }
            // Request data that is empty or only whitespace is not attached at all.
            if (ARequestData.Trim().Length > 0) {
                // The text is written as UTF-16 into a memory stream and flushed so the bytes are
                // present before the stream is handed over; closing the writer afterwards also
                // closes that stream.
                swData = new StreamWriter(new MemoryStream(), Encoding.Unicode);
                try {
                    swData.Write(ARequestData);
                    swData.Flush();
                    AXSRequest.AddRequestData(REQUEST_DATA_NAME, (swData.BaseStream as MemoryStream));
                } finally {
                    swData.Close();
                }
            }
        }

        /// <summary>
        /// Inserts the session id in parentheses before the last path segment of the configured
        /// URL: "srv/app/x.aspx" with id "abc" gives "srv/app/(abc)/x.aspx". A URL without any "/"
        /// yields an empty string.
        /// </summary>
        private string GetASPNET_Url()
        {
            int sLstPos = _sUrl.LastIndexOf("/");
            if (sLstPos == -1) {
                return String.Empty;
            }
            string sBegin = _sUrl.Substring(0, sLstPos);
            string sRest  = _sUrl.Substring(sLstPos + 1);
            return sBegin + "/(" + _sSessionId + ")/" + sRest;
        }

        public TCommunicationASPNET(TConfigData AConfig, TLog ALog)
        {
            _uiCnf = AConfig;
            _lLog  = ALog;
        }

        public String SessionId
        {
            get { return _sSessionId; }
        }

        /// <summary>
        /// Needs the base client connected and _sUrl set, so it is only reached from
        /// InitServerConnection. The whole body of the default response entry becomes the session
        /// id, and the result is whether the session client could connect to the URL built from it.
        /// </summary>
        private bool InitServerConnectionInternal(string AUser, string APwd)
        {
            TXSRequestV3  xsRequest;
            TXSResponse   xsResponse;
            StreamReader  sReader = null;
            Encoding      sEnc;

            xsRequest = _xsClient.GetEmptyXSRequestV3();
            try {
                xsRequest.SetRequest(RequestASPNET_GetSessionId());
                xsResponse = xsRequest.ProcessRequest();
                try {
                    // Rewinds the entry data so reading starts at byte 0 wherever the stream was
                    // left.
                    xsResponse.DefaultResponse.EntryData.Seek(0, SeekOrigin.Begin);
                    // The body is decoded with the encoding the response declares, or as UTF-16
                    // when it declares none.
                    if (xsResponse.DefaultResponse.ContentEncoding == null) {
                        sEnc = Encoding.Unicode;
                    } else {
                        sEnc = Encoding.GetEncoding(xsResponse.DefaultResponse.ContentEncoding);
                    }
                    sReader = new StreamReader(xsResponse.DefaultResponse.EntryData, sEnc);
                    _sSessionId = sReader.ReadToEnd();
                    _xsClientASPNET = new TXMLServerClient();
                    return _xsClientASPNET.Connect(GetASPNET_Url());
                } finally {
                    xsResponse.Close();
                }
            }
            finally {
                xsRequest.Close();
            }
        }

        /// <summary>
        /// Does nothing if a base client already exists, so repeated calls keep the first
        /// connection.
        /// </summary>
        public void InitServerConnection(TStatusThread AStatusThread, string AUser, string APwd)
        {
            if (_xsClient != null) {
                return;
            }
            try {
                TXSDebuggerInternal.SetThreadState("XS\\THREAD\\EVBEVIKCommunicationXS\\*", "InitServerConnection.Start");

                _xsClient = new TXMLServerClient();
                _xsClient.Timeout = _uiCnf.ConnectionServerRequestTimeout;
                _sUrl = _uiCnf.ConnectionServerUrl;
                if (!_xsClient.Connect(_sUrl)) {
                    _xsClient = null;
                    throw new Exception("Connect zum ASPNET-Server [" + _sUrl + "] ist fehlgeschlagen");
                }
                AStatusThread.UpdateStatus(140, 70);

                TXSDebuggerInternal.SetThreadState("XS\\THREAD\\EVBEVIKCommunicationXS\\*", "InitServerConnection.Login");

                // On a failed session step the base client is disconnected here; the exception
                // thrown next lands in the catch below, which finds _xsClient already null and
                // only logs and rethrows.
                if (!InitServerConnectionInternal(AUser, APwd)) {
                    _xsClient.Disconnect();
                    _xsClient = null;
                    throw new Exception("Login an ASPNET-Server [" + _sUrl + "] ist fehlgeschlagen");
                }
                TXSDebuggerInternal.SetThreadState("XS\\THREAD\\EVBEVIKCommunicationXS\\*", "InitServerConnection.End");
            }
            catch (System.Exception ex)
            {
                // Any failure, including the two thrown above, leaves _xsClient null so a later
                // call starts from scratch; the error is logged with the URL and rethrown to the
                // caller.
                if (_xsClient != null) {
                    _xsClient.Disconnect();
                    _xsClient = null;
                }
                _lLog.WriteEntry("Fehler [" + ex.ToString() + "] beim Connect zum Server [" + _sUrl + "]", TLogState.uilFailure);
                throw ex;
            }
        }

        public void DeinitServerConnection()
        {
            if (_xsClient == null) {
                return;
            }
            TXSDebuggerInternal.SetThreadState("XS\\THREAD\\EVBEVIKCommunicationXS\\*", "DeinitServerConnection.Start");
            try {
                // The session client is disconnected first; exceptions are logged, not rethrown,
                // and one raised before _xsClient is cleared leaves it set.
                if (_xsClientASPNET != null) {
                    _xsClientASPNET.Disconnect();
                    _xsClientASPNET = null;
                }
                _xsClient.Disconnect();
                _xsClient = null;
            }
            catch (System.Exception ex)
            {
                _lLog.WriteEntry("Fehler [" + ex.ToString() + "] beim Disconnect von XMLServer [" + _sUrl + "]", TLogState.uilFailure);
            }
            TXSDebuggerInternal.SetThreadState("XS\\THREAD\\EVBEVIKCommunicationXS\\*", "DeinitServerConnection.End");
        }

        public THTMLBrowserUIState ExecuteXML(Encoding AEncoding, string ARequest, string ARequestData, 
                                              bool AStreamDaten, out TXSResponse AResponse, out bool AHTMLContentType)
        {
            TXSRequestV3 xsRequest;

            // Out values are set first so every return path, including the exception path, leaves
            // them defined.
            AHTMLContentType = false;
            AResponse = null;
            // Only the base client is tested here, although the request itself goes through the
            // session client.
            if (_xsClient == null) {
                _lLog.WriteEntry("Es ist keine  Server-Verbindung  vorhanden", TLogState.uilFailure);
                return THTMLBrowserUIState.uisConnectionFailure;
            }
            try {
                xsRequest = _xsClientASPNET.GetEmptyXSRequestV3();
                try {
                    FillRequest(xsRequest, AEncoding, AStreamDaten, ARequest, ARequestData);
                    AResponse = xsRequest.ProcessRequest();
                    // An empty body counts as no server response; the response is closed and not
                    // handed back.
                    if (AResponse.DefaultResponse.EntryData.Length <= 0) {
                        AResponse.Close();
                        AResponse = null;
                        return THTMLBrowserUIState.uisNoServerResponse;
                    }
                    // Case-insensitive substring test, so a content type of "text/html;
                    // charset=utf-8" sets the HTML flag.
                    if (AResponse.DefaultResponse.ContentType.ToUpper().IndexOf("HTML") > -1) {
                        AHTMLContentType = true;
                    }
                    return THTMLBrowserUIState.uisOkay;
                }
                finally {
                    xsRequest.Close();
                }
            }
            catch (System.Exception ex)
            {
                // Exceptions from building, sending or reading are not rethrown; the request is
                // logged, any partial response closed, and a connection failure reported.
                _lLog.WriteEntry("Fehler [" + ex.ToString() + "] beim verarbeiten eines Server-Request [" + ARequest + "]", TLogState.uilFailure);
            }
            if (AResponse != null) {
                AResponse.Close();
            }
            AResponse = null;
            return THTMLBrowserUIState.uisConnectionFailure;
        }

        /// <summary>
        /// Multipart form submissions are not supported over this connection; this overload always
        /// throws NotSupportedException.
        /// </summary>
        public THTMLBrowserUIState ExecuteXML(Encoding AEncoding, TFormFieldInfo[] AFieldInfo, 
                                              out TXSResponse AResponse, out bool AHTMLContentType)
        {
            throw new System.NotSupportedException("ASP-NET untersützt keine HTML-Formulare mit enctype=multipart/form-data");
        }
    }
}
