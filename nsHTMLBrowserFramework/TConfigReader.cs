/*
 * Static helpers that load the config for a product GUID through TConfigManager, read the browser
 * component's file version from the registry, and list the product GUIDs.
 */
using Microsoft.Win32;
using System;
using System.Diagnostics;

namespace nsHTMLBrowserFramework
{
   internal class TConfigReader
   {
      /// <summary>
      /// verwendety den ConfigManager um die Verwaltung der Config-Datei
      /// zu übernehmen.
      /// </summary>
      public static nsHTMLBrowserFramework.nsConfig.TConfigData GetConfigData(TLog ALog, String AProductGuid)
      {
         try
         {
            nsHTMLBrowserFramework.nsConfig.TConfigManager uiConfigManager = 
               new nsHTMLBrowserFramework.nsConfig.TConfigManager();

            nsHTMLBrowserFramework.nsConfig.TConfigData cdData = uiConfigManager.GetConfigFromProductGuid(AProductGuid);
            if (cdData == null)
            {
               throw new Exception ("Es existiert für das Product[" + AProductGuid + "] keine Config");
            }         
            return cdData;
         }  
         catch (Exception e)
         {
            throw new Exception("Fehler [" + e.ToString() + "] beim lesen der Config-Daten");
         }
      }

      /// <summary>
      /// Liest die Versionsnummer für den WebBrowser aus der Registry.
      /// </summary>
      public static FileVersionInfo ReadWebBrowserFileInfo()
      {
         // Opens a fixed CLSID key read-only and reads its default value as a file path. It
         // returns that file's version information, and the subkey and root are closed in finally
         // blocks even when an exception is thrown.
         RegistryKey hkRoot = Registry.ClassesRoot;
         if (hkRoot == null)
         {
            throw new Exception("HKEY_CLASSROOT steht nicht zur Verfügung");
         }
         try 
         {
            String sKey  = @"CLSID\{8856F961-340A-11D0-A96B-00C04FD705A2}\InProcServer32";
            RegistryKey uiWebBrowser = hkRoot.OpenSubKey(sKey, false);
            if (uiWebBrowser == null)
            {
               throw new Exception ("HKEY_CLASSROOT\\" + sKey + " steht nicht zur Verfügung");
            }
            try 
            {
               return FileVersionInfo.GetVersionInfo((String) uiWebBrowser.GetValue(""));
            }
            finally 
            {
               uiWebBrowser.Close();
            }
         }
         finally 
         {
            hkRoot.Close();
         }
      }

       #region FrameMode2 - Spezielle Funktionalität (Auflisten der ProductGuids)
        /// <summary>
        /// Gibt die ProductList aus der Registry für den Framework-Client zurück.
        /// </summary>
        public static String[] GetProductList(TLog ALog)
        {
           // Unlike GetConfigData, failures are logged and null is returned, so callers must check
           // for null.
           try 
           {
              nsHTMLBrowserFramework.nsConfig.TConfigManager uiConfigManager = 
                 new nsHTMLBrowserFramework.nsConfig.TConfigManager();
           
              return uiConfigManager.GetProductListFromRegistry();
           
           }
           catch (Exception e)
           {
              ALog.WriteEntry("Fehler [" + e.ToString() + "] beim lesen der ProductList", TLogState.uilFailure);
              return null;
           }
        }
        #endregion
   }
}
