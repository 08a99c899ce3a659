/*
 * A fixed-size error dialog that names a failed command. The caller sets Cmd and Msg before
 * showing it. On Load the label is rebuilt from Cmd, Details opens a standard message box with
 * Msg, and OK closes the form.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace nsEVBEVIK.nsRedirect {
  internal class TfMessageBox : System.Windows.Forms.Form
  {
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private Container components;
    private Label lMsg;
    private Button bDetails;
    private Button bOK;
    public string Cmd = string.Empty;
    public string Msg = string.Empty;

    public TfMessageBox()
    {
      //
      // Required for Windows Form Designer support
      //
      InitializeComponent();
    }

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if(disposing) {
        if(components != null) {
          components.Dispose();
        }
      }
      base.Dispose(disposing);
    }

    #region Windows Form Designer generated code
    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.lMsg = new Label();
      this.bDetails = new Button();
      this.bOK = new Button();
      this.SuspendLayout();
      //
      // lMsg
      //
      this.lMsg.Location = new Point(16, 16);
      this.lMsg.Name = "lMsg";
      this.lMsg.Size = new Size(464, 48);
      this.lMsg.TabIndex = 0;
      this.lMsg.Text = "Es ist bei der Ausführung des Befehls [\" + Cmd + \"] ein Fehler aufgetretten.";
      this.lMsg.TextAlign = ContentAlignment.MiddleCenter;
      //
      // bDetails
      //
      this.bDetails.Location = new Point(368, 80);
      this.bDetails.Name = "bDetails";
      this.bDetails.Size = new Size(112, 23);
      this.bDetails.TabIndex = 1;
      this.bDetails.Text = "Details";
      this.bDetails.Click += new EventHandler(this.bDetails_Click);
      //
      // bOK
      //
      this.bOK.DialogResult = DialogResult.Cancel;
      this.bOK.Location = new Point(256, 80);
      this.bOK.Name = "bOK";
      this.bOK.Size = new Size(104, 23);
      this.bOK.TabIndex = 1;
      this.bOK.Text = "OK";
      this.bOK.Click += new EventHandler(this.bOK_Click);
      //
      // TfMessageBox
      //
      this.AcceptButton = this.bOK;
      this.AutoScaleBaseSize = new Size(5, 13);
      this.CancelButton = this.bOK;
      this.ClientSize = new Size(490, 112);
      this.Controls.Add(this.bOK);
      this.Controls.Add(this.bDetails);
      this.Controls.Add(this.lMsg);
      this.FormBorderStyle = FormBorderStyle.FixedDialog;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "TfMessageBox";
      this.StartPosition = FormStartPosition.CenterScreen;
      this.Text = "EVBEVIK.Redirect.NET Fehler";
      this.Load += new EventHandler(this.TfMessageBox_Load);
      this.VisibleChanged += new EventHandler(this.TfMessageBox_VisibleChanged);
      this.ResumeLayout(false);
    }
    #endregion

    private void TfMessageBox_VisibleChanged(object sender, System.EventArgs e) {
      // This runs only when the form turns visible, not when it is hidden, and then passes its
      // handle to the helper.
      if(this.Visible) {
        TWin32Helper.SetForegroundWindowEx(this.Handle);
      }
    }

    private void TfMessageBox_Load(object sender, System.EventArgs e) {
      // Cmd is read only here, so it must be set before the form is first shown.
      this.lMsg.Text = "Es ist bei der Ausführung des Befehls [" + this.Cmd + "] ein Fehler aufgetretten.";
    }

    private void bOK_Click(object sender, System.EventArgs e) {
      this.Close();
    }

    private void bDetails_Click(object sender, System.EventArgs e) {
      // The dialog owns this box and lends it its title as caption.
      MessageBox.Show(this, this.Msg, this.Text);
    }
  }
}
