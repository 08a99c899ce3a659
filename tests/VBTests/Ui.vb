Imports System.Net
Imports System.Windows.Forms

''' <summary>Helpers for tests that drive windows: pump messages until a condition holds.</summary>
Public Module Ui
    Public Function WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim until = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>Serves one fixed HTML page on 127.0.0.1 and returns its URL.</summary>
    Public Function ServePage(html As String) As String
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Dim serve = Sub()
                        Do
                            Dim ctx = listener.GetContext()
                            Dim bytes = Text.Encoding.UTF8.GetBytes(html)
                            ctx.Response.ContentType = "text/html; charset=utf-8"
                            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                            ctx.Response.Close()
                        Loop
                    End Sub
        Dim t As New Threading.Thread(serve) With {.IsBackground = True}
        t.Start()
        Return $"http://127.0.0.1:{port}/page.html"
    End Function

    ''' <summary>Clicks the link of a LinkLabel, as a user would.</summary>
    Public Sub ClickLink(label As LinkLabel, index As Integer)
        Dim onLinkClicked = GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        onLinkClicked.Invoke(label, {New LinkLabelLinkClickedEventArgs(label.Links(index))})
    End Sub

    ''' <summary>Runs a step on each tick of the window's message loop until the step returns True.</summary>
    Public Function EachTick(stepDone As Func(Of Boolean)) As Timer
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   If stepDone() Then timer.Stop()
                               End Sub
        timer.Start()
        Return timer
    End Function

    ''' <summary>The first open window whose type name contains the text, or Nothing.</summary>
    Public Function OpenWindow(typeName As String) As Form
        Return Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType.Name.Contains(typeName))
    End Function

    ''' <summary>Closes the first window whose type name contains the text, as soon as it is open.</summary>
    Public Function CloseWindow(typeName As String) As Timer
        Return EachTick(Function()
                            Dim window = OpenWindow(typeName)
                            If window IsNot Nothing Then window.Close()
                            Return window IsNot Nothing
                        End Function)
    End Function

    ''' <summary>A right click on a control, as its window would raise it.</summary>
    Public Sub RightClick(control As Control)
        Dim onMouseUp = GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        onMouseUp.Invoke(control, {New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)})
    End Sub
End Module

''' <summary>
''' Starts the stand-in servers (stubs/ProductServer and stubs/SBOService) for the tests that need
''' them and stops them after those tests.
''' </summary>
Public NotInheritable Class StandInServers
    Implements IDisposable

    Private ReadOnly _servers As New Dictionary(Of String, Process)

    Public Sub New()
        Start("ProductServer", "ProductServer.exe")
        Start("SBOService", "SBOServiceStandIn.exe")
    End Sub

    Public Sub Start(folder As String, Optional exe As String = "ProductServer.exe")
        Dim path = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs", folder, "bin/Debug", exe))
        Dim server = Process.Start(New ProcessStartInfo("mono", $"""{path}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
        _servers(folder) = server
    End Sub

    Public Sub [Stop](folder As String)
        If Not _servers(folder).HasExited Then _servers(folder).Kill()
        _servers(folder).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each folder In _servers.Keys.ToList
            [Stop](folder)
        Next
    End Sub
End Class

<Xunit.CollectionDefinition("stand-in servers")>
Public Class StandInServersCollection
    Implements Xunit.ICollectionFixture(Of StandInServers)
End Class
