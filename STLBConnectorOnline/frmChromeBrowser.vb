Imports CefSharp
Imports IBrowserCore

''' <summary>
''' The browser window of the online service's GUI. It hosts BrowserCore's Core without a context
''' menu, raises OnDataReady each time a page has loaded in the main frame and OnClose when it
''' closes; once data was delivered it ends with OK.
''' </summary>
Public Class frmChromeBrowser
    Implements IBrowserForm

    Private ReadOnly _core As ICore = New BrowserCore.Core
    Private _dataDelivered As Boolean

    Public Event OnDataReady(sender As Object, e As EventArgs) Implements IBrowserForm.OnDataReady
    Public Event OnClose(sender As Object, e As EventArgs) Implements IBrowserForm.OnClose

    Public Sub New()
        InitializeComponent()
        _core.AllowContextMenu = False
        Controls.Add(_core.Browser)
        AddHandler _core.Browser.FrameLoadEnd, AddressOf Browser_FrameLoadEnd
    End Sub

    Public Sub Navigate(url As Uri) Implements IBrowserForm.Navigate
        _core.Address = url.ToString
    End Sub

    Private Sub Browser_FrameLoadEnd(sender As Object, e As FrameLoadEndEventArgs)
        If Not e.Frame.IsMain Then Return
        ' The control may report from another thread; the event reaches the host on the window's.
        BeginInvoke(Sub()
                        _dataDelivered = True
                        RaiseEvent OnDataReady(Me, EventArgs.Empty)
                    End Sub)
    End Sub

    Private Sub frmChromeBrowser_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If _dataDelivered Then DialogResult = DialogResult.OK
    End Sub

    Private Sub frmChromeBrowser_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        RaiseEvent OnClose(Me, EventArgs.Empty)
    End Sub
End Class
