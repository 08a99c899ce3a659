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

    ''' <summary>A right click on a control, as its window would raise it.</summary>
    Public Sub RightClick(control As Control)
        Dim onMouseUp = GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        onMouseUp.Invoke(control, {New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)})
    End Sub
End Module
