using System;
using System.Security.Permissions;
using System.Text;

using nsXMLServer.nsClientFramework;

namespace nsHTMLBrowserFramework {
  /// <summary>
  /// Aufbau der Daten für das HTMLBrowserFrameworkFrame-Element
  /// </summary>
  class THtmlBrowserFrameworkFrame {
    /// <summary>
    /// Version dieser Klasse
    /// </summary>
    private const String cFRAMEVERSION = "1.3";

    /// <summary>
    /// Infoklasse, welche die Informationen bereithält und parst
    /// </summary>
    private THtmlBrowserFrameworkInfo _info;

    /// <summary>
    /// Konstruktor
    /// </summary>
    /// <param name="AIInfo">Zeiger auf die THtmlBrowserFrameworkInfoklasse</param>
    internal THtmlBrowserFrameworkFrame(THtmlBrowserFrameworkInfo AIInfo) {
      // The info object is required because ToXml embeds its XML unconditionally.
      if(AIInfo == null)
        throw new ArgumentNullException("AIInfo");

      _info = AIInfo;
    }

    /// <summary>
    /// Gibt die Informationen als XML zurück
    /// </summary>
    /// <param name="AILoadSessionId">Flag, ob LoadSessionId-Element im XML enthalten sein soll</param>
    /// <param name="AIWithData">Flag, ob das Data-Element im XML enthalten sein soll</param>
    /// <returns>XML-formatierte Ausgabe</returns>
    internal String ToXml(Boolean AILoadSessionId, Boolean AIWithData) {
      StringBuilder retVal = new StringBuilder();
      // The leading tabs and the version attribute become part of the produced XML; Data comes
      // before LoadSessionId when both flags are set.
      retVal.Append(@"			<HTMLBrowserFrameworkFrame xmlns=""http://xmlserver/v3/frameworkinfoframe"" Version=""" + cFRAMEVERSION + @""">");
      retVal.Append(_info.ToXml());

      if (AIWithData)
        retVal.Append(@"			<Data />");

      if (AILoadSessionId)
        retVal.Append(@"			<LoadSessionId />");

      retVal.Append(@"			</HTMLBrowserFrameworkFrame>");

      return retVal.ToString();
    }
  }

}
