/*
 * Hosts a hidden web browser whose navigations are intercepted by target frame name, so that links
 * can open files externally, be saved through a save dialog, be handed to the parent dialog, or
 * signal the parent with a window message. HTTP resources are fetched with WebClient into a temp
 * file before being opened or copied, and local paths are used directly. The constructor takes the
 * configuration, the log and the parent dialog; these fields are read later by the navigation
 * handlers.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Net;
using System.Diagnostics;
using System.Web;

using nsHTMLBrowserFramework.nsConfig;
using nsHTMLBrowserFramework.Sourcen;
using nsAWS.nsWebBrowser;


namespace nsHTMLBrowserFramework
{
    internal class TBackgroundBrowserDialog : Form
    {
        /// <summary>
        /// Target names compared against the value parsed from the navigation's target frame name.
        /// </summary>
        const String TARGET_EXTERN      = "EXTERN";
        const String TARGET_RESULT      = "RESULT";
        const String TARGET_SAVEDLG     = "SAVEDLG";
        const String TARGET_EXTERNPOST  = "EXTERN_POST";
        const String cSAVEDLG_PROPERTY_FILTER = "Filter";

        private TWebBrowserExt _wbeBackground;
        private System.ComponentModel.IContainer components;

        private TConfigData _cdConfig;
        private TLog _lLog;
        private TBrowserDialog _bdParentDialog;
	    
        //-----------------------------------------------------
        private void ShellExecute(String AFileName)
        {
             Process process = new Process();
        // The name is URL-decoded first, so escaped characters in paths or URLs reach the shell in
        // their plain form.
        process.StartInfo.FileName = HttpUtility.UrlDecode(AFileName, Encoding.UTF8);
        process.StartInfo.Verb = "open";
        process.StartInfo.CreateNoWindow = false;
        // Shell execution lets the system open the file or URL with its associated application;
        // disposing afterwards frees only the Process object, not the started program.
        process.StartInfo.UseShellExecute = true; 
        process.Start(); 
        process.Dispose();
        }

        //-----------------------------------------------------
        private Boolean IsValidNoDownloadExt(String AExtension)
        {
            String lsNoGoDownloadExts = _cdConfig.ConnectionNoGoDownloadExtensions;

            if (lsNoGoDownloadExts == null)
                return false;
      
            if (lsNoGoDownloadExts.Length == 0)
                return false;

            if (AExtension == null)
                return false;

            if (AExtension.Length == 0)
                return false;

            // Example: list ".PDF;.DOC" and extension ".pdf" upper-case to ".PDF", which is found,
            // so the result is true.
            if (lsNoGoDownloadExts.ToUpper().IndexOf(AExtension.ToUpper()) > -1)
                return true;

            return false;
        }

        //-----------------------------------------------------
        private void DownloadAndExecute(UriBuilder AUrl)
        {
            FileInfo File = new FileInfo(AUrl.Path);
            // A scheme starting with HTTP covers both http and https; only listed extensions are
            // downloaded first, other web URLs go straight to the shell.
            if ((AUrl.Scheme.ToUpper().IndexOf("HTTP") == 0) && IsValidNoDownloadExt(File.Extension))   
            { 
                String lsTempFileName = Path.GetTempFileName();

                // On success the name now carries the URL's extension, so the shell picks the
                // matching application.
                if (DownloadFile(AUrl, ref lsTempFileName))
                    ShellExecute(lsTempFileName);
            }
            else
                if (AUrl.Scheme.ToUpper().IndexOf("HTTP") == 0) 
                    ShellExecute(AUrl.ToString());
                else
                    ShellExecute(File.FullName);

        }

        //-----------------------------------------------------
        private void DownloadAndSave(UriBuilder AUrl, Dictionary<String, String> AIProperties)
        {
            FileInfo File = new FileInfo(HttpUtility.UrlDecode(AUrl.Path, Encoding.UTF8));
            SaveFileDialog lsdSaveDialog = new SaveFileDialog
            {
                Title       = "Speichern unter...",
                FileName    = File.Name,
            };

            // Each property from the target (for example Filter) is applied by name to the dialog
            // before it is shown.
            foreach (KeyValuePair<String, String> lFileDlgProperty in AIProperties)
            {
                lsdSaveDialog.TrySetProperty(lFileDlgProperty.Key, lFileDlgProperty.Value, _lLog);
            }

            // Cancelling the dialog ends here without any download.
            if (lsdSaveDialog.ShowDialog() != DialogResult.OK)
                return;

            if (AUrl.Scheme.ToUpper().IndexOf("HTTP") == 0)
            {
                String lsTempFileName = Path.GetTempFileName();

                if (DownloadFile(AUrl, ref lsTempFileName))
                    System.IO.File.Copy(lsTempFileName, lsdSaveDialog.FileName, true);
                // The temp file is removed whether or not the download and copy succeeded.
                System.IO.File.Delete(lsTempFileName);
            }
            else
                System.IO.File.Copy(File.FullName, lsdSaveDialog.FileName, true);
        }

        //-----------------------------------------------------
        private Boolean DownloadFile(UriBuilder AUrl, ref String ATempFileName)
        {
            try
            {
                WebClient lwc = new WebClient();
                byte[] lbDownloadStream = lwc.DownloadData(AUrl.ToString());

                if (lbDownloadStream == null)
                    return false;
                
                MemoryStream lmsStream = new MemoryStream(lbDownloadStream);
                
                try
                {
                    // Open mode works because Path.GetTempFileName already created the empty file.
                    FileStream lfsStream = new FileStream(ATempFileName, FileMode.Open);
                    try
                    {
                        lmsStream.WriteTo(lfsStream);
                    }
                    finally
                    {
                        lfsStream.Close();
                    }

                    FileInfo liInfo = new FileInfo(AUrl.Path);
                    String lsNewFile = ATempFileName + liInfo.Extension;

                    // Example: temp "tmp1A.tmp" and path "/docs/a.pdf" become "tmp1A.tmp.pdf".
                    File.Move(ATempFileName, lsNewFile);
                    ATempFileName = lsNewFile;

                    return true;
                }
                finally
                {
                    lmsStream.Close();
                }
            }
            catch (System.Exception e)
            {
                _lLog.WriteEntry("Fehler [" + e.ToString() + "] beim verarbeiten eine Server-Download-Request [" + AUrl.ToString() + "]", TLogState.uilFailure);
            }

            return false;
        }

        //-----------------------------------------------------
        private void Background_OnBeforeNavigate(Object sender, TDWebBrowserExt_OnBeforeNavigateEventArg e)
        {
            // Navigation proceeds by default; only handled targets cancel it.
            e.Cancel = false;

            if (e.Url == null)
                return;

            TTargetInfo lTarget = new TTargetInfo(e.TargetFrameName);

            switch (lTarget.Target)
            { 
                // EXTERN, RESULT and SAVEDLG cancel the hidden browser's own navigation after
                // handling the URL elsewhere.
                case TARGET_EXTERN      : this.DownloadAndExecute(e.Url);
                                          e.Cancel = true;
                                          break;

                case TARGET_RESULT      : _bdParentDialog.NavigateInternal(e, null);
                                          e.Cancel = true;
                                          break;

                case TARGET_SAVEDLG     : this.DownloadAndSave(e.Url, lTarget.Properties);                                          
                                          e.Cancel = true;
                                          break;

                // EXTERN_POST only notifies the parent by a posted message and leaves the
                // navigation running in this browser.
                case TARGET_EXTERNPOST  : TBrowserDialog.PostMessage(_bdParentDialog.Handle, TBrowserDialog.WM_EXTERNPOST, new IntPtr(0), new IntPtr(0));
                                          break;
            }
        }

        //-----------------------------------------------------
        private void Background_OnTitleChange(object sender, String ATitleText, Icon ATitleIcon)
        {
            // Mirrors the hidden browser's page title and icon onto this form.
            this.Text = ATitleText;

            if (ATitleIcon != null)
                this.Icon = ATitleIcon;
        }

        //-----------------------------------------------------
        internal TBackgroundBrowserDialog(TConfigData AIConfig, TLog AILog, TBrowserDialog AIParentDialog)
        {
            // InitializeComponent wires the browser event handlers, which rely on the fields set
            // just after it.
            InitializeComponent();

            _cdConfig = AIConfig;
            _lLog = AILog;
            _bdParentDialog = AIParentDialog;

            this.Icon = AIParentDialog.Icon;
        }

        //-----------------------------------------------------
        internal TWebBrowserExt BackgroundWebbrowser
        {
            get
            {
                return _wbeBackground;
            }
        }
        
        //-----------------------------------------------------
        #region Code generated by the Windows Forms Designer

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
                components.Dispose();

            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
   this._wbeBackground = new nsAWS.nsWebBrowser.TWebBrowserExt();
   this.SuspendLayout();
   // 
   // _wbeBackground
   // 
   this._wbeBackground.BlockContextMenu = true;
   this._wbeBackground.BlockNewWindow = false;
   this._wbeBackground.Dock = System.Windows.Forms.DockStyle.Fill;
   this._wbeBackground.Location = new System.Drawing.Point(0, 0);
   this._wbeBackground.Name = "_wbeBackground";
   this._wbeBackground.RegisterAsTopLevelBrowser = false;
   this._wbeBackground.Size = new System.Drawing.Size(616, 397);
   this._wbeBackground.TabIndex = 1;
   this._wbeBackground.OnTitleChange += new nsAWS.nsWebBrowser.TDWebBrowserExt_OnTitleChange(this.Background_OnTitleChange);
   this._wbeBackground.OnBeforeNavigate += new nsAWS.nsWebBrowser.TDWebBrowserExt_OnBeforeNavigateHandler(this.Background_OnBeforeNavigate);


   // 
   // TBackgroundBrowserDialog
   // 
   this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
   this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
   this.ClientSize = new System.Drawing.Size(616, 397);
   this.Controls.Add(this._wbeBackground);
   this.MinimizeBox = false;
   this.Name = "TBackgroundBrowserDialog";
   this.ShowInTaskbar = false;
   this.ResumeLayout(false);
        }
        #endregion

        //-----------------------------------------------------
    }
}
