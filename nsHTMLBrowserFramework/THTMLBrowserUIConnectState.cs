/*
 * Connects to an XML server, logs in for a session and sends browser requests to it, turning each
 * outcome into a THTMLBrowserUIState. InitServerConnection must run first: it gathers client
 * details, connects, and tries up to three logins for a session Guid. Until then ExecuteXML
 * returns uisConnectionFailure. Each ExecuteXML call builds a TXSRequestV3, either from a query
 * string plus optional body or from form fields and uploaded files, then processes it and hands
 * the open response back. DeinitServerConnection ends the session and disconnects. The client
 * reference doubles as the "connected" flag, and the client details go into every frame sent.
 */
using System.Collections;
using System.Text;
using System.Threading;
using System;

using nsHTMLBrowserFramework.nsConfig;
using nsAWS.nsWebBrowser;
using nsXMLServer.nsClientFramework;
using nsXMLServer.nsDebugger.nsTypes;
using System.IO;
using System.Security.Principal;
using System.Security;
using System.Net;

namespace nsHTMLBrowserFramework
{
  public delegate void THTMLBrowserUIOnState(Object ASender, int AMessageId, String AMessage);

  internal enum TLogState { uilInfo, uilWarning, uilFailure }

  /// <summary>
  /// ExecuteXML in this class returns only the first four values.
  /// </summary>
  public enum THTMLBrowserUIState { uisOkay, uisNoServerResponse, uisConnectionFailure, uisProcessFailure, uisBrowserOpenFailure }

  internal interface ICommunication
  {
    void InitServerConnection(TStatusThread AStatusThread, String AUser, String APwd);
    void DeinitServerConnection();
    THTMLBrowserUIState ExecuteXML(Encoding AEncoding, String ARequest, String ARequestData, Boolean AStreamDaten, out TXSResponse AResponse, out Boolean AHTMLContentType);
    THTMLBrowserUIState ExecuteXML(Encoding AEncoding, TFormFieldInfo[] AFieldInfo, out TXSResponse AResponse, out Boolean AHTMLContentType);

    String SessionId { get; }
  }

  /// <summary>
  /// Every call to one instance runs on the same client and session, and none of it is locked.
  /// </summary>
  internal class TCommunicationXS2 : ICommunication
  {
    /// <summary>
    /// Guid.Empty until a login succeeds. It is sent with streamed requests and with the destroy
    /// action.
    /// </summary>
    private Guid _gSessionId = Guid.Empty;
    private String _sUrl = String.Empty;
    /// <summary>
    /// Non-null only between a successful connect and login and a successful
    /// DeinitServerConnection. ExecuteXML treats null as "no connection".
    /// </summary>
    private TXMLServerClient _xsClient = null;
    private nsConfig.TConfigData _uiCnf;
    private TLog _lLog;
    /// <summary>
    /// These three are set by LoadClientInfo and copied into every frame from
    /// CreateHTMLBrowserFrameworkFrame, so frames built before it runs carry empty values.
    /// </summary>
    private String _sClientIP = String.Empty;
    private String _sClientName = String.Empty;
    private String _sClientUserName = String.Empty;

    public TCommunicationXS2(nsConfig.TConfigData AConfig, TLog ALog)
    {
      _uiCnf = AConfig;
      _lLog = ALog;
    }

    /// <summary>
    /// Combines the config version with the stored client details and serializes them. Both flags
    /// are passed to ToXml unchanged.
    /// </summary>
    private String CreateHTMLBrowserFrameworkFrame(Boolean AILoadSessionId, Boolean AIData)
    {
      THtmlBrowserFrameworkInfo lInfo = new THtmlBrowserFrameworkInfo()
      {
        FrameworkConfigVersion = _uiCnf.Version,
        ClientIP = _sClientIP,
        ClientName = _sClientName,
        ClientUserName = _sClientUserName
      };

      THtmlBrowserFrameworkFrame lFrame = new THtmlBrowserFrameworkFrame(lInfo);
      return lFrame.ToXml(AILoadSessionId, AIData);
    }

    /// <summary>
    /// Returns null for null input and the untouched array when no encoding is given. Otherwise
    /// each entry is decoded, so "a=b%20c" becomes "a=b c". The caller splits on '&amp;' first, so
    /// an encoded %26 stays inside its own pair.
    /// </summary>
    private String[] UrlDecodeParams(String[] AParams, Encoding AEncoding)
    {
      if (AParams == null)
      {
        return null;
      }

      if (AEncoding == null)
      {
        return AParams;
      }

      ArrayList lRData = new ArrayList();
      foreach (String lParam in AParams)
      {
        lRData.Add(System.Web.HttpUtility.UrlDecode(lParam, AEncoding));
      }

      return (String[])lRData.ToArray(typeof(String));
    }

    /// <summary>
    /// Null request and data are treated as empty strings. Streamed requests pass the whole request
    /// string with the session id and a frame. The frame's data flag is true only if non-blank data
    /// follows. Otherwise "x=1&amp;y=2" becomes the pairs "x=1" and "y=2", URL-decoded, with no
    /// session id passed here.
    /// </summary>
    private void FillRequest(TXSRequestV3 AXSRequest, Encoding AEncoding, Boolean AStreamDaten, String ARequest, String ARequestData)
    {
      if (ARequest == null)
      {
        ARequest = String.Empty;
      }

      if (ARequestData == null)
      {
        ARequestData = String.Empty;
      }

      if (AStreamDaten)
      {
        Boolean lIData = ARequestData.Trim().Length > 0;
        string[] lParams = { CreateHTMLBrowserFrameworkFrame(false, lIData) };
        AXSRequest.SetRequest(_gSessionId, lParams, ARequest, null);
      }
      else
      {
        String[] lPaarRequest = ARequest.Split('&');
        lPaarRequest = UrlDecodeParams(lPaarRequest, AEncoding);
        AXSRequest.SetRequest(lPaarRequest);
      }

      // Whitespace-only data is not attached. Other data is written as UTF-16 into a memory stream
      // under the name "RequestData".
      if (ARequestData.Trim().Length > 0)
      {
        StreamWriter lSwRequest = new StreamWriter(new MemoryStream(), Encoding.Unicode);
        try
        {
          lSwRequest.Write(ARequestData);
          lSwRequest.Flush();
          AXSRequest.AddRequestData("RequestData", lSwRequest.BaseStream as MemoryStream);
        }
        finally
        {
          lSwRequest.Close();
        }
      }
    }

    /// <summary>
    /// Copies the file whose path is in Value into memory in 1024-byte chunks, rewinds the copy and
    /// attaches it under the field name. Any failure is only logged, so the request still goes out
    /// without this file.
    /// </summary>
    private void AddFileRequestData(TXSRequestV3 AXSRequest, TFormFieldInfo AFileInfo)
    {
      try
      {
        MemoryStream lMS = new MemoryStream();
        try
        {
          FileStream lFS = File.OpenRead(AFileInfo.Value);
          try
          {
            byte[] lBuffer = new byte[1024];
            while (true)
            {
              Int32 lReadSize = lFS.Read(lBuffer, 0, 1024);
              if (lReadSize == 0)
              {
                break;
              }

              lMS.Write(lBuffer, 0, lReadSize);
            }
          }
          finally
          {
            lFS.Close();
          }

          lMS.Seek(0, SeekOrigin.Begin);
          AXSRequest.AddRequestData(AFileInfo.Name, lMS);
        }
        finally
        {
          lMS.Close();
        }
      }
      catch (Exception lException)
      {
        _lLog.WriteEntry("Datei [" + AFileInfo.Name + "] konnte nicht zum Request hinzugefügt werden.[" + lException.ToString() + "]", TLogState.uilFailure);
      }
    }

    /// <summary>
    /// Non-file fields become "name=value" pairs, decoded like a query string. File fields are
    /// added afterwards as separate request data. A null field array yields an empty request.
    /// </summary>
    private void FillRequest(TXSRequestV3 AXSRequest, Encoding AEncoding, TFormFieldInfo[] AFieldInfo)
    {
      ArrayList lArrayList = new ArrayList();
      if (AFieldInfo != null)
      {
        foreach (TFormFieldInfo lFieldInfo in AFieldInfo)
        {
          if (!lFieldInfo.IsFile)
          {
            lArrayList.Add(lFieldInfo.Name + "=" + lFieldInfo.Value);
          }
        }
      }

      String[] lPaarRequest = UrlDecodeParams((String[])lArrayList.ToArray(typeof(String)), AEncoding);
      AXSRequest.SetRequest(lPaarRequest);
      
      if (AFieldInfo != null)
      {
        foreach (TFormFieldInfo lFieldInfo in AFieldInfo)
        {
          if (lFieldInfo.IsFile)
          {
            AddFileRequestData(AXSRequest, lFieldInfo);
          }
        }
      }
    }

    /// <summary>
    /// Sends a create action with the credentials and a frame whose load-session flag is set. The
    /// response body is then read as text, using the response's content encoding or UTF-16 when
    /// none is given, and parsed as a Guid. Any exception, including a body that is not a Guid, is
    /// logged and turns into Guid.Empty, which the caller counts as a failed attempt.
    /// </summary>
    private Guid Login(TStatusThread AStatusThread, String AUser, String APwd)
    {
      try
      {
        TXSRequestV3 lXSRequest = _xsClient.GetEmptyXSRequestV3();
        try
        {
          lXSRequest.SetRequestActionCreate(AUser, APwd, null, CreateHTMLBrowserFrameworkFrame(true, false), null);
          TXSResponse lResponse = lXSRequest.ProcessRequest();
          try
          {
            AStatusThread.UpdateStatus(150, 80);

            lResponse.DefaultResponse.EntryData.Seek(0, SeekOrigin.Begin);
            Encoding lEncoding;
            if (lResponse.DefaultResponse.ContentEncoding == null)
            {
              lEncoding = Encoding.Unicode;
            }
            else
            {
              lEncoding = Encoding.GetEncoding(lResponse.DefaultResponse.ContentEncoding);
            }

            StreamReader lSrReponse = new StreamReader(lResponse.DefaultResponse.EntryData, lEncoding);
            return new Guid(lSrReponse.ReadToEnd());
          }
          finally
          {
            lResponse.Close();
          }
        }
        finally
        {
          lXSRequest.Close();
        }
      }
      catch (Exception lEx)
      {
        _lLog.WriteEntry("Fehler [" + lEx.ToString() + "] beim Login an XMLServer [" + _sUrl + "]", TLogState.uilFailure);
      }

      return Guid.Empty;
    }

    /// <summary>
    /// Reads the host name, every address it resolves to joined with ", ", and the current Windows
    /// account name. If an exception occurs, it is logged, and fields set before it keep their
    /// values.
    /// </summary>
    private void LoadClientInfo()
    {
      try
      {
        _sClientName = System.Net.Dns.GetHostName();
        if (_sClientName.Length > 0)
        {
          System.Net.IPHostEntry lHostEntry = System.Net.Dns.GetHostEntry(_sClientName);
          if (lHostEntry == null)
          {
            return;
          }

          _sClientIP = String.Empty;
          foreach (System.Net.IPAddress lAddress in lHostEntry.AddressList)
          {
            if (_sClientIP.Length > 0)
            {
              _sClientIP += ", ";
            }

            _sClientIP += lAddress.ToString();
          }
        }

        WindowsPrincipal lWindows = new WindowsPrincipal(WindowsIdentity.GetCurrent());
        _sClientUserName = lWindows.Identity.Name;
      }
      catch (Exception lEx)
      {
        _lLog.WriteEntry("Fehler [" + lEx.ToString() + "] beim laden der CLientInfos", TLogState.uilFailure);
      }
    }

    /// <summary>
    /// Returns at once when already connected, so a second call neither reconnects nor logs in
    /// again. Failures are logged and rethrown, so the caller must handle them.
    /// </summary>
    public void InitServerConnection(TStatusThread AStatusThread, String AUser, String APwd)
    {
      if (_xsClient != null)
      {
        return;
      }

      try
      {
        LoadClientInfo();
        TXSDebuggerInternal.SetThreadState(@"XS\THREAD\EVBEVIKCommunicationXS\*", "InitServerConnection.Start");
        _xsClient = new TXMLServerClient();
        _xsClient.Timeout = _uiCnf.ConnectionServerRequestTimeout;
        _sUrl = _uiCnf.ConnectionServerUrl;
        if (!_xsClient.Connect(_sUrl))
        {
          // Reset before throwing, so the next call tries again from the start.
          _xsClient = null;
          throw new Exception("Connect zum XMLServer [" + _sUrl + "] ist fehlgeschlagen");
        }

        AStatusThread.UpdateStatus(140, 70);
        TXSDebuggerInternal.SetThreadState(@"XS\THREAD\EVBEVIKCommunicationXS\*", "InitServerConnection.Login");

        _gSessionId = Guid.Empty;
        // Three attempts with a 2000 ms pause after each failure. The pause also follows the third
        // failure, so three failed logins add 6 seconds on top of the login calls.
        for (int i = 0; i < 3; i++ )
        {
          _gSessionId = Login(AStatusThread, AUser, APwd);
          if (_gSessionId != Guid.Empty)
          {
            break;
          }

          Thread.Sleep(2000);
        }

        TXSDebuggerInternal.SetThreadState(@"XS\THREAD\EVBEVIKCommunicationXS\*", "InitServerConnection.End");
        // After a failed login the client is released, so a later call connects and logs in again.
        if (_gSessionId == Guid.Empty)
        {
          _xsClient.Disconnect();
          _xsClient = null;
          throw new Exception("Login an Server ist 3x fehlgeschlagen.");
        }
      }
      catch (Exception lEx)
      {
        _lLog.WriteEntry("Fehler [" + lEx.ToString() + "] beim Connect zum Server [" + _sUrl + "]", TLogState.uilFailure);
        throw lEx;
      }
    }

    /// <summary>
    /// Sends a destroy action for the current session, then disconnects. If any step throws, it is
    /// only logged and _xsClient stays set. In that case ExecuteXML keeps using the client, and
    /// InitServerConnection returns early. The session id is never cleared here.
    /// </summary>
    public void DeinitServerConnection()
    {
      if (_xsClient == null)
      {
        return;
      }

      TXSDebuggerInternal.SetThreadState(@"XS\THREAD\EVBEVIKCommunicationXS\*", "DeinitServerConnection.Start");

      try
      {
        TXSRequestV3 lXSRequest = _xsClient.GetEmptyXSRequestV3();
        try
        {
          lXSRequest.SetRequestActionDestroy(_gSessionId, null, CreateHTMLBrowserFrameworkFrame(true, false), null);
          TXSResponse lResponse = lXSRequest.ProcessRequest();
          lResponse.Close();
        }
        finally
        {
          lXSRequest.Close();
        }

        _xsClient.Disconnect();
        _xsClient = null;
      }
      catch (Exception lEx)
      {
        _lLog.WriteEntry("Fehler [" + lEx.ToString() + "] beim Disconnect von XMLServer [" + _sUrl + "]", TLogState.uilFailure);
      }

      TXSDebuggerInternal.SetThreadState(@"XS\THREAD\EVBEVIKCommunicationXS\*", "DeinitServerConnection.End");
    }

    /// <summary>
    /// On uisOkay the caller receives an open response and must close it. On every other result
    /// AResponse is null. AHTMLContentType is true when the content type contains "HTML" in any
    /// case, e.g. "text/html; charset=utf-8".
    /// </summary>
    public THTMLBrowserUIState ExecuteXML(Encoding AEncoding, String ARequest, String ARequestData, Boolean AStreamDaten, out TXSResponse AResponse, out Boolean AHTMLContentType)
    {
      AHTMLContentType = false;
      AResponse = null;
      if (_xsClient == null)
      {
        _lLog.WriteEntry("Es ist keine  Server-Verbindung  vorhanden", TLogState.uilFailure);
        return THTMLBrowserUIState.uisConnectionFailure;
      }

      try
      {
        TXSRequestV3 lXSRequest = _xsClient.GetEmptyXSRequestV3();
        try
        {
          FillRequest(lXSRequest, AEncoding, AStreamDaten, ARequest, ARequestData);
          AResponse = lXSRequest.ProcessRequest();
          // An empty body is closed here and reported as no server response, not as a failure.
          if (AResponse.DefaultResponse.EntryData.Length <= 0)
          {
            AResponse.Close();
            AResponse = null;
            return THTMLBrowserUIState.uisNoServerResponse;
          }

          if (AResponse.DefaultResponse.ContentType.ToUpper().IndexOf("HTML") > -1)
          {
            AHTMLContentType = true;
          }

          return THTMLBrowserUIState.uisOkay;
        }
        finally
        {
          // Only the request is closed here. The response outlives this method on success.
          lXSRequest.Close();
        }
      }
      catch (Exception lEx)
      {
        _lLog.WriteEntry("Fehler [" + lEx.ToString() + "] beim verarbeiten eines Server-Request [" + ARequest + "]", TLogState.uilFailure);
      }

      // Reached only after an exception. A response that was already received is closed so it does
      // not leak.
      if (AResponse != null)
      {
        AResponse.Close();
      }

      AResponse = null;
      return THTMLBrowserUIState.uisProcessFailure;
    }

    /// <summary>
    /// Same result contract as the string overload, but the request is built from form fields and
    /// file uploads.
    /// </summary>
    public THTMLBrowserUIState ExecuteXML(Encoding AEncoding, TFormFieldInfo[] AFieldInfo, out TXSResponse AResponse, out Boolean AHTMLContentType)
    {
      AHTMLContentType = false;
      AResponse = null;
      if (_xsClient == null)
      {
        _lLog.WriteEntry("Es ist keine  Server-Verbindung  vorhanden", TLogState.uilFailure);
        return THTMLBrowserUIState.uisConnectionFailure;
      }

      try
      {
        TXSRequestV3 lXSRequest = _xsClient.GetEmptyXSRequestV3();
        try
        {
          FillRequest(lXSRequest, AEncoding, AFieldInfo);
          AResponse = lXSRequest.ProcessRequest();
          if (AResponse.DefaultResponse.EntryData.Length <= 0)
          {
            AResponse.Close();
            AResponse = null;
            return THTMLBrowserUIState.uisNoServerResponse;
          }

          if (AResponse.DefaultResponse.ContentType.ToUpper().IndexOf("HTML") > -1)
          {
            AHTMLContentType = true;
          }

          return THTMLBrowserUIState.uisOkay;
        }
        finally
        {
          lXSRequest.Close();
        }
      }
      catch (Exception lEx)
      {
        _lLog.WriteEntry("Fehler [" + lEx.ToString() + "] beim verarbeiten eines MultiPart-FormData-Requests", TLogState.uilFailure);
      }

      if (AResponse != null)
      {
        AResponse.Close();
      }

      AResponse = null;
      return THTMLBrowserUIState.uisProcessFailure;
    }

    /// <summary>
    /// The Guid in its default string format. Before a successful login it is the text of
    /// Guid.Empty.
    /// </summary>
    public String SessionId
    {
      get { return _gSessionId.ToString(); }
    }
  }
}
