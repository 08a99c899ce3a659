/*
 * Public entry point for login data and log file paths. It creates a log and a THTMLBrowser bound
 * to a product Guid. Every member runs its work inside a FullTrust assertion that is reverted in a
 * finally block. Exceptions from those calls are rethrown as THTMLBrowserUIException with the
 * original as inner exception. Because the constructor hooks THTMLBrowserUI's assembly resolver
 * first, assemblies needed by the browser can be found during its construction.
 */
using System;
using System.Runtime.CompilerServices;
using System.Security;
using System.Security.Permissions;
using System.Windows.Forms;

using nsAWS.nsWebBrowser;
using nsHTMLBrowserFramework.nsConfig;
using nsXMLServer.nsClientFramework;
using nsXMLServer.nsDebugger.nsStartup;
using nsXMLServer.nsDebugger.nsTypes;

namespace nsHTMLBrowserFramework
{
  public class THTMLBrowserUISettings
  {
    private TLog _lLog;
    private THTMLBrowser _hbBrowser;

    public THTMLBrowserUISettings(string AProductGuid)
    {
      NamedPermissionSet fp = new NamedPermissionSet("FullTrust");
      fp.Assert();
      try
      {
        // Removing before adding keeps the handler attached once, however many instances are
        // created.
        AppDomain.CurrentDomain.AssemblyResolve -= THTMLBrowserUI.CurrentDomain_AssemblyResolve;
        AppDomain.CurrentDomain.AssemblyResolve += THTMLBrowserUI.CurrentDomain_AssemblyResolve;
        _lLog = new TLog();
        // The browser receives this settings object as its owner.
        _hbBrowser = new THTMLBrowser(this, AProductGuid);
      }
      finally
      {
        NamedPermissionSet.RevertAssert();
      }
    }

    public Boolean SetLoginInformation(String AUserName, String AUserPwd)
    {
      try
      {
        NamedPermissionSet fp = new NamedPermissionSet("FullTrust");
        fp.Assert();
        try
        {
          return _hbBrowser.SetLoginInformation(AUserName, AUserPwd);
        }
        finally
        {
          NamedPermissionSet.RevertAssert();
        }
      }
      catch (Exception lEx)
      {
        throw new THTMLBrowserUIException("Fehler beim schreiben der Login-Daten", lEx);
      }
    }

    /// <summary>
    /// This check sits outside the try, so its exception reaches the caller directly instead of
    /// being wrapped.
    /// </summary>
    public String GetCurrentLoginUserName()
    {
      if (_hbBrowser == null)
      {
        throw new THTMLBrowserUIException("Es ist keine Verbindung zu einem Produkt geöffnet");
      }

      try
      {
        NamedPermissionSet fp = new NamedPermissionSet("FullTrust");
        fp.Assert();
        try
        {
          return _hbBrowser.GetCurrentLoginUserName();
        }
        finally
        {
          NamedPermissionSet.RevertAssert();
        }
      }
      catch (Exception lEx)
      {
        throw new THTMLBrowserUIException("Fehler beim abfragen der aktuellen Login-Daten", lEx);
      }
    }

    public String GetLogFile()
    {
      try
      {
        NamedPermissionSet fp = new NamedPermissionSet("FullTrust");
        fp.Assert();
        try
        {
          return _lLog.LogFile;
        }
        finally
        {
          NamedPermissionSet.RevertAssert();
        }
      }
      catch (Exception lEx)
      {
        throw new THTMLBrowserUIException("Fehler beim abfragen der Log-Datei", lEx);
      }
    }

    public String GetCommFile()
    {
      try
      {
        NamedPermissionSet fp = new NamedPermissionSet("FullTrust");
        fp.Assert();
        try
        {
          return _lLog.CommunicationFile;
        }
        finally
        {
          NamedPermissionSet.RevertAssert();
        }
      }
      catch (Exception lEx)
      {
        throw new THTMLBrowserUIException("Fehler beim abfragen der Kommunikations-Datei", lEx);
      }
    }
  }
}
