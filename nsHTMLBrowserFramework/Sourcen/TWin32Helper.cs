using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace nsHTMLBrowserFramework.Sourcen {
internal class TWin32Helper {

    [DllImport("user32.dll")]
    static extern int SetForegroundWindow(IntPtr hwnd);

    [DllImport("user32.dll")]
    static extern IntPtr GetForegroundWindow();

    [DllImport("user32.dll")]
    static extern IntPtr GetWindowThreadProcessId(IntPtr hwnd, IntPtr lpdwProcessId);

    [DllImport("user32.dll")]
    static extern IntPtr AttachThreadInput(IntPtr idAttach, IntPtr idAttachTo, int fAttach);

    /// <summary>
    /// Brings a window to the front even when it belongs to another thread, which
    /// SetForegroundWindow alone does not always allow.
    /// </summary>
    public static void SetForegroundWindowEx(IntPtr AHandle) {
      try {
        IntPtr otherThread = GetWindowThreadProcessId(AHandle, IntPtr.Zero);
        IntPtr appThread = GetWindowThreadProcessId(GetForegroundWindow(), IntPtr.Zero);

        //Nur den Thread attachen, wenn das Fenster zu einem anderen Thread gehört
        if( otherThread == appThread ){

          //Hole den Focus
          SetForegroundWindow(AHandle);
        }
        else{

          //Eingaben des fremden Threads an den eigenen koppeln
          AttachThreadInput(appThread, otherThread, 1);

          //Hole die Form in den Vordergrund
          SetForegroundWindow(AHandle);

          //AttachThreadInput ist toggled, daher ein zweiter Aufruf sorgt dafür, daß DetachThreadInput ausgeführt wird
          AttachThreadInput(appThread, otherThread, 0);
        }
      }
      catch (Exception) { }
    }
  }
}
