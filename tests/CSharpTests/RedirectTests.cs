/*
 * Exercises the redirect factory's DBDUI interfaces against the running product server. It checks
 * the product lists per kind, a stored login and the per-product log and comm file names. It also
 * checks that ProcessXML and SendXML reuse one session until connections are reset. Finally it
 * checks that an unknown product gives result code 2 once its message box is confirmed.
 */
using System;
using System.Text.RegularExpressions;
using nsEVBEVIK.nsRedirect;
using Xunit;

namespace CSharpTests
{
    [Collection("product server")]
    public class RedirectTests
    {
        /// <summary>
        /// xUnit builds a new class instance per test, so each test gets its own factory.
        /// </summary>
        private readonly TDBDUIFactory _factory = new TDBDUIFactory();

        [Fact]
        public void ProductListsLoginAndFiles()
        {
            IDBDUIV2Internal dbdui = _factory.GetDBDUIV2Internal();
            Assert.Contains(ProductServer.TE, dbdui.GetTEProductList());
            Assert.Contains(ProductServer.BT, dbdui.GetBTProductList());
            Assert.Contains(ProductServer.KA, dbdui.GetKAProductList());
            // GetProductList("TE") on the V2 interface must match the TE list from the internal
            // interface.
            Assert.Equal(dbdui.GetTEProductList(), _factory.GetDBDUIV2().GetProductList("TE"));

            Assert.True(dbdui.SetLoginInformation(ProductServer.KA, "demo", "demo123"));
            string user;
            // Reads back the user name stored by SetLoginInformation just above.
            Assert.True(dbdui.GetCurrentLoginUserName(ProductServer.KA, out user));
            Assert.Equal("demo", user);
            Assert.EndsWith(".log", dbdui.GetLogFile(ProductServer.KA));
            Assert.EndsWith(".comm", dbdui.GetCommFile(ProductServer.KA));
        }

        [Fact]
        public void RequestsReuseTheConnectionUntilReset()
        {
            IDBDUIV2Internal dbdui = _factory.GetDBDUIV2Internal();
            dbdui.SetLoginInformation(ProductServer.TE, "demo", "demo123");
            string response, responseData;
            // 0 means success; the GAEB payload arrives in responseData, while response carries
            // the Session attribute.
            Assert.Equal(0, dbdui.ProcessXML(ProductServer.TE, ProductServer.GaebOut, "", out response, out responseData));
            Assert.Contains("<GAEB ", responseData);
            // Groups[1].Value is an empty string when response has no Session attribute.
            string session = Regex.Match(response, "Session=\"([^\"]+)\"").Groups[1].Value;

            Assert.Equal(0, dbdui.SendXML(ProductServer.TE, ProductServer.GaebOut, out response));
            // The second request to the same product goes over the kept connection, so the session
            // id repeats.
            Assert.Contains("Session=\"" + session + "\"", response);

            _factory.GetDBDUIV2().ResetActiveConnections();
            // After the reset the next request opens a new connection, so the old session id must
            // not appear.
            Assert.Equal(0, dbdui.SendXML(ProductServer.TE, ProductServer.GaebOut, out response));
            Assert.DoesNotContain(session, response);
            _factory.Dispose();
        }

        [Fact]
        public void UnreachableProductGivesTwoAfterTheMessage()
        {
            IDBDUIV2Internal dbdui = _factory.GetDBDUIV2Internal();
            string response, responseData;
            // A random GUID names no product, so the call shows TfMessageBox; Answer confirms it
            // so the call returns 2 instead of waiting.
            using (ProductServer.Answer("TfMessageBox"))
                Assert.Equal(2, dbdui.ProcessXML(Guid.NewGuid().ToString(), ProductServer.GaebOut, "", out response, out responseData));
            using (ProductServer.Answer("TfMessageBox"))
                Assert.Equal(2, dbdui.SendXML(Guid.NewGuid().ToString(), ProductServer.GaebOut, out response));
            // After the failed SendXML, response is left empty.
            Assert.Equal("", response);
        }
    }
}
