/*
 * Hosts an embedded web browser whose page navigations are sent to a server through ICommunication
 * rather than fetched by the browser itself. OnBeforeNavigate cancels the browser's own request
 * and calls NavigateInternal, which runs ExecuteXML and passes the result to ProcessResponse. An
 * HTML result is stored and rendered later through a WM_LOADRESPONSE message the form posts to
 * itself. A non-HTML result, or any state other than uisOkay, closes the form. Closing is first
 * turned into up to three CLOSEDIALOG server requests, and the flag _bNavigateToSite is shared by
 * all handlers to block overlapping navigations. Window geometry is read from the config on load
 * and written back on every move and on close.
 */
using System;
using nsHTMLBrowserFramework.Sourcen;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Web;
using System.IO;
using System.Text;

namespace nsHTMLBrowserFramework
{
	internal class TBrowserDialog : System.Windows.Forms.Form
	{
      #region Window Callback Data
      /// <summary>
      /// Private window message ids just above WM_USER (1024). The form posts them to its own
      /// handle, and WndProc handles them once the current event handler has returned.
      /// </summary>
      private const int  WM_LOADRESPONSE = 1025;
      private const int  WM_NEWREQUEST   = 1026;
      /// <summary>
      /// Internal, so other classes in the assembly can post it; WndProc answers it by showing the
      /// background browser dialog.
      /// </summary>
      internal const int WM_EXTERNPOST   = 1027;
      /// <summary>
      /// Request ids sent as the REQUESTID parameter through SendParameterRequest.
      /// </summary>
      private const String SR_CLOSEDIALOG = "CLOSEDIALOG";
      private const String SR_EXTERNPOST  = "EXTERNPOST";
      [System.Runtime.InteropServices.DllImport("user32.dll")]
      internal static extern bool PostMessage(IntPtr hWnd, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)] int Msg, IntPtr wParam, IntPtr lParam);
      [System.Runtime.InteropServices.DllImport("user32.dll")]
      private static extern bool DestroyIcon(IntPtr hIcon);
      #endregion

      /// <summary>
      /// While true, each close attempt is cancelled and turned into a server close request. It is
      /// set to false just before a close that must go through.
      /// </summary>
      private bool _bCloseQuery = true;
      /// <summary>
      /// True while a server round trip or page load is running. OnBeforeNavigate cancels every
      /// navigation while it is set, and the timer animates the progress bar.
      /// </summary>
      private bool _bNavigateToSite = false;
		private int  _iCloseCounter = 0; // Abbruch nach drei Versuchen
      /// <summary>
      /// Fragment without its leading '#'. It is jumped to after the next rendered response and
      /// then cleared.
      /// </summary>
      private String _sResponseAnchor = String.Empty;
      private String _sRequestId = String.Empty;
      private THTMLBrowserUIState _uiState = THTMLBrowserUIState.uisNoServerResponse;
      /// <summary>
      /// Current server response, owned by the form and closed before it is replaced. After a
      /// non-HTML reply closes the form, it holds that final reply for callers of Response.
      /// </summary>
      private nsXMLServer.nsClientFramework.TXSResponse _xsResponse = null;
      /// <summary>
      /// Rendered once, the first time the form becomes visible, then set to null.
      /// </summary>
      private nsXMLServer.nsClientFramework.TXSResponse _xsResponseStart = null;
      private String _sStartUrl = "about:blank";
      private ICommunication _uiComm = null;
      private nsHTMLBrowserFramework.nsConfig.TConfigData _uiCnf = null;
      private TLog _uiLog = null;
      
      private TBackgroundBrowserDialog _bbdBackgroundBrws = null;
      private nsAWS.nsWebBrowser.TWebBrowserExt _wbeWebBrowser;
      private System.Windows.Forms.StatusBar _sbStatusBar;
      private System.Windows.Forms.ProgressBar _pbProgress;
      private System.Windows.Forms.StatusBarPanel _sbpText;
      private System.Windows.Forms.Timer _timProcress;
      private System.Windows.Forms.StatusBarPanel _sbpWB;
      private System.Windows.Forms.StatusBarPanel _sbpXS;
      private System.ComponentModel.IContainer components;

      private void InitializeComponent()
      {
			this.components = new System.ComponentModel.Container();
			this._wbeWebBrowser = new nsAWS.nsWebBrowser.TWebBrowserExt();
			this._sbStatusBar = new System.Windows.Forms.StatusBar();
			this._sbpText = new System.Windows.Forms.StatusBarPanel();
			this._sbpWB = new System.Windows.Forms.StatusBarPanel();
			this._sbpXS = new System.Windows.Forms.StatusBarPanel();
			this._pbProgress = new System.Windows.Forms.ProgressBar();
			this._timProcress = new System.Windows.Forms.Timer(this.components);
			((System.ComponentModel.ISupportInitialize)(this._sbpText)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this._sbpWB)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this._sbpXS)).BeginInit();
			this.SuspendLayout();
			// 
			// _wbeWebBrowser
			// 
			this._wbeWebBrowser.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this._wbeWebBrowser.BlockContextMenu = true;
			this._wbeWebBrowser.BlockNewWindow = false;
			this._wbeWebBrowser.Location = new System.Drawing.Point(0, 0);
			this._wbeWebBrowser.Name = "_wbeWebBrowser";
			this._wbeWebBrowser.RegisterAsTopLevelBrowser = false;
			this._wbeWebBrowser.Size = new System.Drawing.Size(616, 368);
			this._wbeWebBrowser.TabIndex = 0;
			this._wbeWebBrowser.OnTitleChange += new nsAWS.nsWebBrowser.TDWebBrowserExt_OnTitleChange(this._wbeWebBrowser_OnTitleChange);
			this._wbeWebBrowser.OnNavigateComplete += new nsAWS.nsWebBrowser.TDWebBrowserExt_OnNavigateComplete(this._wbeWebBrowser_OnNavigateComplete);
			this._wbeWebBrowser.OnBeforeNavigate += new nsAWS.nsWebBrowser.TDWebBrowserExt_OnBeforeNavigateHandler(this._wbeWebBrowser_OnBeforeNavigate);
			this._wbeWebBrowser.OnNewWindow += new nsAWS.nsWebBrowser.TDWebBrowserExt_OnNewWindowHandler(this._wbeWebBrowser_OnNewWindow);
			// 
			// _sbStatusBar
			// 
			this._sbStatusBar.Location = new System.Drawing.Point(0, 381);
			this._sbStatusBar.Name = "_sbStatusBar";
			this._sbStatusBar.Panels.AddRange(new System.Windows.Forms.StatusBarPanel[] {
            this._sbpText,
            this._sbpWB,
            this._sbpXS});
			this._sbStatusBar.ShowPanels = true;
			this._sbStatusBar.Size = new System.Drawing.Size(616, 16);
			this._sbStatusBar.TabIndex = 1;
			// 
			// _sbpText
			// 
			this._sbpText.Name = "_sbpText";
			// 
			// _sbpWB
			// 
			this._sbpWB.Name = "_sbpWB";
			// 
			// _sbpXS
			// 
			this._sbpXS.Name = "_sbpXS";
			// 
			// _pbProgress
			// 
			this._pbProgress.Dock = System.Windows.Forms.DockStyle.Bottom;
			this._pbProgress.Location = new System.Drawing.Point(0, 365);
			this._pbProgress.Name = "_pbProgress";
			this._pbProgress.Size = new System.Drawing.Size(616, 16);
			this._pbProgress.Step = 5;
			this._pbProgress.TabIndex = 2;
			// 
			// _timProcress
			// 
			this._timProcress.Enabled = true;
			this._timProcress.Interval = 500;
			this._timProcress.Tick += new System.EventHandler(this._timProcress_Tick);
			// 
			// TBrowserDialog
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(616, 397);
			this.Controls.Add(this._pbProgress);
			this.Controls.Add(this._sbStatusBar);
			this.Controls.Add(this._wbeWebBrowser);
			this.Name = "TBrowserDialog";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Load += new System.EventHandler(this.TBrowserDialog_Load);
			this.VisibleChanged += new System.EventHandler(this.TBrowserDialog_VisibleChanged);
			this.Closing += new System.ComponentModel.CancelEventHandler(this.TBrowserDialog_Closing);
			((System.ComponentModel.ISupportInitialize)(this._sbpText)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this._sbpWB)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this._sbpXS)).EndInit();
			this.ResumeLayout(false);

      }

      /// <summary>
      /// Takes one of three paths: a failed state closes the form, HTML content is rendered, and
      /// any other content becomes the final Response and closes the form. The call time is shown
      /// as "XS:&lt;ms&gt;" only when communication logging is on.
      /// </summary>
      private void ProcessResponse(TimeSpan ACommunication, bool AHTMLContent, nsXMLServer.nsClientFramework.TXSResponse AResponse, String AFragment)
      {
         if (_uiCnf.ConnectionCommunicationLogging == true)
         {
            _sbpXS.Text = "XS:" + ACommunication.TotalMilliseconds;
         }

         // The previously held response is closed and the form closes without the close-request
         // handshake. AResponse itself is not stored.
         if (_uiState != THTMLBrowserUIState.uisOkay)
         {
            if (_xsResponse != null)
            {
               _xsResponse.Close();
            }
            _xsResponse = null;
            _bCloseQuery = false;
            this.Close();
            return;
         }

         if (AHTMLContent == true)
         {
            // The server answered with a page, so the close-attempt count starts over.
            this.ResetCloseCounter();
            this.LoadResponse(AResponse, AFragment);
            return;
         }

         // Non-HTML content ends the dialog. Callers read it through Response after the form has
         // closed.
         if (_xsResponse != null)
         {
            _xsResponse.Close();
         }
         _xsResponse = AResponse;
         _bCloseQuery = false;
         this.Close();
      }

      private void ResetCloseCounter() 
      {
         _iCloseCounter = 0;
      }

      /// <summary>
      /// Joins the URL query and the post data into one parameter string. For example, URL
      /// "...?a=1" with post "b=2" gives "a=1&amp;b=2". With no post data it gives "a=1", and with
      /// no query it gives the post data or an empty string.
      /// </summary>
      private String TransformParams(
         nsAWS.nsWebBrowser.TDWebBrowserExt_OnBeforeNavigateEventArg e)
      {
         String sRequestParams = e.PostData;
         if (sRequestParams == null)
         {
            sRequestParams = String.Empty;
         }
         String sQueryString   = e.Url.Query;
         if (sQueryString != null)
         {
            if (sQueryString.Length > 0) 
            {
               // Uri.Query includes the leading '?', which is removed here.
               if (sQueryString.IndexOf("?") == 0)
               {
                  sQueryString = sQueryString.Remove(0, 1);
               }

               if (sRequestParams.Length == 0)
               {
                  sRequestParams = sQueryString;
               }
               else 
               {
                  sRequestParams = sQueryString + "&" + sRequestParams;
               }
            }

         }
         return sRequestParams;
      }

      /// <summary>
      /// UpdateChanges setzt die UI in ein definiertes Verhalten.
      /// </summary>
      private void UpdateChanges() 
      {
         if (_bNavigateToSite == true)
         {
            _pbProgress.Value = 0;
            _sbpText.Text = "Navigate...";
         } 
         else
         {
            _pbProgress.Value = 0;
            _sbpText.Text = "Complete";
         }
      }

      /// <summary>
      /// The request is made from WndProc rather than inline, so a cancelled Closing handler
      /// returns first. The server's reply then decides whether the form closes.
      /// </summary>
      private void SendParameterRequest(String ARequestId)
      {
         _sRequestId = ARequestId;
         PostMessage(this.Handle, WM_NEWREQUEST, (IntPtr)0, (IntPtr)0);
      }

       /// <summary>
       /// Replaces the held response only when it is a different object, so passing the current one
       /// again does not close it. Rendering is deferred through WM_LOADRESPONSE.
       /// </summary>
       private void LoadResponse(nsXMLServer.nsClientFramework.TXSResponse AResponse, String AFragment) 
       {
          if (_xsResponse != AResponse)
          {
             if (_xsResponse != null)
             {
                _xsResponse.Close();
             }
             _xsResponse = AResponse;
          }

          if (AFragment != null)
          {
             if (AFragment.Length > 0)
             {
                // The fragment keeps its '#': "#top" becomes "top".
                _sResponseAnchor = AFragment.Substring(1);
             }
          }

          
          // Blocks new navigations until the browser reports that the stream has finished loading.
          _bNavigateToSite = true;
          this.UpdateChanges();
          PostMessage(this.Handle, WM_LOADRESPONSE, (IntPtr)0, (IntPtr)0);
       }

       /// <summary>
       /// Must be called before the form loads, because Load navigates to this URL.
       /// </summary>
       public void SetStartNavigateToUrl(String AUrl) 
       {
          _sStartUrl = AUrl;
       }

       public void SetStartResponse(nsXMLServer.nsClientFramework.TXSResponse AResponse)
       {
          _xsResponseStart  = AResponse;
       }

       public nsXMLServer.nsClientFramework.TXSResponse Response
       {
          get { return _xsResponse; }
       }

       public THTMLBrowserUIState HTMLBrowserState
       {
          get { return _uiState; }
       }

		/// <summary>
		/// AConfig must not be null, because LoadIconIfFrameMode1 and the background dialog read
		/// it. The background dialog receives this form as its owner.
		/// </summary>
		public TBrowserDialog(ICommunication AUIComm, 
         nsHTMLBrowserFramework.nsConfig.TConfigData AConfig,
         TLog                                        ALog)
		{
			//
			// Erforderlich für die Windows Form-Designerunterstützung
			//
			InitializeComponent();

         _uiComm            = AUIComm;
         _uiCnf             = AConfig;
         _uiLog             = ALog;
         LoadIconIfFrameMode1();
         _bbdBackgroundBrws = new TBackgroundBrowserDialog(_uiCnf, _uiLog, this);
		}

		/// <summary>
		/// Die verwendeten Ressourcen bereinigen.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (components != null) 
				{
					components.Dispose();
				}
             // The background dialog is not in components, so it is disposed here separately.
             if (_bbdBackgroundBrws != null)
             {
                _bbdBackgroundBrws.Dispose();
                _bbdBackgroundBrws = null;
             }
			}
			base.Dispose(disposing);
		}

		private void _wbeWebBrowser_OnBeforeNavigate(object sender, nsAWS.nsWebBrowser.TDWebBrowserExt_OnBeforeNavigateEventArg e)
		{
			// A server call or page load is still running, so this navigation is dropped.
			if (_bNavigateToSite == true)
			{
				e.Cancel = true;
				return;
			}

			// With no Url, a non-empty anchor name is handled as an in-page jump with no server
			// call. Anything else is left to the browser and counts as navigating until
			// OnNavigateComplete.
			if (e.Url == null)
			{
				if (e.AnchorName != "")
				{
					_wbeWebBrowser.GotoAnchor(e.AnchorName);
					_bNavigateToSite = false;
					e.Cancel = true;
					this.UpdateChanges();
					return;
				}
				_bNavigateToSite = true;
				e.Cancel = false;
				this.UpdateChanges();
				return;
			}

			// about:blank and mailto links go straight to the browser, compared
			// case-insensitively, and never reach the server.
			if (e.Url.ToString().ToUpper() == "ABOUT:BLANK")
			{
				e.Cancel = false;
				return;
			}

			if (e.Url.Scheme.Trim().ToUpper() == "MAILTO")
			{
				e.Cancel = false;
				return;
			}
		
			// The server call runs synchronously here. The browser's own request is cancelled, so
			// the page comes only from the server response.
			this.NavigateInternal(e, null);
			_bNavigateToSite = true;
			e.Cancel = true;
			this.UpdateChanges();
		}

		private void _wbeWebBrowser_OnNavigateComplete(object sender)
		{
			_bNavigateToSite = false;
			this.UpdateChanges();
		}

		private void _wbeWebBrowser_OnNewWindow(object sender, nsAWS.nsWebBrowser.TDWebBrowserExt_OnNewWindowEventArg e)
		{
         // The new window is opened inside the background browser dialog's browser object.
         e.PPDisp = _bbdBackgroundBrws.BackgroundWebbrowser.WebBrowserApplication;
			e.Cancel = false;
         _bNavigateToSite = false;
			this.UpdateChanges();
		}

		private void _wbeWebBrowser_OnTitleChange(object sender, string ATitelText, System.Drawing.Icon ATitelIcon)
		{
			this.Text = ATitelText;
			if (ATitelIcon != null)
			{
				this.Icon = ATitelIcon;
			}
		}

		/// <summary>
		/// Every 500 ms while navigating, the bar advances by 5. It reaches 100 after 20 ticks
		/// (about ten seconds) and then wraps to 0.
		/// </summary>
		private void _timProcress_Tick(object sender, System.EventArgs e)
		{
			if (_bNavigateToSite == true)
			{
				if (this._pbProgress.Value >= 100)
				{
					this._pbProgress.Value = 0;
					return;
				}
				this._pbProgress.PerformStep();
			}
		}

		/// <summary>
		/// The start URL is loaded and waited for before the Move handler is attached.
		/// ReadFensterPositionFromConfig then removes the handler while it applies the saved
		/// geometry, so its own moves are not written back.
		/// </summary>
		private void TBrowserDialog_Load(object sender, System.EventArgs e)
		{
			_bNavigateToSite = false;
			_iCloseCounter   = 0;
			_bCloseQuery     = true;
			this.UpdateChanges();
			_wbeWebBrowser.NavigateToURL(_sStartUrl);
			_wbeWebBrowser.WaitForReady();
         this.Move    += new EventHandler(this.TBrowserDialog_Move);
         this.ReadFensterPositionFromConfig();
		}

		private void TBrowserDialog_VisibleChanged(object sender, System.EventArgs e)
		{
			if (this.Visible == true)
			{
				TWin32Helper.SetForegroundWindowEx(this.Handle);
            if (_xsResponseStart != null)
            {
              try  
              {
                 // Cleared in finally so the start response is rendered at most once, even if
                 // LoadResponse throws.
                 LoadResponse(_xsResponseStart, "");
              }  
              finally
              {
                 _xsResponseStart = null;
              }
            }
			}
		}

		/// <summary>
		/// Attempts one to three are each cancelled and send a CLOSEDIALOG request. The fourth
		/// shows a message and lets the close go ahead. The window position is saved only when the
		/// close is not cancelled.
		/// </summary>
		private void TBrowserDialog_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			e.Cancel = false;
         if (_bCloseQuery == true)
         {
            _iCloseCounter += 1;
            if (_iCloseCounter <= 3)
            {
               SendParameterRequest(SR_CLOSEDIALOG);
					e.Cancel = true;
				}
            else
            {
               System.Windows.Forms.MessageBox.Show("Die Server-Verbindung konnte nicht korrekt beendet werden. Verbindung wird von Client abgebrochen !");
            }
			}
         if (e.Cancel == false)
         {
            this.WriteFensterPositionToConfig();
         }
      }

      /// <summary>
      /// Only runs in frame mode 1 with an IconPath value. Every failure, including an unsupported
      /// extension, is logged rather than thrown, so construction still completes.
      /// </summary>
      private void LoadIconIfFrameMode1()
      {
         if (_uiCnf.ConnectionFrameMode != "XMLServerFrameMode1")
         {
            return;
         }

         String sFilePath = _uiCnf.UserInterfaceValues["IconPath"] as String;
         if (sFilePath == null)
         {
            return;
         }
        
                  
         try
         {
            System.IO.FileInfo fi = new FileInfo(sFilePath);
            if (fi.Extension.ToUpper() == ".BMP")
            {
               // The icon keeps its own copy, so the bitmap (and its file) and the handle are released.
               using (Bitmap b = new Bitmap(sFilePath))
               {
                  IntPtr iH = b.GetHicon();
                  this.Icon = (Icon)Icon.FromHandle(iH).Clone();
                  DestroyIcon(iH);
               }
            }
            else if (fi.Extension.ToUpper() == ".ICO")
            {
               this.Icon = new Icon(sFilePath);
            }
            else
            {
               throw new Exception("File-Extension [" + fi.Extension + "] ungültig, für Icon");
            }

         }
         catch (Exception e)
         {
                     _uiLog.WriteEntry("Fehler [" + e.ToString () + "] in LoadIcon bei FrameMode1", TLogState.uilFailure);
         }
         
      }

      /// <summary>
      /// Compared case-insensitively against FormWindowState names, which
      /// WriteFensterPositionToConfig stores with ToString. Any other value gives Normal.
      /// </summary>
      private FormWindowState  GetWindowState()
      {
         switch (_uiCnf.FensterStatus.ToUpper())
         {
             case "MAXIMIZED" : return FormWindowState.Maximized  ;
             case "MINIMIZED" : return FormWindowState.Minimized  ;
             default          : return FormWindowState.Normal     ;
         }
      }

      private void SetWindowState()
      {
         this.WindowState = this.GetWindowState();
      }

      private void ReadFensterPositionFromConfig()
      {
         this.Move    -= new EventHandler(this.TBrowserDialog_Move);
         try 
         {
            this.StartPosition = FormStartPosition.WindowsDefaultLocation;
            // All four values at zero means no geometry was saved, so Windows picks the location.
            if ((_uiCnf.FensterPositionLeft == 0) &&
               (_uiCnf.FensterPositionTop == 0) &&
               (_uiCnf.FensterPositionWidth == 0) &&
               (_uiCnf.FensterPositionHeight == 0))
            {
              return;
            }

            // Starts at 0,0, takes the smallest screen origin, and adds up every screen's width
            // and height. For example, two 1920x1080 screens side by side give 0,0 with size
            // 3840x2160.
            Rectangle rSize = new Rectangle();
            foreach (Screen s in Screen.AllScreens)
            {
               if (rSize.X > s.Bounds.X)
               {
                  rSize.X = s.Bounds.X;
               }
               if (rSize.Y > s.Bounds.Y)
               {
                  rSize.Y = s.Bounds.Y;
               }
               rSize.Height = rSize.Height + s.Bounds.Height;
               rSize.Width  = rSize.Width + s.Bounds.Width;
            }

            Point pPoint = new Point(_uiCnf.FensterPositionLeft, _uiCnf.FensterPositionTop);
            // A saved top-left corner outside that area keeps the default location and applies
            // only the window state.
            if (rSize.Contains(pPoint) == false)
            {
               this.SetWindowState();
               return;	
            }

            this.StartPosition = FormStartPosition.Manual;
            this.Left          = _uiCnf.FensterPositionLeft;
            this.Top           = _uiCnf.FensterPositionTop;
            this.Width         = _uiCnf.FensterPositionWidth;
            this.Height        = _uiCnf.FensterPositionHeight;
            this.SetWindowState();
         }
         finally 
         {
            this.Move    += new EventHandler(this.TBrowserDialog_Move);
         }
      }
      
      private void WriteFensterPositionToConfig()
      {
         // Bounds are saved only in the Normal state, so maximized or minimized coordinates never
         // overwrite them. The state is always saved.
         if (this.WindowState == FormWindowState.Normal)
         {
            _uiCnf.FensterPositionLeft   = this.Left;
            _uiCnf.FensterPositionTop    = this.Top;
            _uiCnf.FensterPositionWidth  = this.Width;
            _uiCnf.FensterPositionHeight = this.Height;
         }
         _uiCnf.FensterStatus = this.WindowState.ToString();
      }
      private void TBrowserDialog_Move(object sender, System.EventArgs e)
      {
         if (_uiCnf == null)
         {
            return;
         }
         this.WriteFensterPositionToConfig();
      }

      /// <summary>
      /// Handles the three self-posted messages, then always passes the message to the base class.
      /// </summary>
      [System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name="FullTrust")]
      protected override void WndProc(ref Message m)
      {
         switch (m.Msg)
         {
             case WM_LOADRESPONSE:
               // Renders the held response's default entry stream, waits for it, jumps to a
               // pending anchor, and then clears that anchor. When logging is on, the render time
               // is shown as "WB:<ms>".
               DateTime dS = DateTime.Now;
               if (_uiCnf.ConnectionCommunicationLogging == true)
               {
                  _uiLog.WriteLastWebPage(_xsResponse.DefaultResponse.EntryData);
               }
               _wbeWebBrowser.NavigateToStream(_xsResponse.DefaultResponse.EntryData);
               _wbeWebBrowser.WaitForReady();
               if ((_sResponseAnchor != null) && (_sResponseAnchor.Length > 0))
               {
                  _wbeWebBrowser.GotoAnchor(_sResponseAnchor);
                  _sResponseAnchor = null;
               }
               TimeSpan tTime   = DateTime.Now - dS;
               if (_uiCnf.ConnectionCommunicationLogging == true)
               {
                  _sbpWB.Text = "WB:" + tTime.TotalMilliseconds;
               }
               break;
            case WM_NEWREQUEST:
               // For example, the form sends "SESSIONID=<id>&REQUESTID=CLOSEDIALOG" as a plain
               // parameter request.
               this.NavigateInternal(null, "SESSIONID=" + _uiComm.SessionId + "&REQUESTID=" + _sRequestId);
               break;
            case WM_EXTERNPOST:
               // Shown modally, then replaced with a fresh instance because the disposed one
               // cannot be shown again. The server is then told with an EXTERNPOST request.
               _bbdBackgroundBrws.ShowDialog(this);
               _bbdBackgroundBrws.Dispose();
               _bbdBackgroundBrws = new TBackgroundBrowserDialog(_uiCnf, _uiLog, this);
               this.SendParameterRequest(SR_EXTERNPOST);
               break;
         }
         base.WndProc (ref m);
      }

      /// <summary>
      /// Builds a server call from either a browser event or a plain parameter string. Multipart
      /// forms send their fields, and other browser requests send query and post data joined by
      /// TransformParams. Every call updates _uiState and passes the elapsed time to
      /// ProcessResponse.
      /// </summary>
      internal void NavigateInternal(nsAWS.nsWebBrowser.TDWebBrowserExt_OnBeforeNavigateEventArg AEventArgRequest,
                                     String                                                      AGetParamRequest) 
      {
         bool bHTMLContent;
         nsXMLServer.nsClientFramework.TXSResponse xsResponse;
         DateTime dTimeStart = DateTime.Now;
         String sFragment = "";
         if (AEventArgRequest != null)
         {
            // Kept so that LoadResponse can jump to this anchor after rendering.
            sFragment = AEventArgRequest.Url.Fragment;
            if (AEventArgRequest.IsMultiPartFormData == true)
            {
               _uiState = _uiComm.ExecuteXML(AEventArgRequest.PostDataEncoding, 
                  AEventArgRequest.ReadFormFields(),
                  out xsResponse, 
                  out bHTMLContent);
            }
            else 
            {
               _uiState = _uiComm.ExecuteXML(AEventArgRequest.PostDataEncoding, 
                  this.TransformParams(AEventArgRequest),
                  "", 
                  false,
                  out xsResponse, 
                  out bHTMLContent);
            }
         }
         else
         {
            _uiState = _uiComm.ExecuteXML(
               null,
               AGetParamRequest,
               "", 
               false,
               out xsResponse, 
               out bHTMLContent);
         }
         TimeSpan tTimeSpan = DateTime.Now - dTimeStart;
         this.ProcessResponse(tTimeSpan, bHTMLContent, xsResponse, sFragment);
      } 
	}
}
