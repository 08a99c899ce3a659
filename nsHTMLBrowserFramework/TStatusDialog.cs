/*
 * Builds a small centered status window, without close box or taskbar entry, holding a label above
 * a progress bar inside a panel that fills it; these controls are internal so other code in the
 * assembly sets the text and progress.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace nsHTMLBrowserFramework
{
  /// <summary>
  /// Zeigt den Fortschritt der Produktkommunikation, wenn der Aufrufer keinen OnState-Handler gesetzt hat.
  /// </summary>
  internal class TStatusDialog : System.Windows.Forms.Form
  {
    private System.ComponentModel.Container components = null;
    internal Panel pStatus;
    internal Label lStatus;
    internal ProgressBar pbStatus;

    public TStatusDialog()
    {
      //
      // Erforderlich für die Windows Form-Designerunterstützung
      //
      InitializeComponent();
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing && components != null)
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    #region Windows Form Designer generated code
    private void InitializeComponent()
    {
      this.pStatus = new Panel();
      this.lStatus = new Label();
      this.pbStatus = new ProgressBar();
      this.pStatus.SuspendLayout();
      this.SuspendLayout();
      //
      // pStatus
      //
      this.pStatus.Controls.Add(this.lStatus);
      this.pStatus.Controls.Add(this.pbStatus);
      this.pStatus.Dock = DockStyle.Fill;
      this.pStatus.Name = "pStatus";
      this.pStatus.TabIndex = 0;
      //
      // lStatus
      //
      this.lStatus.Font = new Font("Verdana", 8F);
      this.lStatus.Location = new Point(12, 12);
      this.lStatus.Name = "lStatus";
      this.lStatus.Size = new Size(336, 20);
      this.lStatus.TabIndex = 0;
      this.lStatus.TextAlign = ContentAlignment.MiddleLeft;
      //
      // pbStatus
      //
      this.pbStatus.Location = new Point(12, 40);
      this.pbStatus.Name = "pbStatus";
      this.pbStatus.Size = new Size(336, 16);
      this.pbStatus.TabIndex = 1;
      //
      // TStatusDialog
      //
      this.AutoScaleBaseSize = new Size(5, 13);
      this.ClientSize = new Size(360, 68);
      this.ControlBox = false;
      this.Controls.Add(this.pStatus);
      this.FormBorderStyle = FormBorderStyle.FixedDialog;
      this.Name = "TStatusDialog";
      this.ShowInTaskbar = false;
      this.StartPosition = FormStartPosition.CenterScreen;
      this.Text = "HTML.Browser.Framework";
      this.pStatus.ResumeLayout(false);
      this.ResumeLayout(false);
    }
    #endregion
  }
}
