' Runs a command-line-driven import: it parses switches into a result file, connector type,
' credentials and an optional log file, then creates the matching connector, plugging in the
' online one through an object factory loaded from a DLL beside the program. An initialized
' connector is polled with GetData, and each result, or an "ERROR:" code, overwrites the result
' file as UTF-16 text. Non-online connectors stop after one query; online ones repeat until they
' report readiness or LastError becomes 1. Logging stays silent unless a /log switch was given.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions

Public Module Main
    ''' <summary>
    ''' The numeric values are what the /d switch carries, so /d=3 selects the online connector.
    ''' </summary>
    Private Enum ESTLBAPPTYPE
        STLBBAU = 0
        DBDKA = 1
        STLBBAU_Z = 2
        STLBBAU_ONLINE = 3
        DBD_ONLINE = 4
    End Enum
    Private _log As ILog
    ''' <summary>
    ''' Set by InitFactory; only the STLBBAU_ONLINE branch of Main reads it.
    ''' </summary>
    Private _factory As ObjectFactory.Contracts.IObjectFactory

    Private Sub InitLog(logFile As String)
        _log = New FileLog(logFile)
    End Sub

    Private Sub InitFactory()
        Try
            _factory = New ObjectFactory.Factory
            Dim diSTLBConnector As New System.IO.DirectoryInfo(MyPath)
            ' The DLL is looked for in the folder that holds the path from MyPath: for
            ' C:\App\Program.exe, Parent yields C:\App, giving C:\App\STLBConnectorOnline.dll. The
            ' mapping name "STLBConnectorOnline" must match the one passed to Resolve in Main.
            Dim dllSTLBOnline As String = IO.Path.Combine(diSTLBConnector.Parent.FullName, "STLBConnectorOnline.dll")
            _factory.AddMapping(Of STLBContracts.STLBContractsOnline)(dllSTLBOnline, "STLBConnectorOnline.STLBOnlineCore", "STLBConnectorOnline", True)
        Catch ex As Exception
            LogMsg("InitFactory: " & ex.Message)
            Debug.Print(ex.Message)
            ' Rethrown so Main can decide; only the online type treats a failure as fatal, and
            ' other types carry on without the factory.
            Throw
        End Try
    End Sub

    Private Function MyPath() As String
        ' InitFactory calls this from the same module, so the calling assembly is this program's
        ' own; UnescapeDataString turns escapes such as %20 back into characters, and GetFullPath
        ' gives a local path form.
        Dim uri As New Uri(Assembly.GetCallingAssembly().CodeBase)
        Dim path As String = System.Uri.UnescapeDataString(uri.AbsolutePath)
        Return IO.Path.GetFullPath(path)
    End Function

    <STAThread()>
    Public Sub Main(args As String())
        Try
            Dim cmdLine As String = Join(args, " ")
            If cmdLine Is Nothing Then
                ' Fallback used only when the joined arguments come back as Nothing.
                cmdLine = "/d=3 /f=H:\Tmp\result.txt"
            End If

            Dim sResultFile As String = String.Empty
            Dim eAppType As ESTLBAPPTYPE
            Dim login As String = String.Empty
            Dim pass As String = String.Empty

            'Bereiten der Parameter
            If Not ExtractCommandLine(cmdLine, sResultFile, eAppType, login, pass) Then
                ' Also reached when a switch is repeated, because the duplicate key makes
                ' ExtractCommandLine fail.
                LogMsg("Parameter konnten nicht ermittelt werden. Anwendung wird beendet.")
                MessageBox.Show($"Parameter konnten nicht ermittelt werden.{vbCrLf}", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Try
                InitFactory()
            Catch ex As Exception
                ' For the other types a factory failure is ignored, because they are created
                ' directly and never touch _factory.
                If eAppType = ESTLBAPPTYPE.STLBBAU_ONLINE Then
                    LogMsg("Factory konnte nicht erstellt werden. Anwendung wird beendet.")
                    Return
                End If
            End Try

            Dim iSTLB As STLBContracts.STLBContracts = Nothing

            Select Case eAppType
                Case ESTLBAPPTYPE.STLBBAU
                    iSTLB = New STLBConnector.STLBImport
                Case ESTLBAPPTYPE.DBDKA
                    iSTLB = New DBDKAConnector.DBDKAImport
                Case ESTLBAPPTYPE.STLBBAU_Z
                    iSTLB = New STLBConnectorZ.STLBImportZ
                Case ESTLBAPPTYPE.STLBBAU_ONLINE
                    ' Resolved by the name registered in InitFactory; the credentials from /l and
                    ' /p are handed over before Init is called below.
                    iSTLB = _factory.Resolve(Of STLBContracts.STLBContractsOnline)("STLBConnectorOnline")
                    DirectCast(iSTLB, STLBContracts.STLBContractsOnline).LoginData(login, pass)
                Case ESTLBAPPTYPE.DBD_ONLINE
                    ' Caught by the outer handler, which logs it and shows the message.
                    Throw New NotImplementedException
                Case Else
                    ' Reached for /d numbers outside 0 to 4, which STLB_AppTypeFromCommand passes
                    ' through unchanged; the program then exits without writing a result.
                    Return
            End Select

            Dim sSTLBData As String = String.Empty
            If iSTLB.Init Then
                LogMsg("STLB-Connector wurde erfolgreich initialisiert.")
                'aufsetzen der Sequenz(e)..........
                Do
                    sSTLBData = iSTLB.GetData
                    LogMsg("last error: " & iSTLB.LastError.ToString() + vbCrLf + "data:" + sSTLBData)
                    ' A nonzero error replaces the data, so the result file holds, for example,
                    ' "ERROR:5" instead of the returned data.
                    If iSTLB.LastError <> 0 Then
                        sSTLBData = "ERROR:" & iSTLB.LastError.ToString()
                    End If

                    If sResultFile.Length > 0 Then
                        LogMsg($"Ergebnisdatei {sResultFile} wird geschrieben.")
                        ' Each pass overwrites the file, so after several online sequences only
                        ' the last result remains.
                        System.IO.File.WriteAllText(sResultFile, sSTLBData, New UnicodeEncoding())
                    End If

                    ' Online connectors may deliver several sequences and stay in the loop until
                    ' IsReady; every other connector answers one query and is disconnected.
                    If TypeOf iSTLB Is STLBContracts.STLBContractsOnline Then
                        If DirectCast(iSTLB, STLBContracts.STLBContractsOnline).IsReady Then
                            ' weitere abzufragende Sequenzen sind nicht verfügbar.....
                            LogMsg("STLBOnline wird beendet.")
                            iSTLB.Disconnect()
                            iSTLB = Nothing
                            Exit Do
                        End If
                    Else
                        'für die VBA-Anwendung gilt nur eine Abfrage
                        LogMsg("STLB-Servert wird getrennt.")
                        iSTLB.Disconnect()
                        iSTLB = Nothing
                        Exit Do
                    End If
                Loop Until iSTLB.LastError = 1
            Else
                ' When Init fails, only an online connector exposes an error list to log; other
                ' types end without further output.
                Dim iOnline = TryCast(iSTLB, STLBContracts.STLBContractsOnline)
                If iOnline IsNot Nothing AndAlso iOnline.ErrorsList.Count > 0 Then
                    LogMsg("STLBOnline hat Fehler zurückgegeben.")
                    For Each edesc As String In iOnline.ErrorsList
                        LogMsg(edesc)
                    Next
                End If

            End If

        Catch ex As Exception
            LogMsg(ex.ToString)
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Function STLB_AppTypeFromCommand(cmdValue As String) As ESTLBAPPTYPE
        Dim result As ESTLBAPPTYPE
        Try
            ' Non-numeric text such as "x" falls back to STLBBAU (0); a numeric value is converted
            ' without a range check, so "7" yields 7.
            result = CInt(cmdValue)
        Catch ex As Exception
            result = ESTLBAPPTYPE.STLBBAU
        End Try
        Return result
    End Function

    Private Function ExtractCommandLine(cmd As String,
                                        ByRef resultFile As String,
                                        ByRef eSTLB_App_Type As ESTLBAPPTYPE,
                                        ByRef login As String,
                                        ByRef pass As String) As Boolean
        Try
            'parse command line
            Dim regex As New Regex("/|\s/")
            ' The pattern splits at every "/" and at whitespace followed by "/": "/d=3
            ' /f=H:\Tmp\result.txt" gives "", "d=3" and "f=H:\Tmp\result.txt", so keys normally
            ' arrive without the slash. A "/" inside a value also splits it.
            Dim arr() As String = regex.Split(cmd)
            Dim commands As New Hashtable

            Dim i As Integer
            For i = 0 To arr.GetUpperBound(0)
                ' Only the text between the first and second "=" becomes the value; a switch
                ' without "=" gets an empty value.
                Dim substr() As String = arr(i).Split("="c)
                Dim key As String = substr(0)
                Dim value As String = String.Empty
                If substr.GetUpperBound(0) > 0 Then
                    value = substr(1)
                End If
                ' Empty pieces, like the one before a leading "/", are skipped; Hashtable.Add
                ' throws on a repeated key, which makes the whole function return False.
                If key.Length > 0 Then commands.Add(key, value)
            Next i

            For i = 0 To commands.Count - 1
                Dim key As Object = commands.Keys(i)
                ' Both spellings are checked, with and without the leading slash, since the split
                ' usually removes it; unknown keys are ignored.
                If key = "/f" OrElse key = "f" Then
                    resultFile = RTrim(commands.Values(i))
                ElseIf key = "/d" OrElse key = "d" Then
                    eSTLB_App_Type = STLB_AppTypeFromCommand(commands.Values(i))
                ElseIf key = "/l" OrElse key = "l" Then
                    login = RTrim(commands.Values(i))
                ElseIf key = "/p" OrElse key = "p" Then
                    pass = RTrim(commands.Values(i))
                ElseIf key = "/log" OrElse key = "log" Then
                    ' The log file is set as soon as its switch is met; until then LogMsg drops
                    ' messages.
                    InitLog(RTrim(commands.Values(i)))
                End If
            Next 'i

            ' Without a /d switch the type keeps its default value, STLBBAU.
            LogMsg($"STLBType: {eSTLB_App_Type.ToString}")
            LogMsg($"file: {resultFile}")
            Return True
        Catch ex As Exception
            LogMsg("ExtractCommandLine Error: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does nothing when no /log switch set a logger, and any logging exception is only printed to
    ''' the debug output, so logging never stops the import.
    ''' </summary>
    Private Sub LogMsg(sMsg As String)
        Try
            If _log IsNot Nothing Then _log.Msg(sMsg)
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

    End Sub
End Module
