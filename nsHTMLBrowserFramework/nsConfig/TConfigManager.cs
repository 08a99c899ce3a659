using System;
using Microsoft.Win32;

namespace nsHTMLBrowserFramework.nsConfig
{
  /// <summary>
  /// Liest die Konfiguration der installierten Produkte. Ein Produkt ist ein Schlüssel
  /// HKEY_LOCAL_MACHINE\SOFTWARE\HTML.Browser.Framework\Products\{ProductGUID} mit den Werten
  /// ProductName, ProductType, Version, ConnectionFrameMode, ConnectionServerUrl,
  /// ConnectionServerRequestTimeout (DWORD, ms), ConnectionCommunicationLogging (DWORD 0/1),
  /// ConnectionNoGoDownloadExtensions und dem Unterschlüssel UserInterface (Name = Wert).
  /// Login- und Fensterdaten stehen unter demselben Pfad in HKEY_CURRENT_USER.
  /// </summary>
  public class TConfigManager
  {
    public const String ProductsKey = @"SOFTWARE\HTML.Browser.Framework\Products";

    /// <summary>
    /// Die ProductGUIDs der auf diesem Rechner installierten Produkte.
    /// </summary>
    public String[] GetProductListFromRegistry()
    {
      using (RegistryKey key = Registry.LocalMachine.OpenSubKey(ProductsKey, false))
      {
        return key == null ? new String[0] : key.GetSubKeyNames();
      }
    }

    /// <summary>
    /// Die Konfiguration des Produktes oder null, wenn es nicht installiert ist.
    /// </summary>
    public TConfigData GetConfigFromProductGuid(String AProductGuid)
    {
      using (RegistryKey key = Registry.LocalMachine.OpenSubKey(ProductsKey + "\\" + AProductGuid, false))
      {
        if (key == null) return null;
        TConfigData data = new TConfigData();
        data.ProductGUID = AProductGuid;
        data.ProductName = (String)key.GetValue("ProductName", "");
        data.ProductType = (String)key.GetValue("ProductType", "");
        data.Version = (String)key.GetValue("Version", "");
        data.ConnectionFrameMode = (String)key.GetValue("ConnectionFrameMode", "");
        data.ConnectionServerUrl = (String)key.GetValue("ConnectionServerUrl", "");
        data.ConnectionServerRequestTimeout = Convert.ToInt32(key.GetValue("ConnectionServerRequestTimeout", 0));
        data.ConnectionCommunicationLogging = Convert.ToInt32(key.GetValue("ConnectionCommunicationLogging", 0)) != 0;
        data.ConnectionNoGoDownloadExtensions = (String)key.GetValue("ConnectionNoGoDownloadExtensions", "");
        using (RegistryKey ui = key.OpenSubKey("UserInterface", false))
        {
          if (ui != null)
            foreach (String name in ui.GetValueNames()) data.UserInterfaceValues[name] = ui.GetValue(name);
        }
        ReadUserData(data);
        return data;
      }
    }

    private void ReadUserData(TConfigData AData)
    {
      using (RegistryKey key = Registry.CurrentUser.OpenSubKey(ProductsKey + "\\" + AData.ProductGUID, false))
      {
        if (key == null) return;
        AData.LoginN = key.GetValue("LoginN") as Byte[];
        AData.LoginP = key.GetValue("LoginP") as Byte[];
        AData.LoginK = key.GetValue("LoginK") as Byte[];
        AData.LoginI = key.GetValue("LoginI") as Byte[];
        AData.FensterPositionLeft = Convert.ToInt32(key.GetValue("FensterPositionLeft", 0));
        AData.FensterPositionTop = Convert.ToInt32(key.GetValue("FensterPositionTop", 0));
        AData.FensterPositionWidth = Convert.ToInt32(key.GetValue("FensterPositionWidth", 0));
        AData.FensterPositionHeight = Convert.ToInt32(key.GetValue("FensterPositionHeight", 0));
        AData.FensterStatus = (String)key.GetValue("FensterStatus", "Normal");
      }
    }
  }
}
