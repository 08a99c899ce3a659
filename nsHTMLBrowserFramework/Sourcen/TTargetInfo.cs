using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace nsHTMLBrowserFramework.Sourcen {
  /// <summary>
  /// Zerlegt einen Zielwert in das Ziel und die zugehörigen Properties
  /// </summary>
  internal class TTargetInfo {
    /// <summary>
    /// Trennzeichen zwischen Ziel und Properties
    /// </summary>
    private const char PROPERTIES_SEPERATOR = ':';

    /// <summary>
    /// Das Ziel ohne Properties
    /// </summary>
    internal String Target { get; private set; }

    /// <summary>
    /// Die zum Ziel angegebenen Properties
    /// </summary>
    internal Dictionary<String, String> Properties { get; private set; }

    /// <summary>
    /// Konstruktor
    /// </summary>
    /// <param name="AITargetValue">Zielwert mit optionalen Properties</param>
    internal TTargetInfo(String AITargetValue) {
      // The empty defaults apply for null or empty input, so Target and Properties are never null.
      Properties = new Dictionary<String, String>();
      Target = String.Empty;

      if (String.IsNullOrEmpty(AITargetValue))
        return;

      ParseTargetValue(AITargetValue);
    }

    /// <summary>
    /// Trennt Ziel und Properties
    /// </summary>
    /// <param name="AITargetValue">Zielwert</param>
    private void ParseTargetValue(String AITargetValue) {
      if (!AITargetValue.Contains(PROPERTIES_SEPERATOR)) {
        Target = AITargetValue;
        return;
      }

      // Splits at the first colon only, so "Main:-@Property Key='a' Value='b:c'@-" yields Target
      // "Main" with property a = b:c.
      int separatorIndex = AITargetValue.IndexOf(PROPERTIES_SEPERATOR);
      Target = AITargetValue.Substring(0, separatorIndex);
      String properties = AITargetValue.Substring(separatorIndex + 1);
      ParseProperties(properties);
    }

    /// <summary>
    /// Liest die Properties aus der Kurzschreibweise (-@Property Key="..." Value="..."@-)
    /// </summary>
    /// <param name="AIProperties">Properties-Teil des Zielwertes</param>
    private void ParseProperties(String AIProperties) {
      if (String.IsNullOrEmpty(AIProperties))
        return;

      // Turns the short form into XML: "-@Property Key='a' Value='1'@-" becomes "<Property Key='a'
      // Value='1'/>".
      String propertyXml = String.Format("<PropertyContainer>{0}</PropertyContainer>", AIProperties.Replace("-@", "<").Replace("@-", "/>"));
      XmlDocument propertyDocument = new XmlDocument();
      // No external entities or DTDs are resolved from the input.
      propertyDocument.XmlResolver = null;

      try {
        propertyDocument.LoadXml(propertyXml);

        foreach (XmlElement propertyElement in propertyDocument.SelectNodes("//PropertyContainer/Property").OfType<XmlElement>()) {
          String key = propertyElement.GetAttribute("Key");
          String value = propertyElement.GetAttribute("Value");

          if (String.IsNullOrEmpty(key))
            continue;

          if (String.IsNullOrEmpty(value))
            value = String.Empty;

          // Quote characters left over from nesting are removed from both ends of key and value.
          key = key.Trim('\'', '"').Trim();
          value = value.Trim('\'', '"').Trim();

          // For duplicate keys the last value wins.
          if (Properties.ContainsKey(key))
            Properties[key] = value;
          else
            Properties.Add(key, value);
        }
      }
      catch (XmlException) { }
    }

    /// <summary>
    /// Schneidet den bereits verarbeiteten Teil ab
    /// </summary>
    /// <param name="AIAllProperties">Alle Properties</param>
    /// <param name="AIProcessedString">Bereits verarbeiteter Teil</param>
    /// <returns>Restliche Properties</returns>
    private String TruncateProcessedProperty(String AIAllProperties, String AIProcessedString) {
      return AIAllProperties.Substring(AIProcessedString.Length);
    }

    /// <summary>
    /// Fügt ein Property der Form Name=(Wert); hinzu
    /// </summary>
    /// <param name="AIPropertyString">Property-Zuweisung</param>
    private void AddOrUpdatePropertyValue(String AIPropertyString) {
      String[] propertyParts = AIPropertyString.Split('=');

      if (propertyParts.Length == 1) {
        // Add throws on a duplicate name, unlike the parser above.
        Properties.Add(propertyParts[0], String.Empty);
        return;
      }

      if (propertyParts.Length >= 2) {
        // Only the first two parts are used, so "a=(b=c);" yields the value "b" and drops the
        // rest.
        Properties.Add(propertyParts[0], propertyParts[1].Trim('(', ')', ';'));
      }
    }

    /// <summary>
    /// Ermittelt die nächste Property-Zuweisung
    /// </summary>
    /// <param name="properties">Restliche Properties</param>
    /// <returns>Nächste Zuweisung oder null</returns>
    private String GetNextPropertySetter(String properties) {
      int endIndex = properties.IndexOf(");");

      if (endIndex <= -1)
        return null;

      // The result includes the closing bracket but not the semicolon, e.g. "a=(1);b=(2);" gives
      // "a=(1)".
      return properties.Substring(0, endIndex + 1);
    }
  }
}
