Imports System.Windows.Forms
Imports Xunit

Public Class BrowserCoreTests
    <Fact>
    Public Sub LoadsLocalPageAndSwitchesContextMenu()
        Dim url = ServePage("<html><body><h1>Catalogue</h1><a href=""/next.html"">Next group</a></body></html>")
        Using form As New Form, core As New BrowserCore.Core
            Dim icore As IBrowserCore.ICore = core
            form.Controls.Add(icore.Browser)
            form.Show()
            Dim loaded As String = Nothing
            ' Each finished frame overwrites loaded; the wait ends once it equals the served
            ' address.
            AddHandler icore.Browser.FrameLoadEnd, Sub(s, e) loaded = e.Url
            icore.Address = url
            Assert.True(WaitUntil(Function() loaded = url))
            Assert.Equal(url, icore.Address)
            ' The Chromium control's first child is where the test reads the page text and the
            ' context menu.
            Dim page = icore.Browser.Controls(0)
            Assert.Contains("Catalogue", page.Text)
            Assert.Contains("Next group", page.Text)

            ' Switched at run time on the same core, with no reload between the two checks.
            icore.AllowContextMenu = False
            RightClick(page)
            Assert.Null(page.ContextMenuStrip)

            icore.AllowContextMenu = True
            RightClick(page)
            Assert.True(page.ContextMenuStrip.Visible)
            Assert.Equal("Reload", page.ContextMenuStrip.Items(0).Text)
            ' Closed so that the open menu does not outlive the form disposed at End Using.
            page.ContextMenuStrip.Close()
        End Using
    End Sub
End Class
