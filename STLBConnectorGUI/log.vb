''' <summary>
''' Defines a one-method logging contract and a file implementation that appends each message as one
''' timestamped, tab-separated line.
''' </summary>
Public Interface ILog
    Sub Msg(ByVal msg As String)
End Interface

Public Class FileLog
    Implements ILog

    Private _fileName As String

    Public Sub New(fileName As String)
        _fileName = fileName
    End Sub

    Public Sub Msg(msg As String) Implements ILog.Msg
        Try
            IO.File.AppendAllText(_fileName, $"{Now.ToString}{vbTab}{msg}{vbNewLine}")
        Catch ex As Exception
            ' Write failures show a message box with the lost message instead of propagating.
            MessageBox.Show($"Fehler beim Schreiben der Log-Datei: {vbNewLine}{ex.Message}{vbNewLine}Log-Meldung: {msg}")
        End Try
    End Sub
End Class
