/*
 * Exercises the HTML browser framework against the registered sample products: product lists by
 * type, the per-user login values in the registry, connecting and exchanging XML in each product's
 * frame mode, and the errors Connect raises. Each test reads or writes the same registry keys and
 * logins, so state left by one test can change what another sees.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;
using nsHTMLBrowserFramework;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// xUnit runs the tests of one collection one after another, never in parallel, which keeps
    /// their registry and login changes from overlapping.
    /// </summary>
    [Collection("product server")]
    public class HTMLBrowserFrameworkTests
    {
        [Fact]
        public void ProductListsGiveRegisteredProductsOfEachType()
        {
            var ui = new TProductBrowserUI();
            // Each list is XML in which every product carries its GUID as an attribute, so finding
            // the GUID text proves that product was listed.
            Assert.Contains("GUID=\"" + ProductServer.TE + "\"", ui.GetTEProductList());
            Assert.Contains("GUID=\"" + ProductServer.BT + "\"", ui.GetBTProductList());
            string ka = ui.GetKAProductList();
            Assert.StartsWith("<ProductList><Product ", ka);
            Assert.Contains("Type=\"KA\"", ka);
            Assert.DoesNotContain("Type=\"TE\"", ka);
            Assert.Equal(ka, ui.GetProductList("KA"));
            // A type with no registered product gives an empty list rather than an exception; this
            // holds only while no test leaves an XX product behind.
            Assert.Equal("<ProductList />", ui.GetProductList("XX"));
        }

        [Fact]
        public void SettingsStoreLoginForUserAndRefuseEmptyOnes()
        {
            var settings = new THTMLBrowserUISettings(ProductServer.BT);
            Assert.True(settings.SetLoginInformation("planer", "geheim"));
            Assert.Equal("planer", new THTMLBrowserUISettings(ProductServer.BT).GetCurrentLoginUserName());
            // The login goes to HKEY_CURRENT_USER as a byte array under the product's GUID; read
            // as UTF-16, those bytes must not contain the user name as plain text.
            byte[] stored = (byte[])Registry.CurrentUser.OpenSubKey(@"SOFTWARE\HTML.Browser.Framework\Products\" + ProductServer.BT).GetValue("LoginN");
            Assert.DoesNotContain("planer", System.Text.Encoding.Unicode.GetString(stored));
            // An empty user name or a null password is refused with false instead of being stored.
            Assert.False(settings.SetLoginInformation("", "geheim"));
            Assert.False(settings.SetLoginInformation("planer", null));
            Assert.EndsWith("HTMLBrowserFramework.log", settings.GetLogFile());
            Assert.EndsWith("HTMLBrowserFramework.comm", settings.GetCommFile());
        }

        [Theory]
        [InlineData(ProductServer.TE)]
        [InlineData(ProductServer.BT)]
        [InlineData(ProductServer.KA)]
        public void ConnectSendAndProcessInEachFrameMode(string AGuid)
        {
            // Storing the login first lets Connect log in without the login dialog that the test
            // of the TE product relies on.
            new THTMLBrowserUISettings(AGuid).SetLoginInformation("demo", "demo123");
            var ui = new THTMLBrowserUIExt();
            var states = new List<int>();
            ui.OnState += (sender, id, message) => states.Add(id);
            ui.Connect(AGuid);
            // Only membership is checked, not the order or the count of the state ids.
            Assert.Contains(130, states);

            string response, responseData;
            Assert.Equal(THTMLBrowserUIState.uisOkay, ui.SendXML(ProductServer.GaebOut, out response));
            Assert.Contains("Command=\"GAEBOutCommand\"", response);

            Assert.Equal(THTMLBrowserUIState.uisOkay, ui.ProcessXML(ProductServer.GaebOut, "<Data>1</Data>", out response, out responseData));
            // The data sent along comes back escaped inside the echo, so it travelled as text and
            // was not merged into the XML.
            Assert.Contains("&lt;Data&gt;1&lt;/Data&gt;", response);
            Assert.Contains("<GAEB xmlns=\"http://www.gaeb.de/GAEB_DA_XML/200407\">", responseData);
            Assert.Contains(160, states);
            ui.Disconnect();
            // Once disconnected, SendXML throws instead of returning a state.
            Assert.Throws<THTMLBrowserUIException>(() => ui.SendXML(ProductServer.GaebOut, out response));
        }

        [Fact]
        public void ConnectAsksLoginDialogAndShowsStatusDialogWithoutHandler()
        {
            ProductServer.ForgetLogin(ProductServer.TE);
            var ui = new THTMLBrowserUIExt();
            using (ProductServer.Answer("TLoginDialog", "tbUser", "demo", "tbPwd", "demo123"))
                ui.Connect(ProductServer.TE);
            string response, responseData;
            Assert.Equal(THTMLBrowserUIState.uisOkay, ui.ProcessXML("<Request xmlns=\"http://www.belnoro.de/ProcessXML\"><InfoCommand /></Request>", "", out response, out responseData));
            Assert.Contains("Command=\"InfoCommand\"", response);
            // With no ResponseData entry in the answer, responseData is an empty string, not null.
            Assert.Equal("", responseData);
            ui.Disconnect();
        }

        [Fact]
        public void ConnectFailsForUnknownProductBadLoginAndUnknownFrameMode()
        {
            Assert.Throws<THTMLBrowserUIException>(() => new THTMLBrowserUIExt().Connect(Guid.NewGuid().ToString()));

            new THTMLBrowserUISettings(ProductServer.BT).SetLoginInformation("demo", "wrong");
            var ui = new THTMLBrowserUIExt();
            // A wrong password makes Connect throw; the same object connects afterwards, so a
            // failed Connect leaves it usable.
            Assert.Throws<THTMLBrowserUIException>(() => ui.Connect(ProductServer.BT));
            new THTMLBrowserUISettings(ProductServer.BT).SetLoginInformation("demo", "demo123");
            ui.Connect(ProductServer.BT);
            ui.Disconnect();

            string guid = Guid.NewGuid().ToString();
            string key = @"SOFTWARE\HTML.Browser.Framework\Products\" + guid;
            using (RegistryKey product = Registry.LocalMachine.CreateSubKey(key))
            {
                product.SetValue("ProductType", "XX");
                product.SetValue("ConnectionFrameMode", "XMLServerFrameMode9");
            }
            try
            {
                new THTMLBrowserUISettings(guid).SetLoginInformation("demo", "demo123");
                Assert.Throws<THTMLBrowserUIException>(() => new THTMLBrowserUIExt().Connect(guid));
            }
            finally
            {
                // Runs even when the assertion fails, so the XX product does not remain and break
                // the empty XX list expected above.
                Registry.LocalMachine.DeleteSubKeyTree(key);
                ProductServer.ForgetLogin(guid);
            }
        }
    }
}
