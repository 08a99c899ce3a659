/*
 * Builds a fixed, centered login form with a user box and a '*'-masked password box; OK and
 * Abbrechen close it as DialogResult.OK or Cancel, also on Enter and Escape, and the internal
 * boxes let assembly code read the entries.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace nsHTMLBrowserFramework
{
  /// <summary>
  /// Fragt Benutzer und Passwort für den Login am Produkt ab, wenn noch keine gespeichert sind.
  /// </summary>
  internal class TLoginDialog : System.Windows.Forms.Form
  {
    private System.ComponentModel.Container components = null;
    private Label lUser;
    private Label lPwd;
    internal TextBox tbUser;
    internal TextBox tbPwd;
    private Button bOK;
    private Button bCancel;

    public TLoginDialog()
    {
      //
      // Erforderlich für die Windows Form-Designerunterstützung
      //
      InitializeComponent();
    }

    protected override void Dispose(bool disposing)
    {
      // components is never assigned here, so only base disposal does work.
      if (disposing && components != null)
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    #region Windows Form Designer generated code
    private void InitializeComponent()
    {
      this.lUser = new Label();
      this.lPwd = new Label();
      this.tbUser = new TextBox();
      this.tbPwd = new TextBox();
      this.bOK = new Button();
      this.bCancel = new Button();
      this.SuspendLayout();
      //
      // lUser
      //
      this.lUser.Location = new Point(16, 19);
      this.lUser.Name = "lUser";
      this.lUser.Size = new Size(80, 16);
      this.lUser.TabIndex = 0;
      this.lUser.Text = "Benutzer:";
      //
      // tbUser
      //
      this.tbUser.Location = new Point(104, 16);
      this.tbUser.Name = "tbUser";
      this.tbUser.Size = new Size(176, 20);
      this.tbUser.TabIndex = 1;
      //
      // lPwd
      //
      this.lPwd.Location = new Point(16, 51);
      this.lPwd.Name = "lPwd";
      this.lPwd.Size = new Size(80, 16);
      this.lPwd.TabIndex = 2;
      this.lPwd.Text = "Passwort:";
      //
      // tbPwd
      //
      this.tbPwd.Location = new Point(104, 48);
      this.tbPwd.Name = "tbPwd";
      this.tbPwd.PasswordChar = '*';
      this.tbPwd.Size = new Size(176, 20);
      this.tbPwd.TabIndex = 3;
      //
      // bOK
      //
      this.bOK.DialogResult = DialogResult.OK;
      this.bOK.Location = new Point(104, 84);
      this.bOK.Name = "bOK";
      this.bOK.Size = new Size(84, 23);
      this.bOK.TabIndex = 4;
      this.bOK.Text = "OK";
      //
      // bCancel
      //
      this.bCancel.DialogResult = DialogResult.Cancel;
      this.bCancel.Location = new Point(196, 84);
      this.bCancel.Name = "bCancel";
      this.bCancel.Size = new Size(84, 23);
      this.bCancel.TabIndex = 5;
      this.bCancel.Text = "Abbrechen";
      //
      // TLoginDialog
      //
      this.AcceptButton = this.bOK;
      this.AutoScaleBaseSize = new Size(5, 13);
      this.CancelButton = this.bCancel;
      this.ClientSize = new Size(296, 120);
      this.Controls.Add(this.lUser);
      this.Controls.Add(this.tbUser);
      this.Controls.Add(this.lPwd);
      this.Controls.Add(this.tbPwd);
      this.Controls.Add(this.bOK);
      this.Controls.Add(this.bCancel);
      this.FormBorderStyle = FormBorderStyle.FixedDialog;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "TLoginDialog";
      this.StartPosition = FormStartPosition.CenterScreen;
      this.Text = "Anmeldung am Produkt";
      this.ResumeLayout(false);
      this.PerformLayout();
    }
    #endregion
  }
}
