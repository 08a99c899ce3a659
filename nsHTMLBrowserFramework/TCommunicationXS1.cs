/*
 * Talks to an XML server for the browser framework. InitServerConnection connects the client, logs
 * in and stores a session id, ExecuteXML turns a browser request into a server request and hands
 * back the response, and DeinitServerConnection ends the session and disconnects. The client field
 * doubles as the connection state: it is null before connecting, after a failed connect or login,
 * and after a successful disconnect, and ExecuteXML refuses to run while it is null. FillRequest
 * builds every request one of two ways: stream mode sends the session id, while form mode splits
 * the query text into decoded parameters with one entry per name.
 */
using System;
using System.Collections;
using System.IO;
using System.Text;
using System.Web;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

using nsAWS.nsWebBrowser;

using nsAWS.nsText.nsStringList;

using nsXMLServer.nsClientFramework;
using nsXMLServer.nsDebugger.nsTypes;

namespace nsHTMLBrowserFramework
{
  using nsHTMLBrowserFramework.nsConfig;

  internal class TCommunicationXS1 : ICommunication
  {
    /// <summary>
    /// Guid.Empty means no session. Login's result is stored here and sent with each stream-mode
    /// request and with the session destroy request.
    /// </summary>
    private Guid _gSessionId = Guid.Empty;
    /// <summary>
    /// Taken from the configuration on connect and used only in log messages.
    /// </summary>
    private string _sUrl = string.Empty;

    // Der Client zum XMLServer
    private TXMLServerClient _xsClient;

    // Die Einstellungen der Domäne des HTMLBrowserFramework
    private TConfigData _uiCnf;

    // Abspeichern der im EVBEVIKCommunication vorgekommenen Fehler
    private TLog _lLog;

    private string[] FilterDoubleKeys( string[] AParams )
    {
      // Diese Routine führt nachträglich zu folgenden Zusammenhang:
      //   ("Liste", "feld1~wert1") 
      //   ("Liste", "feld1~wert11") 
      //   ("Liste", "feld1~wert2")
      //   ->
      //   ("Liste", "feld1~wert1") 
      //
      // Damit behandelt der HTMLBrowserFramework automatisch die SubmitTransaction
      // aus Mehrfachfelder derart, das der alte Stil aufrechtherhalten werden kann.
      if( AParams == null ) return null;

      // Anstatt die im Standard übliche Methoden AllKeys hier noch einmal abzufrage,
      // wird diese hier nachgebildet.
      ArrayList lAllKeys = new ArrayList();
      // Serves only as a set of names already seen. Hashtable.Add throws ArgumentException for a
      // key already present, the empty catch swallows it, and the Add to lAllKeys is skipped, so
      // only the first entry per name survives, in its original order.
      Hashtable lAllPair = new Hashtable();

      TStringList lSL = new TStringList( AParams );

      // Any other exception thrown while reading an entry drops that entry the same way.
      for( int i = 0; i < lSL.Count; i++ )
      {
        try
        {
          string lName  = lSL.NameOfIndex ( i );
          string lValue = lSL.ValueOfIndex( i );

          string lPart = lSL.Item( i );

          lAllPair.Add( lName, lValue ); 
          lAllKeys.Add( lPart );
        }
        catch( System.Exception )
        {
        }
      }

      return (string[])lAllKeys.ToArray( typeof( string ) );
    }

    private string[] UrlDecodeParams( string[] AParams, Encoding AEncoding )
    {
      if( AParams == null ) return null;
      // Without an encoding the parameters are passed on undecoded.
      if( AEncoding == null ) return AParams;

      ArrayList lAllKeys = new ArrayList();

      // Decoding runs after FillRequest has split and filtered, so an encoded & or newline inside
      // a value cannot create extra parameters, and names are compared in their encoded form.
      foreach( string sParam in AParams ) lAllKeys.Add( HttpUtility.UrlDecode( sParam, AEncoding ) );

      return (string[])lAllKeys.ToArray( typeof( string ) );
    }

    private string CreateHTMLBrowserFrameworkFrameGAEBIN( string ANamespaceRequest )
    {
      // This fallback namespace is kept when the request cannot be parsed as XML or its root has
      // no xmlns attribute; the null attribute then throws inside the try.
      string lRequest = "http://www.belnoro.de/ProcessXML";

      XmlDocument lDoc;

      try
      {
        lDoc = new XmlDocument(); // Create an XML document object
        lDoc.LoadXml( ANamespaceRequest );

        lRequest = lDoc.DocumentElement.Attributes[ "xmlns" ].Value;
      }
      catch( System.Exception )
      {
      }

      string sFrame = string.Empty;

      // The namespace is compared trimmed and case-insensitively. One namespace gets the
      // position-list command and every other one the plain command, and both frames reuse the
      // request's own namespace.
      if( lRequest.ToUpper().Trim() == "HTTP://WWW.BELNORO.DE/PROCESSXML-BAUZ" )
      {
        sFrame += "\t\t\t<Request xmlns=\"" + lRequest + "\">";
        sFrame += "\t\t        <PosList_GAEBInCommand />";
        sFrame += "\t\t\t</Request>";
      }
      else
      {
        sFrame += "\t\t\t<Request xmlns=\"" + lRequest + "\">";
        sFrame += "\t\t        <GAEBInCommand />";
        sFrame += "\t\t\t</Request>";
      }

      return sFrame;
    }

    /// <summary>
    /// Sent with both login and logout; Login reads the body of the answer as the session Guid.
    /// </summary>
    private string CreateHTMLBrowserFrameworkFrameSessionId()
    {
      string sFrame = string.Empty;
      sFrame += "\t\t\t<ResponseFrame xmlns=\"http://xmlserver/v3/responseframe\">";
      sFrame += "\t\t\t\t<Response>";
      sFrame += "\t\t\t\t    <LoadSessionId />";
      sFrame += "\t\t\t\t</Response>";
      sFrame += "\t\t\t</ResponseFrame>";

      return sFrame;
    }

    private void FillRequest( TXSRequestV3 AXSRequest, Encoding AEncoding, bool AStreamDaten, string ARequest, string ARequestData )
    {
      if( ARequest     == null ) ARequest     = string.Empty;
      if( ARequestData == null ) ARequestData = string.Empty;

      // In stream mode the request text goes to SetRequest unchanged, together with the session
      // id. A generated frame is added only when there is non-blank request data.
      if( AStreamDaten )
      {
        bool bRequestDataAvailable = ARequestData.Trim().Length > 0;

        if( bRequestDataAvailable )
        {
          string[] lsTmp = new string[] { CreateHTMLBrowserFrameworkFrameGAEBIN( ARequest ) };

          AXSRequest.SetRequest( _gSessionId, lsTmp, ARequest, null );
        }
        else
        {
          AXSRequest.SetRequest( _gSessionId, null, ARequest, null );
        }
      }
      else
      {
        // Form mode splits on both separators, so "a&b\nc" gives three parameters before filtering
        // and decoding.
        string[] sTmp = ARequest.Split( '&', '\n' );
        sTmp = FilterDoubleKeys( sTmp );
        sTmp = UrlDecodeParams( sTmp, AEncoding );
        AXSRequest.SetRequest( sTmp );
      }
      // This applies to both modes. Non-blank data is written as UTF-16 into a memory stream and
      // attached as RequestData, and the writer is closed in finally after AddRequestData returns.
      if( ARequestData.Trim().Length > 0 )
      {
        Stream lStream = new MemoryStream();
        StreamWriter lSW = new StreamWriter( lStream, Encoding.Unicode );
        try
        {
          lSW.Write( ARequestData );
          lSW.Flush();
          AXSRequest.AddRequestData( "RequestData", lSW.BaseStream as MemoryStream );
        }
        finally
        {
          lSW.Close();
        }
      }
    }
    private Guid Login( TStatusThread AStatusThread, string AUser, string APwd )
    {
      try
      {
        TXSRequestV3 lReq = _xsClient.GetEmptyXSRequestV3();
        try
        {
          lReq.SetRequestActionCreate( AUser, APwd, null, CreateHTMLBrowserFrameworkFrameSessionId(), null );
          TXSResponse lResp = lReq.ProcessRequest();
          try
          {
            // Moves the progress display forward once the server has answered.
            AStatusThread.UpdateStatus( 150, 80 );

            // Rewinds the entry stream before reading it, and uses UTF-16 when the response names
            // no content encoding.
            lResp.DefaultResponse.EntryData.Seek( 0, System.IO.SeekOrigin.Begin );
            Encoding lEnc;
            if( lResp.DefaultResponse.ContentEncoding == null )
            {
              lEnc = Encoding.Unicode;
            }
            else
            {
              lEnc = Encoding.GetEncoding( lResp.DefaultResponse.ContentEncoding );
            }
            StreamReader lSR = new StreamReader( lResp.DefaultResponse.EntryData, lEnc );
            // The whole body must be a Guid string. Otherwise the constructor throws, the error is
            // logged with the server URL and Guid.Empty is returned, which InitServerConnection
            // counts as a failed attempt.
            Guid lTmp = new Guid( lSR.ReadToEnd() );

            TXSDebuggerInternal.SetThreadState( "XS\\THREAD\\EVBEVIKCommunicationXS\\*", "InitServerConnection.End" );

            return lTmp;
          }
          finally
          {
            // Response and request are closed in nested finally blocks even when reading fails.
            lResp.Close();
          }
        }
        finally
        {
          lReq.Close();
        }
      }
      catch ( System.Exception e )
      {
        _lLog.WriteEntry( "Fehler [" + e.ToString() + "] beim Login an XMLServer [" + _sUrl + "]", TLogState.uilFailure );
      }

      return Guid.Empty;
    }

    public TCommunicationXS1( TConfigData AConfig, TLog ALog )
    {
      _uiCnf = AConfig;
      _lLog = ALog;
    }

    public void InitServerConnection( TStatusThread AStatusThread, string AUser, string APwd )
    {
      // When already connected, a second call does nothing, even with other credentials.
      if( _xsClient != null ) return;

      try
      {
        TXSDebuggerInternal.SetThreadState( "XS\\THREAD\\EVBEVIKCommunicationXS\\*", "InitServerConnection.Start" );

        // Initiale Threadarbeit
        _xsClient = new TXMLServerClient();

        _xsClient.Timeout = _uiCnf.ConnectionServerRequestTimeout;
        _sUrl = _uiCnf.ConnectionServerUrl;

        // Clearing the client on a failed connect lets a later call try again.
        if( !_xsClient.Connect( _sUrl ) )
        {
          _xsClient = null;
          throw new System.Exception( "Connect zum XMLServer [" + _sUrl + "] ist fehlgeschlagen" );
        }

        AStatusThread.UpdateStatus( 140, 70 );

        TXSDebuggerInternal.SetThreadState( "XS\\THREAD\\EVBEVIKCommunicationXS\\*", "InitServerConnection.Login" );

        _gSessionId = Guid.Empty;
        // Up to three login attempts are made, with a two-second sleep after each failed one, the
        // last included. A full failure therefore costs about six seconds plus the request times.
        for( int iLoop = 0; iLoop < 3; iLoop++ )
        {
          _gSessionId = Login( AStatusThread, AUser, APwd );
          if( _gSessionId != Guid.Empty ) break;

          System.Threading.Thread.Sleep( 2000 );
        }
        if( _gSessionId == Guid.Empty )
        {
          // Released, so that a later call connects and logs in again.
          _xsClient.Disconnect();
          _xsClient = null;
          throw new System.Exception( "Login an Server ist 3x fehlgeschlagen." );
        }
      }
      catch ( System.Exception ex )
      {
        _lLog.WriteEntry( "Fehler [" + ex.ToString() + "] beim Connect zum Server [" + _sUrl + "]", TLogState.uilFailure );
        // Every failure is logged here and then passed on to the caller.
        throw ex;
      }
    }

    public void DeinitServerConnection()
    {
      // There is nothing to do when never connected or already disconnected.
      if( _xsClient == null ) return;

      TXSDebuggerInternal.SetThreadState( "XS\\THREAD\\EVBEVIKCommunicationXS\\*", "DeinitServerConnection.Start" );

      // If destroying the session or disconnecting throws, the error is only logged and the client
      // stays set, so InitServerConnection keeps returning early until a later call here succeeds.
      try
      {
        TXSRequestV3 lReq = _xsClient.GetEmptyXSRequestV3();
        try
        {
          lReq.SetRequestActionDestroy( _gSessionId, null, CreateHTMLBrowserFrameworkFrameSessionId(), null );
          TXSResponse lResp = lReq.ProcessRequest();
          lResp.Close();
        }
        finally
        {
          lReq.Close();
        }

        // Ausloggen im Server nicht vergessen
        _xsClient.Disconnect();
        _xsClient = null;
      }
      catch ( System.Exception ex )
      {
        _lLog.WriteEntry( "Fehler [" + ex.ToString() + "] beim Disconnect von XMLServer [" + _sUrl + "]", TLogState.uilFailure );
      }

      TXSDebuggerInternal.SetThreadState( "XS\\THREAD\\EVBEVIKCommunicationXS\\*", "DeinitServerConnection.End" );
    }


    public THTMLBrowserUIState ExecuteXML( Encoding AEncoding, string ARequest, string ARequestData, bool AStreamDaten, out TXSResponse AResponse, out bool AHTMLContentType )
    {
      AHTMLContentType = false;

      AResponse = null;

      // Without a connection no request is attempted and the out values stay null and false.
      if( _xsClient == null )
      {
        _lLog.WriteEntry( "Es ist keine  Server-Verbindung  vorhanden", TLogState.uilFailure );
        return THTMLBrowserUIState.uisConnectionFailure;
      }

      try
      {
        TXSRequestV3 lReq = _xsClient.GetEmptyXSRequestV3();
        try
        {
          FillRequest( lReq, AEncoding, AStreamDaten, ARequest, ARequestData );
          AResponse = lReq.ProcessRequest();

          // An empty entry stream counts as no answer, so the response is closed here and not
          // handed out.
          if( AResponse.DefaultResponse.EntryData.Length <= 0 )
          {
            AResponse.Close();
            AResponse = null;

            return THTMLBrowserUIState.uisNoServerResponse;
          }

          // For example, a content type of text/html; charset=utf-8 contains HTML once
          // upper-cased, so the flag is set.
          if( AResponse.DefaultResponse.ContentType.ToUpper().IndexOf( "HTML" ) > -1 )
          {
            AHTMLContentType = true;
          }

          // On success the response stays open, and closing it is left to the caller.
          return THTMLBrowserUIState.uisOkay;
        }
        finally
        {
          lReq.Close();
        }
      }
      catch ( System.Exception ex )
      {
        _lLog.WriteEntry( "Fehler [" + ex.ToString() + "] beim verarbeiten eines Server-Request [" + ARequest + "]", TLogState.uilFailure );
      }

      // Any response received before an exception is closed, so AResponse is null whenever a
      // failure state is returned.
      if( AResponse != null )
      {
        AResponse.Close();
        AResponse = null;
      }

      return THTMLBrowserUIState.uisProcessFailure;
    }

    public THTMLBrowserUIState ExecuteXML( Encoding AEncoding, TFormFieldInfo[] AFieldInfo, out TXSResponse AResponse, out bool AHTMLContentType )
    {
      // This mode cannot send multipart form data, so the field-info overload always throws
      // instead of returning a UI state.
      throw new NotSupportedException( "XS-FrameMode 1 untersützt keine HTML-Formulare mit enctype=multipart/form-data" );
    }

    public string SessionId
    {
      // String form of the current session Guid, which is replaced on each successful
      // InitServerConnection.
      get { return _gSessionId.ToString(); }
    }
  }
}
