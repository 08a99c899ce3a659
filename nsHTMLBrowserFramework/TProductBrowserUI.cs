/*
 * Builds XML product lists from the installed product configurations, without any browser
 * connection. Each public list method locks the instance and passes a type string to
 * CreateProductList. Under a FullTrust assert, CreateProductList gets every product from
 * ReadProductConfigList, which uses ReadProductConfig to turn each config into a Hashtable of
 * GUID, Name, Type and the user-interface values. CreateProductList then writes one Product
 * element for each entry whose Type matches. Read failures are logged through the TLog made in the
 * constructor and cost single products or the rest of the list rather than throwing.
 */
using System;
using System.Collections;
using System.IO.IsolatedStorage;
using System.Security;
using System.Security.Permissions;
using System.Xml;
using System.Windows.Forms;

using nsXMLServer.nsClientFramework;
using nsHTMLBrowserFramework.nsConfig;

namespace nsHTMLBrowserFramework {
  /// <summary>
  /// Klasse zum Auslesen der .Config, für standalone-Verwendung
  /// </summary>
  public class TProductBrowserUI {

    /// <summary>
    /// Klasse zum Loggen
    /// </summary>
    private TLog _lLog;

    /// <summary>
    /// Prodkt-Config lesen
    /// </summary>
    /// <param name="AList">Produktliste</param>
    /// <param name="AProductKey">Produktschlüssel</param>
    /// <param name="AConfigData">Daten der Konfiguration</param>
    private void ReadProductConfig(ArrayList AList, String AProductKey, TConfigData AConfigData) {
      try{
        Hashtable htProduct = new Hashtable();

        htProduct.Add("GUID", AConfigData.ProductGUID);
        htProduct.Add("Name", AConfigData.ProductName);
        htProduct.Add("Type", AConfigData.ProductType);

        IDictionaryEnumerator enUIConfig = AConfigData.UserInterfaceValues.GetEnumerator();

        while( enUIConfig.MoveNext() ) {
          // Hashtable.Add throws on a key already present, so a user-interface value named GUID,
          // Name or Type lands in the catch and drops the whole product, because AList.Add is
          // reached only after all keys are added.
          htProduct.Add(enUIConfig.Key, enUIConfig.Value);
        }

        //Produkteintrag der Gesamtkonfiguration zufügen

        AList.Add(htProduct);
      }
      catch (Exception xc) {
        _lLog.WriteEntry("Produkt-Config [" + AProductKey + "] hat folgenden Fehler [" + xc.ToString() + "]", TLogState.uilFailure);
      }
    }

    /// <summary>
    /// Liste aller Products aufbauen
    /// </summary>
    /// <returns>Produktliste</returns>
    private ArrayList ReadProductConfigList() {

      try {
        String[] productKeys = TConfigReader.GetProductList(_lLog);

        // A null key list is logged and passed up as null, which CreateProductList turns into an
        // empty ProductList element.
        if (productKeys == null) {
          _lLog.WriteEntry("HKEY_LOCAL_MACHINE steht nicht zur Verfügung", TLogState.uilFailure);
          return null; 
        }

        //Produktliste-Zusammenbauen

        ArrayList retVal = new ArrayList();

        foreach( String productKey in productKeys ) {

          // Each product is read in its own try, so one unreadable configuration is logged and
          // skipped while the others still reach the list.
          try {
            TConfigData productConfig = TConfigReader.GetConfigData(_lLog, productKey);
            ReadProductConfig(retVal, productKey, productConfig);
          }
          catch (Exception xc) {
            _lLog.WriteEntry("Fehler [" + xc.ToString() + "] beim lesen der Product-Config Dateien", TLogState.uilFailure);
          }

        }

        return retVal;

      } 
      catch (Exception xc) {
        _lLog.WriteEntry("Fehler [" + xc.ToString() + "] beim lesen der Product-Config Dateien", TLogState.uilFailure);
        return null;
      }
    }

    private String CreateProductList( String AProductType ){

      // The assert is made before the try, and the finally below reverts it on every return path,
      // including the early empty-list return.
      NamedPermissionSet permSet = new NamedPermissionSet("FullTrust");
      permSet.Assert();

      try{
        //Produktliste erstellen

        XmlDocument xmlProductList = new XmlDocument();
        xmlProductList.AppendChild( xmlProductList.CreateElement("ProductList") );

        try{
          ArrayList lProducts = ReadProductConfigList();

          //Falls keine Produkte in der Liste, leere Liste zurückgeben

          if( lProducts == null )
            return xmlProductList.OuterXml;

          for (int iProduct = 0; iProduct < lProducts.Count; iProduct++) {
            Hashtable htProduct = (Hashtable)lProducts[iProduct];

            // String equality is ordinal and case-sensitive, so a request for "te" matches no
            // product typed "TE".
            if( (String)htProduct["Type"] == AProductType ){
              XmlElement xmlProduct = xmlProductList.CreateElement("Product");

              IDictionaryEnumerator enProduct = htProduct.GetEnumerator();

              // Attributes come out in Hashtable enumeration order, not in the order
              // ReadProductConfig added them.
              while( enProduct.MoveNext() ) {
                String lKey = (String)enProduct.Key;
                if (lKey != null){
                  // A key that is not a valid XML name, such as one containing a space, makes
                  // SetAttribute throw; the catch sits outside the loop, so the list then holds
                  // only the products written before that one.
                  xmlProduct.SetAttribute(lKey, (String)enProduct.Value);
                }
              }

              xmlProductList.DocumentElement.AppendChild(xmlProduct);
            }
          }
        }
        catch(Exception xc){
          _lLog.WriteEntry("Fehler [" + xc.ToString() + "] beim erstellen der Product-Liste", TLogState.uilFailure);
        }

        return xmlProductList.OuterXml;
      }
      finally {
        CodeAccessPermission.RevertAssert();
      }
    }
    #region ProductBrowserUI-Funktionen

    /// <summary>
    /// Konstruktor der TProductBrowserUI-Klasse
    /// </summary>
    public TProductBrowserUI() {
      // Only runtime 4.0.30319 passes, with any revision; other versions are rejected before the
      // resolver is registered.
      if (!THTMLBrowserUIInfo.IsRequiredDotNetRuntimeAvailable())
      {
        throw new THTMLBrowserUIException("Die laufende Version Ihres .NET-Frameworks wird nicht unterstützt.");
      }

      NamedPermissionSet permSet = new NamedPermissionSet("FullTrust");
      permSet.Assert();

      try 
      {
        // Removing before adding keeps the shared static resolver registered only once across many
        // instances.
        AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(THTMLBrowserUI.CurrentDomain_AssemblyResolve);
        AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(THTMLBrowserUI.CurrentDomain_AssemblyResolve);
        _lLog = new TLog();
      }
      finally 
      {
        CodeAccessPermission.RevertAssert();
      }
    }

    /// <summary>
    /// Zurückgabe der verfügbaren TE-Produkte
    /// </summary>
    /// <returns>Liste verfügbarer TE-Produkte</returns>
    public String GetTEProductList() {
      // Locking on the instance serialises list building, which shares the _lLog field.
      lock (this) {
        return CreateProductList("TE");
      }
    }

    /// <summary>
    /// Zurückgabe der verfügbaren BT-Produkte
    /// </summary>
    /// <returns>Liste verfügbarer BT-Produkte</returns>
    public String GetBTProductList() {
      lock (this) {
        return CreateProductList("BT");
      }
    }

    /// <summary>
    /// Zurückgabe der verfügbaren KA-Produkte
    /// </summary>
    /// <returns>Liste verfügbarer KA-Produkte</returns>
    public String GetKAProductList() {
      lock (this) {
        return CreateProductList("KA");
      }
    }

    /// <summary>
    /// Zurückgabe der verfügbaren Produkte eines bestimmten Typs
    /// </summary>
    /// <param name="AProductType">Art der Produkte, als String</param>
    /// <returns>Liste verfügbarer Produkte des ProductTypes</returns>
    public String GetProductList(String AProductType) {
      lock (this) {
        // A null type becomes the empty string, so only products whose configured Type is empty
        // are returned.
        if( AProductType == null )
          AProductType = "";

        return CreateProductList(AProductType);
      }
    }
    #endregion
  }
}
