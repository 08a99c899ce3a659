using System;

using nsHTMLBrowserFramework;

namespace nsHTMLBrowserFramework {
  /// <summary>
  /// Constants and the runtime check shared by the framework classes; FrameworkVersion also selects
  /// the folder used for assembly resolving.
  /// </summary>
  public class THTMLBrowserUIInfo {
    /// <summary>
    /// Name des aktuellen Frameworks als Referenz für Clients
    /// </summary>
    public const String FrameworkName = "HTML.Browser.Framework";

    /// <summary>
    /// Version des aktuellen Frameworks als Referenz für Clients
    /// </summary>
    public const String FrameworkVersion = "4.0.1";

    /// <summary>
    /// ServicePack des aktuellen Frameworks als Referenz für Clients
    /// </summary>
    public const String FrameworkServicePack = "1";

    /// <summary>
    /// Version der benötigten .NET-Runtime
    /// </summary>
    public const String RequiredDotNetRuntimeVersion = "4.0.30319";

    /// <summary>
    /// ServicePack der benötigten .NET-Runtime
    /// </summary>
    public const String RequiredDotNetRuntimeServicePack = "0";

    /// <summary>
    /// Prüft ob die laufende .NET-Runtime-Version der benötigten entspricht.
    /// Es werden hierbei nur Major, Minor und Build geprüft, nicht die Revision.
    /// </summary>
    /// <returns>
    ///   <b>True</b> falls die Version übereinstimmt, ansonsten <b>False</b>
    /// </returns>
    public static Boolean IsRequiredDotNetRuntimeAvailable() {
      Version minimalVersion = new Version(RequiredDotNetRuntimeVersion);

      // Exact match on major, minor and build only: 4.0.30319.42000 passes, while any other build
      // number fails.
      if (Environment.Version.Major == minimalVersion.Major &&
          Environment.Version.Minor == minimalVersion.Minor &&
          Environment.Version.Build == minimalVersion.Build) {
        return true;
      }

      return false;
    }
  }
}
