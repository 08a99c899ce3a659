/*
 * Sets a property chosen by name at runtime through reflection; a null target, an unknown name or
 * a rejected value is caught and logged as a warning instead of reaching the caller.
 */
using System;
using System.Reflection;

namespace nsHTMLBrowserFramework.Sourcen {
  static class TObjectExtensions {
    internal static void TrySetProperty(this Object AITarget, String AIPropertyName, Object AIPropertyValue, TLog AILogger) {
      try {
        //Argument Check
        if (AITarget == null) {
          throw new ArgumentNullException("AITarget");
        }

        if (AILogger == null) {
          throw new ArgumentNullException("AILogger");
        }
        //0. Hole den Typ des Zielobjektes
        Type TargetType = AITarget.GetType();
        if (TargetType == null) {
          throw new InvalidOperationException("Type wurde nicht gefunden");
        }

        //1. Hole das PropertyInfo
        PropertyInfo TargetProperty = TargetType.GetProperty(AIPropertyName);
        // GetProperty matches the name case-sensitively among public properties; a null name
        // throws and is logged the same way as a missing property.
        if (TargetProperty == null) {
          throw new InvalidOperationException(string.Format("Das Property [{0}] wurde an Type [{1}] nicht gefunden", AIPropertyName, TargetType));
        }

        //2. Setze den Wert
        TargetProperty.SetValue(AITarget, AIPropertyValue, null);
      }
      catch (Exception e) {
        // An exception thrown by the setter itself arrives here wrapped in a
        // TargetInvocationException.
        AILogger.WriteEntry("Fehler beim dynamischen setzen eines Properties:" + e.ToString(), TLogState.uilWarning);
      }
    }
  }  
}
