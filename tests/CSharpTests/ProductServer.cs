/*
 * Launches the ProductServer executable under mono as a child process, waits for its first line of
 * output and kills it again on dispose. xUnit shares one instance across every test class in the
 * "product server" collection. Static helpers clear a product's stored login from the registry and
 * fill in and confirm a named WinForms dialog.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

namespace CSharpTests
{
    /// <summary>Starts the stand-in product server (stubs/ProductServer) for the tests and stops it after them.</summary>
    public sealed class ProductServer : IDisposable
    {
        /// <summary>
        /// The three GUIDs are the product ids the tests expect in the TE, BT and KA product lists
        /// respectively.
        /// </summary>
        public const string TE = "6f1c2a10-7d3e-4b8a-9c21-0a1b2c3d4e01";
        public const string BT = "6f1c2a10-7d3e-4b8a-9c21-0a1b2c3d4e02";
        public const string KA = "6f1c2a10-7d3e-4b8a-9c21-0a1b2c3d4e03";
        /// <summary>
        /// Request body sent by the tests; its reply is expected to carry GAEB data and a Session
        /// attribute.
        /// </summary>
        public const string GaebOut = "<Request xmlns=\"http://www.belnoro.de/ProcessXML\"><GAEBOutCommand /></Request>";

        private Process _process;

        public ProductServer() { Start(); }

        public void Start()
        {
            // Climbs four folders up from the test output directory to reach the stubs folder.
            string exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/ProductServer/bin/Debug/ProductServer.exe"));
            _process = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\"") { UseShellExecute = false, RedirectStandardOutput = true });
            // Blocks until the server writes its first line, so no test runs before it can answer;
            // the line itself is discarded.
            _process.StandardOutput.ReadLine();
        }

        public void Stop()
        {
            // Kill is only called while the process is still running; WaitForExit then ensures it
            // has ended before the fixture finishes.
            if (!_process.HasExited) _process.Kill();
            _process.WaitForExit();
        }

        public void Dispose() { Stop(); }

        /// <summary>Forgets the login stored for a product, so the next Connect asks for one.</summary>
        public static void ForgetLogin(string AGuid)
        {
            // Passing false means a product with no stored key is not an error.
            Registry.CurrentUser.DeleteSubKeyTree(@"SOFTWARE\HTML.Browser.Framework\Products\" + AGuid, false);
        }

        /// <summary>Answers the next window of that name with the given text boxes and OK, as a user would.</summary>
        public static Timer Answer(string AFormName, params string[] ABoxAndText)
        {
            // A Forms timer ticks on the UI thread's message loop, so it still fires while a modal
            // dialog is inside ShowDialog; it polls every 100 ms.
            var timer = new Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                foreach (Form form in Application.OpenForms)
                {
                    if (form.Name != AFormName) continue;
                    timer.Stop();
                    // ABoxAndText holds pairs of control name then text; Find searches nested
                    // controls too.
                    for (int i = 0; i < ABoxAndText.Length; i += 2) form.Controls.Find(ABoxAndText[i], true)[0].Text = ABoxAndText[i + 1];
                    // Setting DialogResult on a modal form closes it as if OK had been pressed.
                    form.DialogResult = DialogResult.OK;
                    return;
                }
            };
            timer.Start();
            // Callers dispose it with using, so a timer whose dialog never appeared stops once the
            // call under test returns.
            return timer;
        }
    }

    /// <summary>
    /// xUnit creates one ProductServer for all classes in this collection and disposes it after the
    /// last of them.
    /// </summary>
    [CollectionDefinition("product server")]
    public class ProductServerCollection : ICollectionFixture<ProductServer> { }
}
