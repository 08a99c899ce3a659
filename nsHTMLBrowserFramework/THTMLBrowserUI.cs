using System;
using System.Net.Mime;
using System.Reflection;
using System.Security;
using System.Security.Permissions;
using System.Threading;
using System.Web;
using System.Windows.Forms;

using nsXMLServer.nsClientFramework;

using nsHTMLBrowserFramework.Sourcen;
using nsHTMLBrowserFramework.nsConfig;


namespace nsHTMLBrowserFramework {
/// <summary>
/// Hauptklasse des HTMLBrowserFrameworks
/// </summary>
  public class THTMLBrowserUI {
    /// <summary>
    /// Instanz der Browserklasse
    /// </summary>
    internal THTMLBrowser _hbBrowser = null;

    /// <summary>
    /// Zeiger auf den Event-Handler für den OnState-Event
    /// </summary>
    private THTMLBrowserUIOnState _uiOnStateEvent = null;

    /// <summary>
    /// Eventhandler für den OnState-Event
    /// </summary>
    public event THTMLBrowserUIOnState OnState {
      // Lock-free add: the combined delegate is only stored if no other thread changed the field
      // in the meantime, otherwise the loop retries with the new value.
      add {
        THTMLBrowserUIOnState eventHandler;
        THTMLBrowserUIOnState currentHandler;
        do {
          eventHandler = _uiOnStateEvent;
          THTMLBrowserUIOnState newHandler = (THTMLBrowserUIOnState)Delegate.Combine(eventHandler, value);
          currentHandler = Interlocked.CompareExchange(ref _uiOnStateEvent, newHandler, eventHandler);
        } while (!ReferenceEquals(currentHandler, eventHandler));
      }
      // Same compare-and-swap loop as in add, so a concurrent add and remove cannot lose a
      // handler.
      remove {
        THTMLBrowserUIOnState eventHandler;
        THTMLBrowserUIOnState currentHandler;
        do {
          eventHandler = _uiOnStateEvent;
          THTMLBrowserUIOnState newHandler = (THTMLBrowserUIOnState)Delegate.Remove(eventHandler, value);
          currentHandler = Interlocked.CompareExchange(ref _uiOnStateEvent, newHandler, eventHandler);
        } while (!ReferenceEquals(currentHandler, eventHandler));
      }
    }

    /// <summary>
    /// Wird aufgerufen wenn die Quell-AppDomain entladen wird.
    /// </summary>
    /// <param name="sender">Absender</param>
    /// <param name="e">EventArgs</param>
    void CurrentDomain_DomainUnload(object sender, EventArgs e) {
      DisconnectInternal();
    }

    /// <summary>
    /// Wird aufgerufen wenn der Prozeß oder Thread terminiert.
    /// </summary>
    /// <param name="sender">Absender</param>
    /// <param name="e">EventArgs</param>
    void CurrentDomain_ProcessExit(object sender, EventArgs e) {
      DisconnectInternal();
    }

    /// <summary>
    /// Kapselt die Disconnectanfrage an die THTMLBrowserKlasse.
    /// Fängt alle Ausnahmen und wird ohne Rückmeldung verworfen.
    /// </summary>
    private void DisconnectInternal() {
      try {
        // Asserts full trust so that the disconnect also works when partially trusted callers are
        // on the stack; RevertAssert in finally ends the assertion again.
        NamedPermissionSet permSet = new NamedPermissionSet("FullTrust");
        permSet.Assert();

        try {
          if (_hbBrowser != null)
            _hbBrowser.Disconnect();
        }
        finally {
          // Cleared even after a failed disconnect, so a later Connect is not blocked.
          _hbBrowser = null;
          CodeAccessPermission.RevertAssert();
        }
      }
      catch (Exception) { }
    }

    #region Assembly Load and Resolve

    /// <summary>
    /// Event-Handler falls ein verwendetes Assembly nicht aufgelöst werden kann.
    /// </summary>
    /// <param name="sender">Wird von der AppDomain übergeben.</param>
    /// <param name="args">Wird von der AppDomain übergeben.</param>
    /// <returns>Gibt die Reflection.Assembly zurück.</returns>
    internal static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args) {
      // Loads missing assemblies from the shared installation folder of this framework version.
      // For example, a name "Foo, Version=..., Culture=neutral" becomes
      // "<CommonProgramFiles>\HTML.Browser.Framework\4.0.1\Foo.dll".
      try {
        String[] assemblyReferenceString = args.Name.Split(',');
        String installationFolder =  Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles) + @"\" + THTMLBrowserUIInfo.FrameworkName + @"\" + THTMLBrowserUIInfo.FrameworkVersion + @"\";
        String assemblyFileName = installationFolder + assemblyReferenceString[0].Trim() + ".dll";

        return Assembly.LoadFile(assemblyFileName);
      }
      catch (Exception) {
        // Returning null lets the runtime continue with its normal failure for unresolved
        // assemblies.
        return null;
      }
    }

    #endregion


    /// <summary>
    /// Konstruktor der THTMLBrowserUI Klasse. Führt die notwendigen Initialisierungen durch.
    /// </summary>
    public THTMLBrowserUI() {
      // Refuses to run outside the exact runtime checked in THTMLBrowserUIInfo, before any handler
      // is registered.
      if( !THTMLBrowserUIInfo.IsRequiredDotNetRuntimeAvailable() ) {
        throw new THTMLBrowserUIException("Die laufende Version Ihres .NET-Frameworks wird nicht unterstützt.");
      }

      NamedPermissionSet permSet = new NamedPermissionSet("FullTrust");
      permSet.Assert();

      try {
        // Removed first, so the static resolver stays registered once however many instances and
        // settings objects are created.
        AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(CurrentDomain_AssemblyResolve);
        AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);

        AppDomain.CurrentDomain.DomainUnload += new EventHandler(CurrentDomain_DomainUnload);
        // ThreadExit fires when a message loop thread ends, so the connection is also released
        // when the UI thread finishes.
        Application.ThreadExit += new EventHandler(CurrentDomain_ProcessExit);
      }
      finally {
        CodeAccessPermission.RevertAssert();
      }
    }

    /// <summary>
    /// Verbindung zum Produkt herstellen
    /// </summary>
    /// <param name="AProductGUID">System-weit eindeutigem Kenner des Produktes</param>
    public void Connect(String AProductGUID) {
      // Only one connection per instance; Disconnect has to be called before connecting to another
      // product.
      if (_hbBrowser != null)
        throw new THTMLBrowserUIException("Es ist bereits eine andere Verbindung geöffnet");

      try {
        NamedPermissionSet permSet = new NamedPermissionSet("FullTrust");
        permSet.Assert();

        try {
          _hbBrowser = new THTMLBrowser(this, AProductGUID);
          _hbBrowser.CheckRuntimeVersionInfos();
          // A connect reported as failed resets the instance, so the check below turns it into an
          // exception.
          if (!_hbBrowser.Connect(_uiOnStateEvent))
            _hbBrowser = null;
        }
        finally {
          CodeAccessPermission.RevertAssert();
        }
      }
      catch (Exception e) {
        // A browser that failed after construction is dropped, so a later Connect can try again.
        _hbBrowser = null;
        throw new THTMLBrowserUIException("Fehler beim herstellen der Verbindung zu dem gewählten Produkt", e);
      }

      if (_hbBrowser == null)
        throw new THTMLBrowserUIException("Fehler beim herstellen der Verbindung zu dem gewählten Produkt");
    }

    /// <summary>
    /// Verbindung zum Produkt beenden
    /// </summary>
    public void Disconnect() {
      // Calling Disconnect without an open connection does nothing.
      if (_hbBrowser == null)
        return;

      //Da Disconnect asynchron aufgerufen wird, sicherstellen, daß die Loginformationen auch im Logfile vorhanden sind.
      Thread.Sleep(2000);

      // The two-second wait before this blocks the calling thread on every disconnect.
      DisconnectInternal();
    }

    /// <summary>
    /// Anfrage an das Produkt (TE, BT, KA)
    /// </summary>
    /// <param name="ARequest">Art der Anfrage</param>
    /// <param name="ARequestData">Zubehöhrende Daten</param>
    /// <param name="AResponse">Art der Antwortdaten von Produkt</param>
    /// <param name="AResponseData">Antwortdaten vom Produkt</param>
    /// <returns>Status wie die Anfrage verarbeitet wurde</returns>
    public THTMLBrowserUIState ProcessXML(String ARequest, String ARequestData, out String AResponse, out String AResponseData) {
      if (_hbBrowser == null) {
        throw new THTMLBrowserUIException("Es ist keine Verbindung zu einem Produkt geöffnet");
      }

      try { 
        NamedPermissionSet permSet = new NamedPermissionSet("FullTrust");
        permSet.Assert();

        try {
          // The current OnState handlers are passed for each request, so handlers added after
          // Connect also receive status updates.
          return _hbBrowser.ProcessXML(_uiOnStateEvent, ARequest, ARequestData, out AResponse, out AResponseData);
        }
        finally {
          CodeAccessPermission.RevertAssert();
        }
      }
      catch (Exception e) {
        throw new THTMLBrowserUIException("Fehler bei der Verarbeitung der Anfrage", e);
      }
    }

  }
}
