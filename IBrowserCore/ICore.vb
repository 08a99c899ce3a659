Imports CefSharp.WinForms

''' <summary>
''' The browser component a window hosts: its Chromium control, the address it shows and whether
''' a right click may open the context menu.
''' </summary>
Public Interface ICore
    Property AllowContextMenu As Boolean
    ReadOnly Property Browser As ChromiumWebBrowser
    Property Address As String
End Interface
