Imports CefSharp
Imports CefSharp.WinForms
Imports IBrowserCore
Imports System.Windows.Forms

''' <summary>
''' IBrowserCore Implemented class - This is the main Browser Component implementation class.
''' </summary>
Public Class Core
    Implements ICore
    Implements IDisposable

    Private _defaultContextMenuHandler As CefSharp.IContextMenuHandler
    Private _ContextMenuHandler As CefSharp.IContextMenuHandler = New ContextMenuHandler
    ''' <summary>
    ''' Defaults to allowing the menu, leaving the browser's own handler in place until the host
    ''' changes it.
    ''' </summary>
    Private _allowCtxMenu As Boolean = True
    ''' <summary>
    ''' Cores created and not yet disposed; the engine is shut down with the last of them.
    ''' </summary>
    Private Shared _openCores As Integer
    ''' <summary>
    ''' Public Property that allows or restricts context menu
    ''' </summary>
    Public Property AllowContextMenu() As Boolean Implements ICore.AllowContextMenu
        Get
            Return _allowCtxMenu
        End Get
        Set(ByVal value As Boolean)
            _allowCtxMenu = value
            ' Applies the choice to the live browser at once.
            SetBrowserContextMenuHandler()
        End Set
    End Property

    ''' <summary>
    ''' Private Method that sets the context menu as specified
    ''' </summary>
    Private Sub SetBrowserContextMenuHandler()
        If _allowCtxMenu Then
            Me._browser.MenuHandler = Me._defaultContextMenuHandler
        Else
            Me._browser.MenuHandler = Me._ContextMenuHandler
        End If
    End Sub

    Public Sub New()
        Threading.Interlocked.Increment(_openCores)
        Try
            Me._browser = New ChromiumWebBrowser("about:blank")
            Me._browser.Dock = DockStyle.Fill
            ' Keeps the browser's own menu handler so that allowing the menu again restores
            ' it; if construction failed, _browser is Nothing and setting AllowContextMenu
            ' would throw.
            Me._defaultContextMenuHandler = Me._browser.MenuHandler
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


    End Sub

    Private WithEvents _browser As ChromiumWebBrowser
    Public ReadOnly Property Browser() As ChromiumWebBrowser Implements ICore.Browser
        Get
            Return _browser
        End Get
    End Property

    Public Property Address() As String Implements ICore.Address
        Get
            Return _browser.Address
        End Get
        Set(ByVal value As String)
            Try
                Cursor.Current = Cursors.WaitCursor
                _browser.Load(value)
            Catch ex As Exception
                Throw
            Finally
                ' Runs even when Load throws, so the wait cursor lasts only for the Load call
                ' itself.
                Cursor.Current = Cursors.Default
            End Try

        End Set
    End Property

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    If _browser IsNot Nothing Then
                        _browser.Dispose()
                    End If
                    ' Shuts down the engine for the whole process, so it runs only after the
                    ' last open core's browser is disposed.
                    If Threading.Interlocked.Decrement(_openCores) = 0 Then Cef.Shutdown()
                Catch ex As Exception
                End Try
            End If

        End If
        ' Set on every call, so later Dispose calls do nothing.
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
