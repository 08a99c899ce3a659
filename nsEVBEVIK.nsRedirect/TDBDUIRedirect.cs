/*
 * Exposes product lists, per-product settings and XML exchange through wrapper objects that all
 * forward to one shared redirect object created by the factory. The redirect keeps one browser
 * connection per product GUID. Each connection is opened lazily on the first XML call and reused
 * until ResetActiveConnections or the factory's Dispose disconnects them all. Every public
 * redirect method runs under a lock on the redirect instance, so calls from all wrappers of one
 * factory are serialized. Failures are caught, shown in a modal message box and turned into an
 * empty string, false or a numeric return code.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;
using nsHTMLBrowserFramework;

namespace nsEVBEVIK.nsRedirect {
    /// <summary>
    /// Forwards every call unchanged to the shared redirect and holds no state of its own, so any
    /// number of instances over one redirect behave identically.
    /// </summary>
    internal class TDBDUIV2 : IDBDUIV2Internal {
        TDBDUIRedirect _evbevikRedirect;

        public TDBDUIV2(TDBDUIRedirect ADBDUIRedirect) {
            _evbevikRedirect = ADBDUIRedirect;
        }

        #region IDBDUIV2Internal Members

        public bool SetLoginInformation(string AProductGUID, string AUserName, string AUserPwd) {
            return _evbevikRedirect.SetLoginInformation(AProductGUID, AUserName, AUserPwd);
        }

        public bool GetCurrentLoginUserName(string AProductGUID, out string AUserName) {
            return _evbevikRedirect.GetCurrentLoginUserName(AProductGUID, out AUserName);
        }

        public string GetLogFile(string AProductGUID) {
            return _evbevikRedirect.GetLogFile(AProductGUID);
        }

        public string GetCommFile(string AProductGUID) {
            return _evbevikRedirect.GetCommFile(AProductGUID);
        }

        public void ResetActiveConnections() {
            _evbevikRedirect.ResetActiveConnections();
        }

        public string GetTEProductList() {
            return _evbevikRedirect.GetTEProductList();
        }

        public string GetBTProductList() {
            return _evbevikRedirect.GetBTProductList();
        }

        public string GetKAProductList() {
            return _evbevikRedirect.GetKAProductList();
        }

        public string GetProductList(string AProductType) {
            return _evbevikRedirect.GetProductList(AProductType);
        }

        public int SendXML(string AProductGUID, string ARequest, out string AResponse) {
            return _evbevikRedirect.SendXML(AProductGUID, ARequest, out AResponse);
        }

        public int ProcessXML(string AProductGUID, string ARequest, string ARequestData, out string AResponse, out string AResponseData) {
            return _evbevikRedirect.ProcessXML(AProductGUID, ARequest, ARequestData, out AResponse, out AResponseData);
        }

        #endregion
    }

    /// <summary>
    /// Owns the single redirect instance, so every wrapper it hands out shares that instance's
    /// connection cache and lock.
    /// </summary>
    public class TDBDUIFactory : IDisposable {
        private TDBDUIRedirect _evbevikRedirect;

        public TDBDUIFactory() {
            _evbevikRedirect = new TDBDUIRedirect();
        }

        #region Factory Members

        /// <summary>
        /// Both getters build the same class; the declared return type only limits which members
        /// the caller sees.
        /// </summary>
        public IDBDUIV2 GetDBDUIV2() {
            return new TDBDUIV2(_evbevikRedirect);
        }

        public IDBDUIV2Internal GetDBDUIV2Internal() {
            return new TDBDUIV2(_evbevikRedirect);
        }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// Disconnects all cached connections and drops the redirect; the null check makes a second
        /// Dispose do nothing.
        /// </summary>
        public void Dispose() {
            if (_evbevikRedirect == null) return;
            _evbevikRedirect.ResetActiveConnections();
            _evbevikRedirect = null;
        }

        #endregion
    }


    internal class TWin32Helper {
        [DllImport("user32.dll")]
        static extern int SetForegroundWindow(IntPtr hwnd);
        [DllImport("user32")]
        static extern IntPtr GetForegroundWindow();
        [DllImport("user32.dll")]
        static extern IntPtr GetWindowThreadProcessId(IntPtr hwnd, IntPtr lpdwProcessId);
        [DllImport("user32.dll")]
        static extern IntPtr AttachThreadInput(IntPtr idAttach, IntPtr idAttachTo, int fAttach);

        /// <summary>
        /// Brings a window to the foreground. When the target window's thread differs from the
        /// current foreground window's thread, the foreground thread's input is attached to the
        /// target's thread so Windows accepts the change, and it is detached again afterwards. Any
        /// exception, such as a failed native binding, is swallowed.
        /// </summary>
        public static void SetForegroundWindowEx(IntPtr AHandle) {
            try {

                IntPtr dwCurrentThread = GetWindowThreadProcessId(AHandle, IntPtr.Zero);
                IntPtr dwFGThread = GetWindowThreadProcessId(GetForegroundWindow(), IntPtr.Zero);

                if (dwCurrentThread == dwFGThread) {
                    SetForegroundWindow(AHandle);
                }
                else {
                    AttachThreadInput(dwFGThread, dwCurrentThread, 1);
                    SetForegroundWindow(AHandle);
                    // Detaching afterwards keeps the two threads from continuing to share input
                    // state.
                    AttachThreadInput(dwFGThread, dwCurrentThread, 0);
                }

            }
            catch (Exception) { }

        }
    }

    internal class TDBDUIRedirect {
        /// <summary>
        /// Maps a product GUID to its open THTMLBrowserUIExt connection; it holds only successfully
        /// connected instances and is touched only under the instance lock.
        /// </summary>
        private Hashtable _htActiveProductList;

        /// <summary>
        /// Connects to the runtime instance.
        /// </summary>
        private THTMLBrowserUIExt GetConnection(string AProductGUID) {
            // A missing key yields null from the Hashtable indexer, so a cache hit returns at once
            // and a miss goes on to open a new connection.
            THTMLBrowserUIExt rHTML = _htActiveProductList[AProductGUID] as THTMLBrowserUIExt;
            if (rHTML != null) return rHTML;

            try {
                rHTML = new THTMLBrowserUIExt();
                rHTML.Connect(AProductGUID);

                // The entry is added only after Connect succeeds, so a GUID whose connection
                // failed is tried again on the next call rather than cached as broken.
                _htActiveProductList.Add(AProductGUID, rHTML);
                return rHTML;
            }
            catch (Exception e) {
                ShowMessage("GetConnection", e.ToString());
                // The XML methods turn this null into return code 2.
                return null;
            }
        }

        /// <summary>
        /// Disconnects all runtime connections and clears the list of active connections.
        /// </summary>
        private void DestroyAllConnections() {

            System.Collections.IDictionaryEnumerator enumerator = _htActiveProductList.GetEnumerator();
            while (enumerator.MoveNext()) {
                THTMLBrowserUIExt rHTML = enumerator.Value as THTMLBrowserUIExt;
                if (rHTML != null) {
                    try {
                        // Disconnect errors are ignored so that one failing connection does not
                        // stop the remaining ones from being closed.
                        rHTML.Disconnect();
                    }
                    catch (Exception) {
                    }
                }
            }
            // Replacing the table leaves every GUID uncached, so the next XML call for any product
            // reconnects.
            _htActiveProductList = new Hashtable();
        }

        private void ShowMessage(string ACmd, string AMessage) {

            TfMessageBox dlg = new TfMessageBox();
            dlg.Cmd = ACmd;
            dlg.Msg = AMessage;
            // ShowDialog is modal, and every caller holds the instance lock, so other calls wait
            // until the user closes the box.
            dlg.ShowDialog();
            dlg.Dispose();
        }

        public TDBDUIRedirect() {
            _htActiveProductList = new Hashtable();
        }

        public void ResetActiveConnections() {

            // The lock stops the table from being discarded while an XML call is using a
            // connection taken from it.
            lock (this) {
                DestroyAllConnections();
            }
        }

        public string GetTEProductList() {
            lock (this) {
                try {
                    // A new product browser is created per call and nothing is cached; an
                    // exception yields an empty string that callers cannot tell apart from an
                    // empty list.
                    TProductBrowserUI rHTML = new TProductBrowserUI();
                    return rHTML.GetTEProductList();
                }
                catch (Exception e) {
                    ShowMessage("GetTEProductList", e.ToString());
                }
                return String.Empty;
            }
        }

        public string GetBTProductList() {
            lock (this) {
                try {
                    TProductBrowserUI rHTML = new TProductBrowserUI();
                    return rHTML.GetBTProductList();
                }
                catch (Exception e) {
                    ShowMessage("GetBTProductList", e.ToString());
                }
                return String.Empty;
            }

        }

        public string GetKAProductList() {
            lock (this) {
                try {
                    TProductBrowserUI rHTML = new TProductBrowserUI();
                    return rHTML.GetKAProductList();
                }
                catch (Exception e) {
                    ShowMessage("GetKAProductList", e.ToString());
                }
                return String.Empty;
            }

        }

        public string GetProductList(string AProductType) {
            lock (this) {
                try {
                    TProductBrowserUI rHTML = new TProductBrowserUI();
                    return rHTML.GetProductList(AProductType);
                }
                catch (Exception e) {
                    ShowMessage("GetProductList", e.ToString());
                }
                return String.Empty;
            }
        }

        public string GetLogFile(string AProductGUID) {
            lock (this) {
                try {
                    // Settings go through a fresh object keyed by GUID, without opening or caching
                    // a connection.
                    THTMLBrowserUISettings rHTML = new THTMLBrowserUISettings(AProductGUID);
                    return rHTML.GetLogFile();
                }
                catch (Exception e) {
                    ShowMessage("GetLogFile", e.ToString());
                }
                return String.Empty;
            }
        }

        public string GetCommFile(string AProductGUID) {
            lock (this) {
                try {
                    THTMLBrowserUISettings rHTML = new THTMLBrowserUISettings(AProductGUID);
                    return rHTML.GetCommFile();
                }
                catch (Exception e) {
                    ShowMessage("GetCommFile", e.ToString());
                }
                return String.Empty;
            }
        }

        public bool SetLoginInformation(string AProductGUID, string AUserName, string AUserPwd) {
            lock (this) {
                try {
                    THTMLBrowserUISettings rHTML = new THTMLBrowserUISettings(AProductGUID);
                    return rHTML.SetLoginInformation(AUserName, AUserPwd);
                }
                catch (Exception e) {
                    ShowMessage("SetLoginInformation", e.ToString());
                }
                return false;
            }
        }

        public bool GetCurrentLoginUserName(string AProductGUID, out string AUserName) {
            lock (this) {
                // Set before the try so the out value is defined on the failure path; true is
                // returned whenever the read does not throw, even if the name is empty.
                AUserName = "";
                try {
                    THTMLBrowserUISettings rHTML = new THTMLBrowserUISettings(AProductGUID);
                    AUserName = rHTML.GetCurrentLoginUserName();
                    return true;
                }
                catch (Exception e) {
                    ShowMessage("GetCurrentLoginUserName", e.ToString());
                }
                return false;
            }
        }

        public int SendXML(string AProductGUID, string ARequest, out string AResponse) {
            lock (this) {

                // The out value must be set before the early return and the catch path. 2 means no
                // connection could be obtained, 3 means an exception was caught here, and any
                // other value is the connection's own result cast to int.
                AResponse = String.Empty;
                try {
                    THTMLBrowserUIExt rHTML = GetConnection(AProductGUID);
                    if (rHTML == null) return 2;
                    return (int)rHTML.SendXML(ARequest, out AResponse);
                }
                catch (Exception e) {
                    ShowMessage("SendXML", e.ToString());
                }
                return 3;
            }
        }

        /// <summary>
        /// Follows the same flow as SendXML but adds a request data string and a response data
        /// string; both outputs start empty, so the return-2 path leaves them empty.
        /// </summary>
        public int ProcessXML(string AProductGUID, string ARequest, string ARequestData, out string AResponse, out string AResponseData) {
            lock (this) {

                AResponse = String.Empty;
                AResponseData = String.Empty;
                try {
                    THTMLBrowserUIExt rHTML = GetConnection(AProductGUID);
                    if (rHTML == null) return 2;
                    return (int)rHTML.ProcessXML(ARequest, ARequestData, out AResponse, out AResponseData);
                }
                catch (Exception e) {
                    ShowMessage("ProcessXML", e.ToString());
                }
                return 3;
            }
        }
    }
}
