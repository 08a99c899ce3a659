Imports System.Net
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Shares a test collection with MainTests, so xUnit runs the two classes one after the other.
''' </summary>
<Collection("stand-in servers")>
Public Class STLBOnlineCoreTests
    Private Shared ReadOnly G As XNamespace = "http://www.gaeb.de/GAEB_DA_XML/200407"

    ''' <summary>On the service's GUI page, chooses the groups with these link numbers one after another, then closes the window.</summary>
    Public Shared Function ChooseGroups(ParamArray links() As Integer) As Timer
        ' Counts the chosen groups; the page must show the same count before the next click, so
        ' each click is confirmed.
        Dim chosen = 0
        Return EachTick(Function()
                            Dim window = OpenWindow("frmChromeBrowser")
                            ' Without the window, this tick does nothing and returns False.
                            If window Is Nothing Then Return False
                            ' The page text is read from the first control inside the window's
                            ' first control, a LinkLabel.
                            Dim page = CType(window.Controls(0).Controls(0), LinkLabel)
                            If Not page.Text.Contains($"Gewählt: {chosen}") Then Return False
                            If chosen = links.Length Then
                                window.Close()
                                Return True
                            End If
                            ClickLink(page, links(chosen))
                            chosen += 1
                            Return False
                        End Function)
    End Function

    <Fact>
    Public Sub ChosenGroupsBecomeGaebItemsAndDisconnectEndsTheSession()
        Dim core As STLBContracts.STLBContractsOnline = New STLBConnectorOnline.STLBOnlineCore
        core.LoginData("demo", "demo123")
        Assert.True(core.Init())
        Dim xml As String
        ' ChooseGroups is started before GetData, so the choices happen while GetData runs.
        Using ChooseGroups(0, 1)
            xml = core.GetData()
        End Using
        Assert.Equal(0, core.LastError)
        Assert.True(core.IsReady)
        Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-16""", xml)

        Dim gaeb = XDocument.Parse(xml)
        Assert.Equal(Now.ToString("yyyy-MM-dd"), gaeb.Root.Element(G + "GAEBInfo").Element(G + "Date").Value)
        Dim items = gaeb.Descendants(G + "Item").ToList
        ' Two chosen groups give two items, numbered ID000001/1 and ID000002/2.
        Assert.Equal({"ID000001|1", "ID000002|2"}, items.Select(Function(i) i.Attribute("ID").Value & "|" & i.Attribute("RNoPart").Value))
        Dim first = items(0)
        Assert.Equal({"idDIN276_1981", "idDIN276_1993", "idDIN276_2006", "idDIN276_2008"}, first.Elements(G + "CtlgAssign").Select(Function(c) c.Element(G + "CtlgID").Value))
        Assert.Equal("012", first.Descendants(G + "WCtg").Single.Value)
        Assert.Equal("STLB-Bau Online (stand-in)", first.Descendants(G + "CtlgName").Single.Value)
        ' The unit price 48.50 equals the four components 20.10 + 22.40 + 3.00 + 3.00.
        Assert.Equal("48.50", first.Element(G + "UP").Value)
        Assert.Equal({"20.10", "22.40", "3.00", "3.00"}, {"UPComp1", "UPComp2", "UPComp3", "UPComp4"}.Select(Function(n) first.Element(G + n).Value))
        Dim ids = first.Descendants(G + "STLBBauID").ToList
        Assert.Equal(4, ids.Count)
        ' Only the first STLBBauID has ChVIdent, and the third lacks ArtChIdx, so absent values
        ' leave elements out rather than writing them empty.
        Assert.Equal("5", ids(0).Element(G + "ChVIdent").Value)
        Assert.Null(ids(1).Element(G + "ChVIdent"))
        Assert.Null(ids(2).Element(G + "ArtChIdx"))
        Assert.Equal({"01|Bidder", "02|Owner", "03|Bidder"}, gaeb.Descendants(G + "TextComplement").Select(Function(t) t.Attribute("MarkLbl").Value & "|" & t.Attribute("Kind").Value))
        ' The third Text of the detail text holds 17,5, written with a decimal comma.
        Assert.Equal("17,5", first.Descendants(G + "DetailTxt").Single.Elements(G + "Text")(2).Elements(G + "span")(1).Value)

        Dim gui = core.GuiURL.ToString
        ' GuiURL is read before Disconnect; afterwards the page can no longer be downloaded, which
        ' shows that the session ended.
        core.Disconnect()
        Assert.Throws(Of WebException)(Function() New WebClient().DownloadString(gui))
    End Sub

    <Fact>
    Public Sub WrongPasswordFailsInitWithTheServiceMessage()
        Dim core As STLBContracts.STLBContractsOnline = New STLBConnectorOnline.STLBOnlineCore
        core.LoginData("demo", "falsch")
        ' The error message box is closed while Init runs; the service's message must also reach
        ' ErrorsList.
        Using CloseWindow("MessageBox")
            Assert.False(core.Init())
        End Using
        Assert.Contains(core.ErrorsList, Function(e) e.Contains("Benutzer oder Passwort ist falsch"))
    End Sub
End Class
