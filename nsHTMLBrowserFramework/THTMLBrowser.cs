/*
 * Drives one server session on behalf of a product: the constructor loads the product's
 * configuration, Connect picks a communication implementation from the configured frame mode and
 * logs in, SendXML and ProcessXML send requests, and Disconnect ends the session. SendXML and
 * ProcessXML throw ObjectDisposedException unless a Connect has succeeded. When ProcessXML gets an
 * HTML reply it shows a modal browser dialog and returns whatever response that dialog ends with
 * rather than the first reply. User name and password are kept in the configuration encrypted with
 * DES under one shared key and IV, and a login dialog is shown when none are stored.
 */
namespace nsHTMLBrowserFramework
{
    using System;
    using System.IO;
    using System.Text;
    using System.Security.Cryptography;
    using nsAWS.nsWebBrowser;
    using nsXMLServer.nsClientFramework;
    using nsHTMLBrowserFramework.nsConfig;
    using nsXMLServer.nsDebugger.nsStartup;
    using nsXMLServer.nsDebugger.nsTypes;


    internal class THTMLBrowser
    {
        /// <summary>
        /// Null means not connected: Connect sets it, Disconnect and a failed Connect clear it, and
        /// SendXML and ProcessXML check it.
        /// </summary>
        private ICommunication _uiComm;
        private TXSDebuggerStartup _xsStartup;
        private TConfigData _uiCnf;
        private TLog _lLog;
        /// <summary>
        /// Handed to every TStatusThread this class creates.
        /// </summary>
        private object _objFacade;

        /// <summary>
        /// Parses the id as a Guid and returns its standard lowercase hyphenated form, so braces or
        /// upper-case letters give the same string passed to TConfigReader. Null throws
        /// ArgumentNullException and unparsable text throws ArgumentException carrying the parse
        /// error.
        /// </summary>
        private string NormalizeProductGuid(string AProductGuid)
        {
            if (AProductGuid == null) {
                throw new System.ArgumentNullException("AProductGuid", "AProductGuid darf nicht null sein");
            }
            try {
                Guid g = new Guid(AProductGuid);
                return g.ToString();
            }
            catch (System.Exception ex)
            {
                throw new System.ArgumentException("AProductGuid [" + AProductGuid + "] ist keine Guid", ex);
            }
        }

        /// <summary>
        /// A null key or IV is generated and written back through the ref parameter, so the first
        /// call establishes the pair and later calls passing the same variables reuse it. The text
        /// is encrypted as UTF-16 bytes; on any error the failure is logged and null returned.
        /// </summary>
        private Byte[] EncryptData(string AInData, ref Byte[] AKey, ref Byte[] AIV)
        {
            MemoryStream dataStream = new MemoryStream();
            try {
                DESCryptoServiceProvider csp = new DESCryptoServiceProvider();
                if (AKey == null) {
                    csp.GenerateKey();
                } else {
                    csp.Key = AKey;
                }
                if (AIV == null) {
                    csp.GenerateIV();
                } else {
                    csp.IV = AIV;
                }
                AKey = csp.Key;
                AIV  = csp.IV;
                ICryptoTransform encrypt = csp.CreateEncryptor();
                CryptoStream cStream = new CryptoStream(dataStream, encrypt, CryptoStreamMode.Write);
                Byte[] btInData = System.Text.Encoding.Unicode.GetBytes(AInData);
                cStream.Write(btInData, 0, btInData.Length); 
                // FlushFinalBlock writes the last padded block; without it the final bytes would
                // be missing from the returned array.
                cStream.FlushFinalBlock();
                return dataStream.ToArray();
            }
            catch (System.Exception ex)
            {
                _lLog.WriteEntry("Fehler [" + ex.ToString() + "] beim verschlüsseln der Daten", TLogState.uilFailure);
                return null;
            }
            finally {
                dataStream.Close();
            }
        }

        /// <summary>
        /// Reverse of EncryptData with the same key and IV: the cipher text is read back in
        /// 1024-byte chunks until Read returns 0, then decoded as UTF-16. Any failure, such as null
        /// input or data that does not decrypt, is logged and returns null instead of throwing.
        /// </summary>
        private string DecryptData(Byte[] AInData, Byte[] AKey, Byte[] AIV)
        {
            MemoryStream outStream = new MemoryStream();
            MemoryStream inStream  = new MemoryStream();
            int          iReadSize = 1024;
            Byte[]       btInBuf   = new Byte[iReadSize];
            int          iReadCount;
            try {
                inStream.Write(AInData, 0, AInData.Length);
                inStream.Seek(0, SeekOrigin.Begin);
                DESCryptoServiceProvider csp = new DESCryptoServiceProvider();
                csp.Key = AKey;
                csp.IV = AIV;
                ICryptoTransform decrypt = csp.CreateDecryptor();
                CryptoStream cStream = new CryptoStream(inStream, decrypt, CryptoStreamMode.Read);
                while (true) {
                    iReadCount = cStream.Read(btInBuf, 0, iReadSize);
                    if (iReadCount <= 0) {
                        break;
                    }
                    outStream.Write(btInBuf, 0, iReadCount);
                }
                outStream.Seek(0, SeekOrigin.Begin);
                StreamReader sr = new StreamReader(outStream, System.Text.Encoding.Unicode);
                return sr.ReadToEnd();
            }
            catch (System.Exception ex)
            {
                _lLog.WriteEntry("Fehler [" + ex.ToString() + "] beim entschlüsseln der Daten", TLogState.uilFailure);
                return null;
            }
            finally {
                inStream.Close();
                outStream.Close();
            }
        }

        private void ReadLogin(out string AUsername, out string AUserpwd)
        {
            // The dialog appears only when all four stored login values are null; if any one is
            // set, name and password are decrypted, and a decrypt failure yields null for that
            // value. Cancelling the dialog throws, which aborts Connect.
            if (_uiCnf.LoginI == null && _uiCnf.LoginK == null && _uiCnf.LoginN == null && _uiCnf.LoginP == null) {
                /* Login-Informationen noch nicht vorhanden, UserDialog anzeigen */
                using (TLoginDialog uiUserDlg = new TLoginDialog()) {
                    if (uiUserDlg.ShowDialog() != System.Windows.Forms.DialogResult.OK) {
                        throw new System.Exception("Keine Login-Information vorhanden");
                    }
                    AUsername = uiUserDlg.tbUser.Text;
                    AUserpwd  = uiUserDlg.tbPwd.Text;
                }
            } else {
                AUsername = DecryptData(_uiCnf.LoginN, _uiCnf.LoginK, _uiCnf.LoginI);
                AUserpwd  = DecryptData(_uiCnf.LoginP, _uiCnf.LoginK, _uiCnf.LoginI);
            }
        }

        private TBrowserDialog OpenExplorerWindow()
        {
            TBrowserDialog uiExplorer;

            uiExplorer = new TBrowserDialog(_uiComm, _uiCnf, _lLog);
            return uiExplorer;
        }

        private void CloseExplorerWindow(TBrowserDialog AUIExplorer)
        {
            if (AUIExplorer == null) {
                return;
            }
            // Window data is saved before the dialog is closed; close and dispose still run if
            // saving throws.
            try {
                _uiCnf.WriteFensterDataToUserRegistry();
            } finally {
                AUIExplorer.Close();
                AUIExplorer.Dispose();
                AUIExplorer = null;
            }
        }

        /// <summary>
        /// The status display is closed just before the modal ShowDialog, which blocks until the
        /// user closes the browser; the dialog's final Response and HTMLBrowserState then become
        /// the result, and the window is closed and disposed in every case.
        /// </summary>
        private THTMLBrowserUIState ProcessXMLBrowser(TStatusThread AStatusThread, TXSResponse AResponseIn, out TXSResponse AResponseOut)
        {
            TBrowserDialog uiExplorer;

            AResponseOut = null;
            uiExplorer = OpenExplorerWindow();
            if (uiExplorer == null) {
                return THTMLBrowserUIState.uisBrowserOpenFailure;
            }
            try {
                TXSDebuggerInternal.SetThreadState("XS\\THREAD\\EVBEVIKCommunicationXS\\*", "ProcessXML.Navigate");

                AStatusThread.UpdateStatus(180, 90);
                uiExplorer.SetStartResponse(AResponseIn);
                uiExplorer.BringToFront();
                AStatusThread.CloseStatus();
                uiExplorer.ShowDialog();
                AResponseOut = uiExplorer.Response;
                return uiExplorer.HTMLBrowserState;
            }
            finally {
                TXSDebuggerInternal.SetThreadState("XS\\THREAD\\EVBEVIKCommunicationXS\\*", "ProcessXML.CloseExplorerWindow");

                CloseExplorerWindow(uiExplorer);
            }
        }

        /// <summary>
        /// Sends the request in stream mode with no encoding. A non-okay state is returned at once
        /// with empty outputs; otherwise the default entry and the item named RESPONSE_DATA_NAME
        /// are read as text before the response is closed.
        /// </summary>
        private THTMLBrowserUIState ProcessXMLInternal(TStatusThread AStatusThread, string ARequest, string ARequestData,
                                                       out string AResponse, out string AResponseData)
        {
            TXSResponse xsResponse;
            bool bHTMLContentType;
            THTMLBrowserUIState uisRes;

            AResponse = String.Empty;
            AResponseData = String.Empty;
            TXSDebuggerInternal.SetThreadState("XS\\THREAD\\EVBEVIKCommunicationXS\\*", "ProcessXML.Start");

            AStatusThread.UpdateStatus(160, 50);
            uisRes = _uiComm.ExecuteXML(null, ARequest, ARequestData, true, 
                                        out xsResponse, out bHTMLContentType);
            if (uisRes != THTMLBrowserUIState.uisOkay) {
                return uisRes;
            }
            if (bHTMLContentType) {
                TXSDebuggerInternal.SetThreadState("XS\\THREAD\\EVBEVIKCommunicationXS\\*", "ProcessXML.OpenExplorerWindow");

                AStatusThread.UpdateStatus(170, 70);
                // The same variable is passed in and out, so afterwards it holds the dialog's
                // final response, which may be null, instead of the first reply.
                uisRes = ProcessXMLBrowser(AStatusThread, xsResponse, out xsResponse);
            }
            if (xsResponse != null) {
                AResponse = TCommunicationHelper.ReadResponseEntry(xsResponse.DefaultResponse);
                AResponseData = TCommunicationHelper.ReadResponseEntry(xsResponse.GetItem(TCommunicationASPNET.RESPONSE_DATA_NAME));
                xsResponse.Close();
            }
            TXSDebuggerInternal.SetThreadState("XS\\THREAD\\EVBEVIKCommunicationXS\\*", "ProcessXML.End");
            return uisRes;
        }

        public THTMLBrowser(object AFacadeObj, string AProductGuid)
        {
            // The Guid is normalized before anything else, so a bad product id fails before any
            // log or configuration is set up.
            string sProductGuid = NormalizeProductGuid(AProductGuid);
            _lLog = new TLog();
            _objFacade = AFacadeObj;
            _uiCnf = TConfigReader.GetConfigData(_lLog, sProductGuid);
            if (_uiCnf == null) {
                throw new System.Exception("Die Konfiguration konnte nicht korrekt gelesen werden!\r\nBitte wenden Sie sich an Ihren Administrator");
            }
            // Communication tracing in TLog is switched on only when the configuration asks for
            // it.
            _lLog.CommunicationLogging = _uiCnf.ConnectionCommunicationLogging;
        }

        public bool SetLoginInformation(string AUserName, string AUserPwd)
        {
            if (AUserName == null || AUserName.Length <= 0) {
                _lLog.WriteEntry("User-Name für XMLServer-Login nicht vorhanden", TLogState.uilFailure);
                return false;
            }
            if (AUserPwd == null || AUserPwd.Length <= 0) {
                _lLog.WriteEntry("User-Password für XMLServer-Login nicht vorhanden", TLogState.uilFailure);
                return false;
            }
            // Only the password length is logged, not the password itself.
            _lLog.WriteCommMessage(true, "SetLoginInformation", new System.String[] {AUserName, AUserPwd.Length.ToString()});
            try {
                // Clearing key and IV makes the first EncryptData call generate a fresh pair,
                // which the second call then reuses, so name and password share one pair as
                // ReadLogin and DecryptData expect.
                _uiCnf.LoginK = null;
                _uiCnf.LoginI = null;
                _uiCnf.LoginN = EncryptData(AUserName, ref _uiCnf.LoginK, ref _uiCnf.LoginI);
                _uiCnf.LoginP = EncryptData(AUserPwd, ref _uiCnf.LoginK, ref _uiCnf.LoginI);
                // The result is whether the registry write succeeded; any exception gives false.
                return _uiCnf.WriteLoginDataToUserRegistry();
            }
            catch (System.Exception ex)
            {
                _lLog.WriteEntry("Fehler [" + ex.ToString() + "] beim Zugriff auf die Registry", TLogState.uilFailure);
            }
            return false;
        }

        public string GetCurrentLoginUserName()
        {
            _lLog.WriteCommMessage(true, "GetCurrentLoginUserName", new System.String[] {});
            try {
                // DecryptData catches its own errors and returns null, so this can return null
                // when nothing is stored, not only String.Empty.
                return DecryptData(_uiCnf.LoginN, _uiCnf.LoginK, _uiCnf.LoginI);
            }
            catch (System.Exception ex)
            {
                _lLog.WriteEntry("Fehler [" + ex.ToString() + "] beim Zugriff auf Username", TLogState.uilFailure);
            }
            return String.Empty;
        }

        public THTMLBrowserUIState SendXML(string ARequest, out string AResponse)
        {            
            TXSResponse  xsResponse;
            bool bHTMLContentType;
            THTMLBrowserUIState uisRes;

            AResponse = String.Empty;
            if (_uiComm == null) {
                throw new System.ObjectDisposedException("THTMLBrowser", "THTMLBrowser wurde bereits geschlossen");
            }
            try {
                _lLog.WriteCommMessage(true, "SendXML", new System.String[] {ARequest});
                try {
                    // Empty request data in stream mode; only the default response entry is read,
                    // unlike ProcessXML which also reads the extra data item.
                    uisRes = _uiComm.ExecuteXML(null, ARequest, "", true, 
                                               out xsResponse, out bHTMLContentType);
                    if (uisRes != THTMLBrowserUIState.uisOkay) {
                        return uisRes;
                    }
                    if (xsResponse != null) {
                        AResponse = TCommunicationHelper.ReadResponseEntry(xsResponse.DefaultResponse);
                        xsResponse.Close();
                    }
                    return uisRes;
                }
                finally {
                    // Logged in finally so the response text, empty on non-okay states or errors,
                    // is traced on every path.
                    _lLog.WriteCommMessage(false, "SendXML", new System.String[] {AResponse});
                }
            }
            catch (System.Exception ex)
            {
                _lLog.WriteEntry("SendXML Fehler [" + ex.ToString() + "]", TLogState.uilFailure);
                throw ex;
            }
        }

        public THTMLBrowserUIState ProcessXML(THTMLBrowserUIOnState AOnStateEventHandler, string ARequest, string ARequestData, 
                                              out string AResponse, out string AResponseData)
        {            
            TStatusThread uiStatus;

            AResponse = String.Empty;
            AResponseData = String.Empty;
            if (_uiComm == null) {
                throw new System.ObjectDisposedException("THTMLBrowser", "THTMLBrowser wurde bereits geschlossen");
            }
            try {
                // Each call gets its own status thread, closed in the finally below whether the
                // request succeeds or throws.
                uiStatus = new TStatusThread(_lLog, _objFacade, AOnStateEventHandler);
                uiStatus.UpdateStatus(100, 20);
                _lLog.WriteCommMessage(true, "ProcessXML", new System.String[] {ARequest, ARequestData});
                try {
                    return ProcessXMLInternal(uiStatus, ARequest, ARequestData, 
                                              out AResponse, out AResponseData);
                }
                finally {
                     _lLog.WriteCommMessage(true, "ProcessXML", new System.String[] {AResponse, AResponseData});
                    uiStatus.CloseStatus();
                }
            }
            catch (System.Exception ex)
            {
                _lLog.WriteEntry("ProcessXML Fehler [" + ex.ToString() + "]", TLogState.uilFailure);
                throw ex;
            }
        }

        public bool Connect(THTMLBrowserUIOnState AOnStateEventHandler)
        {
            string sUser, sPwd;
            TStatusThread uiStatus;

            // A second Connect on a connected instance is refused with false rather than an
            // exception.
            if (_uiComm != null) {
                // schon eine Verbindung vorhanden
                return false;
            }
            try {
                uiStatus = new TStatusThread(_lLog, _objFacade, AOnStateEventHandler);
                uiStatus.UpdateStatus(110, 20);
                try {
                    // The debugger startup is initialized before login and deinitialized in
                    // Disconnect.
                    _xsStartup = new TXSDebuggerStartup();
                    _xsStartup.Init();

                    ReadLogin(out sUser, out sPwd);
                    uiStatus.UpdateStatus(120, 40);
                    // Exact, case-sensitive match on the configured frame mode; an unknown mode is
                    // logged and Connect returns false with _uiComm still null.
                    if (_uiCnf.ConnectionFrameMode == "XMLServerFrameMode1") {
                        _uiComm = new TCommunicationXS1(_uiCnf, _lLog);
                    } else if (_uiCnf.ConnectionFrameMode == "XMLServerFrameMode2") {
                        _uiComm = new TCommunicationXS2(_uiCnf, _lLog);
                    } else if (_uiCnf.ConnectionFrameMode == "ASPNETFrameMode") {
                        _uiComm = new TCommunicationASPNET(_uiCnf, _lLog);
                    } else {
                        _lLog.WriteEntry("FrameMode [" + _uiCnf.ConnectionFrameMode + "] ist nicht definiert", TLogState.uilFailure);
                        return false;
                    }
                    uiStatus.UpdateStatus(130, 60);
                    // Login failures surface here as exceptions from InitServerConnection and
                    // reach the catch below.
                    _uiComm.InitServerConnection(uiStatus, sUser, sPwd);
                    return true;
                }
                finally {
                    uiStatus.CloseStatus();
                }
            }
            catch (System.Exception ex)
            {
                // A failed connection is dropped, so a later Connect tries again.
                _uiComm = null;
                _lLog.WriteEntry("Open Fehler [" + ex.ToString() + "]", TLogState.uilFailure);
                throw ex;
            }
        }

        public void Disconnect()
        {
            if (_uiComm == null) {
                // nicht connected
                return;
            }
            // Both teardown steps sit inside a finally that clears _uiComm, so even a failing
            // teardown leaves the instance disconnected; the error is logged, not rethrown.
            try {
                try {
                    _xsStartup.Deinit();
                    _uiComm.DeinitServerConnection();
                }
                finally {
                    _uiComm = null;
                    GC.Collect();
                }
            }
            catch (System.Exception ex)
            {
                _lLog.WriteEntry("Close Fehler [" + ex.ToString() +"]", TLogState.uilFailure);
            }
        }

        public void CheckRuntimeVersionInfos()
        {
            try {
                System.Diagnostics.FileVersionInfo uiFileInfo = TConfigReader.ReadWebBrowserFileInfo();
                if (uiFileInfo == null) {
                    throw new System.Exception("Die Version Ihres Internet-Explorers konnte nicht ermittelt werden.");
                }
                // ProductVersion is parsed with System.Version, so "5.50.4807.2300" compares below
                // "6.0" and throws while anything from 6.0 up passes; a string that cannot be
                // parsed also throws and is logged the same way.
                System.Version uiVer = new System.Version(uiFileInfo.ProductVersion);
                if (uiVer.CompareTo(new System.Version("6.0")) < 0)
                {
                    throw new System.Exception("Sie benötigten für die korrekte Ausführung einen Internet-Explorer der Version 5.5 oder höher!\r\nDie Benutzung Ihrer Version [" + uiFileInfo.FileVersion + "] kann zu Problemen führen!");
                }
            }
            catch (System.Exception ex)
            {
                _lLog.WriteEntry("Fehler [" + ex.ToString() + "] beim Zugriff auf die WebBrowser-Registry", TLogState.uilFailure);
                throw ex;
            }
        }
    }
}
