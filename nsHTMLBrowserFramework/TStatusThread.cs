using System;
using System.Collections;
using System.Drawing;

namespace nsHTMLBrowserFramework {
  /// <summary>
  /// Statusform für das HTMLBrowserFramework in einem eigenem Thread
  /// </summary>
  internal class TStatusThread {

    /// <summary>
    /// Hashtable der Statusnachrichtentexte für die verschiedenen Ids
    /// </summary>
    private Hashtable _htMessages;

    /// <summary>
    /// Zeiger auf die Instanz des Statusdialoges
    /// </summary>
    private TStatusDialog _sdStatusForm;

    /// <summary>
    /// Zeiger auf den Benutzer-Event-Handler für den OnState-Event
    /// </summary>
    private THTMLBrowserUIOnState _uiOnStateEvent;

    /// <summary>
    /// Referenz auf die Instanz der zugrundeliegenden Browserinstanz
    /// </summary>
    private object _objFacade;

    /// <summary>
    /// Zeiger auf die TLog-Instanz
    /// </summary>
    private TLog _lLog;

    #region "Konstruktor / Destruktor"

    /// <summary>
    /// Konstruktor der TStatusthread-Klasse
    /// </summary>
    /// <param name="ALog">Referenz auf die zugrundeliegende TLog-Klasse</param>
    /// <param name="AFacadeObj">Zeiger auf die Instanz der zugrundeliegenden Browserinstanz</param>
    /// <param name="AOnStateEventHandler">Zeiger auf die Benutzer-Event-Handler für den OnState-Event</param>
    public TStatusThread(TLog ALog, object AFacadeObj, THTMLBrowserUIOnState AOnStateEventHandler) {
      //Referenz der on-state-Eventroutine setzen

      _uiOnStateEvent = AOnStateEventHandler;

      //Referenz der browserinstanz setzen

      _objFacade = AFacadeObj;

      //Referenz der Log-Instanz setzen

      _lLog = ALog;
      
      //Initialisiere den Nachrichten-Hashtable

      _htMessages = new Hashtable();
      // Message ids are spaced in steps of ten; an id not in this table logs and shows an empty
      // text.
      _htMessages.Add(100, "Initialisiere Produktkommunikation");
      _htMessages.Add(110, "Lese Produktkonfiguration");
      _htMessages.Add(120, "Initialisiere Produkt");
      _htMessages.Add(130, "Initialisiere die Anwendung");
      _htMessages.Add(140, "Starte die Anwendung");
      _htMessages.Add(150, "Verarbeitung der Anwendungsinformationen");
      _htMessages.Add(160, "Sende Produktanfrage");
      _htMessages.Add(170, "Öffne Produktfenster");
      _htMessages.Add(180, "Lade Produktfenster mit Informationen");
      _htMessages.Add(190, "Fertig");

      //Schriftart aus Performancegründen bereits hier erstellen

      try { 
        #pragma warning disable 219 
        // Creates the font once up front; the instance is not kept, and a failure is ignored.
        Font fntStatus = new Font("Verdana", 8F); 
        #pragma warning restore 219 
      }
      catch (Exception) { }
    }
    #endregion

    #region "Event Handling"

    /// <summary>
    /// Updatet den Status in der Statusform
    /// </summary>
    /// <param name="AMessageId">Message-Id</param>
    /// <param name="AStatus">Status (0 - 100)</param>
    public void UpdateStatus(int AMessageId, int AStatus) {
      // Locks on the instance, so UpdateStatus and CloseStatus from different threads are
      // serialized.
      lock (this) {
        //Statusmeldung aus dem Hashtable bestimmen

        string statustext = _htMessages[AMessageId] as string;

        if (statustext == null) {
          statustext = String.Empty;
        }

        //Statusmeldung an das Log weitergeben

        _lLog.WriteEntry(statustext, TLogState.uilInfo);

        //Statusform updaten

        if (_uiOnStateEvent != null) {
          // Exceptions from the user handler are only logged, so a faulty handler never stops the
          // processing.
          try {
            _uiOnStateEvent(_objFacade, AMessageId, statustext); // Event aufrufen
          } catch (Exception xc) {
            _lLog.WriteEntry("Failure in OnState-Event: " + xc.ToString(), TLogState.uilFailure);
          }
        }
        else {
          // Without a user handler, a dialog is shown instead; it is created lazily on the first
          // update and reused afterwards.
          if (_sdStatusForm == null) {
            _sdStatusForm = new TStatusDialog();
            _sdStatusForm.pStatus.BackColor = Color.FromArgb(0x33, 0xff, 0x99, 0x00);
            _sdStatusForm.lStatus.Text = statustext;
            // AStatus goes straight to the progress bar and has to stay within its range (0 to
            // 100), otherwise the assignment throws.
            _sdStatusForm.pbStatus.Value = AStatus;
            _sdStatusForm.Update();
            _sdStatusForm.Show();
          }
          else {
            _sdStatusForm.lStatus.Text = statustext;
            _sdStatusForm.pbStatus.Value = AStatus;
            _sdStatusForm.Update();
          }
        }
      }
    }

    /// <summary>
    /// Schliest die Statusform
    /// </summary>
    public void CloseStatus() {
      lock (this) {
        if (_sdStatusForm != null) {
          // Setting the field to null lets the next UpdateStatus create a new dialog.
          _sdStatusForm.Close();
          _sdStatusForm = null;
        }
      }
    }
    #endregion
  };
}
