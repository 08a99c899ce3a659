using System;
using System.IO.IsolatedStorage;
using System.Security;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Net.Mime;
using System.Web;

using nsXMLServer.nsClientFramework;
using nsHTMLBrowserFramework.nsConfig;
using nsHTMLBrowserFramework.Sourcen;

namespace nsHTMLBrowserFramework {
  /// <summary>
  /// Hauptklasse des HTMLBrowserFrameworks
  /// </summary>
  public class THTMLBrowserUIExt : THTMLBrowserUI {
    /// <summary>
    /// Konstruktor der THTMLBrowserUI Klasse. Führt die notwendigen Initialisierungen durch.
    /// </summary>
    public THTMLBrowserUIExt() : base() { }

    /// <summary>
    /// Anfrage an das Produkt (TE, BT, KA) senden
    /// </summary>
    /// <param name="ARequest">Anfragedaten im XML-Format</param>
    /// <param name="AResponse">Antwortdaten vom Produkt</param>
    /// <returns>Status wie die Anfrage verarbeitet wurde</returns>
    public THTMLBrowserUIState SendXML(String ARequest, out String AResponse) {
      // Same preconditions and error wrapping as ProcessXML, but without status reporting.
      if (_hbBrowser == null)
        throw new THTMLBrowserUIException("Es ist keine Verbindung zu einem Produkt geöffnet");

      try {
        NamedPermissionSet permSet = new NamedPermissionSet("FullTrust");
        permSet.Assert();

        try {
          // Full trust is asserted only for the duration of this call.
          return _hbBrowser.SendXML(ARequest, out AResponse);
        }
        finally {
          CodeAccessPermission.RevertAssert();
        }
      }
      catch (Exception e) {
        // Every failure, including one from the assert, reaches the caller as
        // THTMLBrowserUIException with the original as inner exception.
        throw new THTMLBrowserUIException("Fehler bei der Verarbeitung der Anfrage", e);
      }
    }
  }
}
