Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>Runs the program's Main as a macro starts it, in a folder of its own.</summary>
<Collection("stand-in servers")>
Public Class MainTests
    Private ReadOnly _servers As StandInServers

    Public Sub New(servers As StandInServers)
        _servers = servers
        ' Each test instance gets a fresh temporary folder as its current directory, so no
        ' result.txt or run.log from an earlier run can be read.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "stlb-main-" & Guid.NewGuid.ToString("N"))).FullName
        Dim settings = New nsEVBEVIK.nsRedirect.TDBDUIFactory().GetDBDUIV2Internal()
        For Each product In {"01", "02", "03"}
            ' Stores the demo login for each of three product ids before Main runs.
            settings.SetLoginInformation("6f1c2a10-7d3e-4b8a-9c21-0a1b2c3d4e" & product, "demo", "demo123")
        Next
    End Sub

    Private Shared Function Run(ParamArray args() As String) As String
        STLBConnectorGUI.Main.Main(args)
        ' Nothing when Main wrote no result file, as RepeatedParameterWritesNoResult expects.
        If Not File.Exists("result.txt") Then Return Nothing
        Dim bytes = File.ReadAllBytes("result.txt")
        ' The file must start with FF FE, the UTF-16 little-endian byte order mark; the text is
        ' decoded after those two bytes.
        Assert.Equal({&HFF, &HFE}, bytes.Take(2).Select(Function(b) CInt(b)))
        Return Encoding.Unicode.GetString(bytes, 2, bytes.Length - 2)
    End Function

    <Theory>
    <InlineData("0", "TE sample")>
    <InlineData("1", "KA sample")>
    <InlineData("2", "BT sample")>
    Public Sub EachProductTypeWritesItsDataAndLogs(type As String, data As String)
        ' Runs Main with the type, result file and log file arguments; each type must yield its
        ' own sample name.
        Assert.Contains($"<ProgName>{data}</ProgName>", Run($"/d={type}", "/f=result.txt", "/log=run.log"))
        Dim log = File.ReadAllText("run.log")
        Assert.Contains("STLB-Connector wurde erfolgreich initialisiert.", log)
        Assert.Contains("last error: 0", log)
    End Sub

    <Fact>
    Public Sub UnreachableProductWritesError2()
        ' Stopped so that the product cannot be reached; Finally restarts it for the other tests
        ' sharing the servers.
        _servers.Stop("ProductServer")
        Try
            Using CloseWindow("TfMessageBox")
                Assert.Equal("ERROR:2", Run("/d=0", "/f=result.txt", "/log=run.log"))
            End Using
        Finally
            _servers.Start("ProductServer")
        End Try
    End Sub

    <Fact>
    Public Sub RepeatedParameterWritesNoResult()
        Using CloseWindow("MessageBox")
            ' Giving /d twice must leave no result file; a MessageBox window is closed during the
            ' run.
            Assert.Null(Run("/d=0", "/d=1", "/f=result.txt", "/log=run.log"))
        End Using
    End Sub

    <Fact>
    Public Sub OnlineLoadsThePlugInAndWritesGaeb()
        Dim result As String
        ' Chooses link 1 on the GUI page while Main runs, so exactly one Item is expected.
        Using STLBOnlineCoreTests.ChooseGroups(1)
            result = Run("/d=3", "/f=result.txt", "/l=demo", "/p=demo123", "/log=run.log")
        End Using
        Assert.Contains("<CtlgName>STLB-Bau Online (stand-in)</CtlgName>", result)
        Assert.Single(Xml.Linq.XDocument.Parse(result).Descendants(XName.Get("Item", "http://www.gaeb.de/GAEB_DA_XML/200407")))
        Assert.Contains("STLBOnline wird beendet.", File.ReadAllText("run.log"))
    End Sub
End Class
