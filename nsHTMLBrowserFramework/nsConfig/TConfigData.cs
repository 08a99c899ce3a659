using System;
using System.Collections;
using Microsoft.Win32;

namespace nsHTMLBrowserFramework.nsConfig
{
  /// <summary>
  /// Die Konfiguration eines Produktes: die Einstellungen gelten für den Rechner (HKEY_LOCAL_MACHINE),
  /// Login- und Fensterdaten für den Benutzer (HKEY_CURRENT_USER).
  /// </summary>
  public class TConfigData
  {
    public String ProductGUID;
    public String ProductName;
    public String ProductType;
    public String Version;
    /// <summary>Werte für die Oberfläche, z.B. IconPath</summary>
    public Hashtable UserInterfaceValues = new Hashtable();

    public String ConnectionFrameMode;
    public String ConnectionServerUrl;
    public int ConnectionServerRequestTimeout;
    public bool ConnectionCommunicationLogging;
    public String ConnectionNoGoDownloadExtensions;

    // Verschlüsselter Login: Name, Passwort, Schlüssel und IV
    public Byte[] LoginN;
    public Byte[] LoginP;
    public Byte[] LoginK;
    public Byte[] LoginI;

    public int FensterPositionLeft;
    public int FensterPositionTop;
    public int FensterPositionWidth;
    public int FensterPositionHeight;
    public String FensterStatus = "Normal";

    /// <summary>
    /// Schreibt die verschlüsselten Login-Daten in die Registry des Benutzers.
    /// </summary>
    public Boolean WriteLoginDataToUserRegistry()
    {
      using (RegistryKey key = Registry.CurrentUser.CreateSubKey(TConfigManager.ProductsKey + "\\" + ProductGUID))
      {
        if (key == null) return false;
        key.SetValue("LoginN", LoginN, RegistryValueKind.Binary);
        key.SetValue("LoginP", LoginP, RegistryValueKind.Binary);
        key.SetValue("LoginK", LoginK, RegistryValueKind.Binary);
        key.SetValue("LoginI", LoginI, RegistryValueKind.Binary);
        return true;
      }
    }

    /// <summary>
    /// Schreibt Position, Größe und Status des Browserfensters in die Registry des Benutzers.
    /// </summary>
    public void WriteFensterDataToUserRegistry()
    {
      using (RegistryKey key = Registry.CurrentUser.CreateSubKey(TConfigManager.ProductsKey + "\\" + ProductGUID))
      {
        key.SetValue("FensterPositionLeft", FensterPositionLeft, RegistryValueKind.DWord);
        key.SetValue("FensterPositionTop", FensterPositionTop, RegistryValueKind.DWord);
        key.SetValue("FensterPositionWidth", FensterPositionWidth, RegistryValueKind.DWord);
        key.SetValue("FensterPositionHeight", FensterPositionHeight, RegistryValueKind.DWord);
        key.SetValue("FensterStatus", FensterStatus);
      }
    }
  }
}
