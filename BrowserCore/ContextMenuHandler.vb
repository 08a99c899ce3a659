Imports CefSharp
Imports CefSharp.WinForms

''' <summary>
''' The menu handler Core sets while the context menu is not allowed: it leaves the menu empty, so
''' no menu shows.
''' </summary>
Public Class ContextMenuHandler
    Implements IContextMenuHandler

    Public Sub OnBeforeContextMenu(browser As ChromiumWebBrowser, model As IMenuModel) Implements IContextMenuHandler.OnBeforeContextMenu
        model.Clear()
    End Sub
End Class
