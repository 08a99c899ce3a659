' Opens a session with the online STLB service, shows its web GUI in a modal browser dialog, and
' turns the data the dialog delivers into a GAEB XML string. Callers set the credentials with
' LoginData and the language with Lng, then call Init: BeginSession creates the service and
' session, then InitializeGui and HomeGui supply the GUI address. GetData shows the dialog through
' InitBrowser. While the dialog is open, the browser's data event runs OnGetData, which fetches
' the groups by session id and builds the document from a fixed template plus one Item per group.
' Failures are recorded in an error list and an error code instead of being thrown, and Disconnect
' ends the session.
Imports System.Xml.Linq
Imports System.Text
Imports IBrowserCore
Imports STLBConnectorOnline.STLBOnline
Imports STLBContracts
Imports ESTLBError = STLBContracts.STLBContracts.ESTLBError

Public Class STLBOnlineCore
    Implements STLBContractsOnline
    Private Const ONLINE_ID As String = "00000000-0000-0000-0000-000000000000"

    ''' <summary>
    ''' Created by BeginSession and disposed and set to Nothing by EndSession; that Nothing check
    ''' lets EndSession return early when no session is open.
    ''' </summary>
    Private _STLBService As SBOService
    Private _session As SBOSession
    ''' <summary>
    ''' Session id from BeginSession, passed to every later service call: InitializeGui, HomeGui,
    ''' GetData and EndSession.
    ''' </summary>
    Private _sessionID As Guid
    ''' <summary>
    ''' Error code returned as an Integer by LastError. Each catch block overwrites it, so only the
    ''' latest failure is kept, and OnGetData resets it to zero at the start of each delivery.
    ''' </summary>
    Private _lastError As ESTLBError
    ''' <summary>
    ''' Credentials stay empty until LoginData is called and are read only when BeginSession starts
    ''' a session.
    ''' </summary>
    Private _login As String = ""
    Private _pass As String = ""
    ''' <summary>
    ''' GUI address from HomeGui in Init. InitBrowser and GuiURL build a Uri from it, so both fail
    ''' until Init has succeeded.
    ''' </summary>
    Private _url As String

    Private Const NS As String = "http://www.gaeb.de/GAEB_DA_XML/200407"
    ''' <summary>
    ''' Every element the item builders create or look up uses this namespace. xDocumentPattern
    ''' builds its names from the same NS string, so lookups such as Element(_xNS + "GAEB") find the
    ''' template's elements.
    ''' </summary>
    Private _xNS As XNamespace = XNamespace.Get(NS)

    ''' <summary>
    ''' Messages accumulate over the object's lifetime; the shown code only adds to this list and
    ''' never clears it.
    ''' </summary>
    Private _errList As IList(Of String) = New List(Of String)
    ''' <summary>
    ''' Set to True by OnClose once the dialog is gone, and set back to False after each data
    ''' delivery in OnGetData.
    ''' </summary>
    Private _isReady As Boolean
    Private _browser As IBrowserForm
    ''' <summary>
    ''' Raw service result read by Set_Item and GetStlbBauCatalog; OnGetData's catch block uses its
    ''' Nothing state to tell which step failed.
    ''' </summary>
    Private _resultSTLBData As STLBOnline.SBOGetDataResult
    ''' <summary>
    ''' XML text that GetData returns; InitBrowser empties it when the dialog ends with anything but
    ''' OK.
    ''' </summary>
    Private _result As String

    ''' <summary>
    ''' Running number for TextComplement marks, counted across all items of one document and reset
    ''' by BuildXMLString. For example, two complements in item 1 and one in item 2 get the marks
    ''' 01, 02 and 03.
    ''' </summary>
    Private _TextComplementNr As Integer = 0
    ''' <summary>
    ''' Delegates to EndSession; a second call does nothing because the service field is Nothing by
    ''' then.
    ''' </summary>
    Public Sub Disconnect() Implements STLBContractsOnline.Disconnect
        EndSession()
    End Sub

    ''' <summary>
    ''' Handler for the browser's data-ready event, so it runs while InitBrowser's ShowDialog is
    ''' still blocking. The helpers it calls after the fetch catch their own exceptions, so this
    ''' catch block is reached mainly when the service call fails.
    ''' </summary>
    Private Sub OnGetData(sender As Object, e As EventArgs)
        Try
            ' The error state, data and result are reset for each data delivery, so LastError and
            ' the result reflect only the latest export.
            _lastError = 0
            ' Cleared before the fetch so that, in the catch block, Nothing means the service call
            ' itself failed (CouldNotStartSession) and not a later step.
            _resultSTLBData = Nothing
            _result = String.Empty
            _resultSTLBData = _STLBService.GetData(_sessionID)
            PrintDataInToDebugWindow()
            _result = BuildXMLString()
            _isReady = False
            WriteDebugSummary()
        Catch ex As Exception
            AddErrorToList(ex)
            If _resultSTLBData Is Nothing Then
                _lastError = ESTLBError.CouldNotStartSession
            Else
                _lastError = ESTLBError.CouldNotExportData
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handler for the browser's close event. It detaches both handlers before disposing the form,
    ''' so the disposed form no longer calls into this object. Because the field is then set to
    ''' Nothing, the next InitBrowser call builds a fresh form.
    ''' </summary>
    Private Sub OnClose(sender As Object, e As EventArgs)
        Try
            ' A failure while detaching is ignored on purpose, so the form is still disposed.
            Try
                RemoveHandler _browser.OnDataReady, AddressOf OnGetData
                RemoveHandler _browser.OnClose, AddressOf OnClose
            Catch ex As Exception
            End Try
            CType(_browser, Form).Dispose()
            _browser = Nothing
            _isReady = True
        Catch ex As Exception
            AddErrorToList(ex)
            _lastError = ESTLBError.CouldNotExportData
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when a debugger is attached. It overwrites a fixed file with the result in UTF-16,
    ''' where False means no appending, and it swallows any failure so debug output never affects
    ''' the export.
    ''' </summary>
    Private Sub WriteDebugSummary()
        Try
            If Debugger.IsAttached Then
                My.Computer.FileSystem.WriteAllText("H:\Arbeit\Testdaten\STLBOnline\ResultFile\result.xml", _result, False, New UnicodeEncoding())

                If _errList.Count > 0 Then
                    For Each msg In _errList

                    Next
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the whole document in a fixed order: the template first, then the date and time
    ''' fields, then the items appended to Itemlist. Set_GAEBInfo and Set_Item navigate by element
    ''' names, so renaming anything in xDocumentPattern must be mirrored in those two methods.
    ''' Returns an empty string if building fails.
    ''' </summary>
    Private Function BuildXMLString() As String
        Try
            ' Resets the complement counter so each document numbers its marks from 01.
            _TextComplementNr = 0
            Dim xDoc As New XDocument(New XDeclaration("1.0", "UTF-16", "yes"))
            Dim mainElement As XElement = xDocumentPattern()
            xDoc.Add(mainElement)

            Set_GAEBInfo(xDoc)
            Set_Item(xDoc)

            Return xDoc.ToStringWithEncoding
        Catch ex As Exception
            AddErrorToList(ex)
            _lastError = ESTLBError.CouldNotExportData
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Fills the template's empty Date and Time elements from the local clock in the formats
    ''' yyyy-MM-dd and HH:mm:ss. HH is the 24-hour clock, so 2:05:09 in the afternoon is written as
    ''' 14:05:09. Now is read twice, so the two values come from separate clock readings.
    ''' </summary>
    Private Sub Set_GAEBInfo(xDoc As XDocument)
        Try
            Dim GAEBInfo As XElement = xDoc.Element(_xNS + "GAEB").Element(_xNS + "GAEBInfo")
            Dim value As String = Now.ToString("yyyy-MM-dd")
            GAEBInfo.Element(_xNS + "Date").Value = value
            value = Now.ToString("HH:mm:ss")
            GAEBInfo.Element(_xNS + "Time").Value = value
        Catch ex As Exception
            AddErrorToList(ex)
            _lastError = ESTLBError.CouldNotExportData
        End Try
    End Sub

    ''' <summary>
    ''' Finds Itemlist by local name only, then appends one Item per group in result order. The item
    ''' number goes into the ID with six-digit zero padding and into RNoPart as is: for item 7 that
    ''' gives ID000007 and 7. An exception stops the loop but keeps the items already appended, and
    ''' a missing Itemlist raises the same kind of caught exception on the first Add.
    ''' </summary>
    Private Sub Set_Item(xDoc As XDocument)
        Try
            Dim boQItemList As XElement = (From e As XElement In xDoc.Descendants Where e.Name.LocalName = "Itemlist").FirstOrDefault
            Dim itemNr As Integer = 0
            For Each grp In _resultSTLBData.Groups
                itemNr += 1
                ' The XElement constructor enumerates iterator content right away, so the helper
                ' iterators and their counter increments run in item order. A helper that returns
                ' Nothing simply contributes no child element.
                Dim itm = New XElement(_xNS + "Item",
                    New XAttribute("ID", "ID" & itemNr.ToString("000000")),
                    New XAttribute("RNoPart", itemNr.ToString),
                    New XElement(_xNS + "Qty", "0.000"),
                    New XElement(_xNS + "QU", grp.Unit),
                    GetItemCtlgAssign(grp),
                    New XElement(_xNS + "UP", grp.Price.UnitPrice.Value),
                    GetItemUPComps(grp.Price.UnitPrice),
                    GetItemDescription(grp)
                )
                boQItemList.Add(itm)
            Next
        Catch ex As Exception
            _lastError = ESTLBError.CouldNotExportData
            AddErrorToList(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Description holds the STLBBau reference followed by CompleteText. On failure it returns
    ''' Nothing, so the Item is written without a Description instead of the loop being stopped.
    ''' </summary>
    Private Function GetItemDescription(grp As SBOGroup) As XElement
        Try
            Return New XElement(_xNS + "Description",
                GetItemDescriptionSTLBBau(grp),
                GetItemDescriptionCompleteText(grp)
            )
        Catch ex As Exception
            AddErrorToList(ex)
            _lastError = ESTLBError.CouldNotExportData
            Return Nothing
        End Try
    End Function

    Private Function GetItemDescriptionSTLBBau(grp As SBOGroup) As XElement
        Try
            Return New XElement(_xNS + "STLBBau",
                GetStlbBauCatalog(grp),
                GetStlbBauID(grp)
            )
        Catch ex As Exception
            AddErrorToList(ex)
            _lastError = ESTLBError.CouldNotExportData
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' If several WC taxonomies exist, the last one wins; with none, WCtg is written empty. The
    ''' catalog year and month are joined with a hyphen exactly as they come from the result, with
    ''' no padding added here. Group receives the group Id and CostGrp receives its Identifier.
    ''' </summary>
    Private Function GetStlbBauCatalog(grp As SBOGroup) As XElement
        Try
            Dim wc = String.Empty
            For Each tax In grp.Taxonomies
                If tax.Type = SBOTaxonomyType.WC Then
                    wc = tax.Value
                End If
            Next

            Return New XElement(_xNS + "STLBBauCtlg",
                New XElement(_xNS + "CtlgName", _resultSTLBData.CatalogName),
                New XElement(_xNS + "VersDate", _resultSTLBData.CatalogVersionYear & "-" & _resultSTLBData.CatalogVersionMonth),
                New XElement(_xNS + "WCtg", wc),
                New XElement(_xNS + "Group", grp.Id.ToString),
                New XElement(_xNS + "CostGrp", grp.Identifier))
        Catch ex As Exception
            AddErrorToList(ex)
            _lastError = ESTLBError.CouldNotExportData
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Emits one STLBBauID per recognised property. Domain properties carry an ident, an index and
    ''' a value id; numeric properties carry an ident and an index; complement properties carry only
    ''' the ident; any other property type is skipped. An exception during enumeration ends the
    ''' sequence, but the elements already yielded are kept.
    ''' </summary>
    Private Iterator Function GetStlbBauID(grp As SBOGroup) As IEnumerable(Of XElement)
        Try
            For Each prop In grp.Properties
                If TypeOf prop Is SBODomainProperty Then
                    Yield New XElement(_xNS + "STLBBauID",
                        New XElement(_xNS + "ArtChrIdent", prop.Id),
                        New XElement(_xNS + "ArtChIdx", prop.Idx),
                        New XElement(_xNS + "ChVIdent", CType(prop, SBODomainProperty).ValueId),
                        GetStlbBauIDOutlTextPart())
                ElseIf TypeOf prop Is SBONumericProperty Then
                    Yield New XElement(_xNS + "STLBBauID",
                        New XElement(_xNS + "ArtChrIdent", prop.Id),
                        New XElement(_xNS + "ArtChIdx", prop.Idx),
                        GetStlbBauIDOutlTextPart())
                ElseIf TypeOf prop Is SBOComplementProperty Then
                    Yield New XElement(_xNS + "STLBBauID",
                        New XElement(_xNS + "ArtChrIdent", prop.Id),
                        GetStlbBauIDOutlTextPart())
                End If
            Next
        Catch ex As Exception
            AddErrorToList(ex)
            _lastError = ESTLBError.CouldNotExportData
        End Try
    End Function

    Private Function GetStlbBauIDOutlTextPart() As XElement
        Return Nothing
    End Function

    ''' <summary>
    ''' The detail text comes from the group's text parts, while the outline text is only the
    ''' group's brief description in a single span.
    ''' </summary>
    Private Function GetItemDescriptionCompleteText(grp As SBOGroup) As XElement
        Try
            Return New XElement(_xNS + "CompleteText",
                New XElement(_xNS + "DetailTxt", GetItemTextLines(grp)),
                New XElement(_xNS + "OutlineText",
                    New XElement(_xNS + "OutlTxt",
                        New XElement(_xNS + "TextOutlTxt",
                            New XElement(_xNS + "span", grp.BriefDescription))))
                )
        Catch ex As Exception
            AddErrorToList(ex)
            _lastError = ESTLBError.CouldNotExportData
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps each detail part to a Text element, or to a TextComplement element for complement
    ''' parts. A numeric part becomes its head items, then its editable value as a span, then its
    ''' tail items. Part types that are not listed produce nothing.
    ''' </summary>
    Private Iterator Function GetItemTextLines(grp As SBOGroup) As IEnumerable(Of XElement)
        Try
            For Each part In grp.DetailDescription
                If TypeOf part Is SBOAlphanumericTextPart Then
                    Yield New XElement(_xNS + "Text", ReadTextPartItem(CType(part, SBOAlphanumericTextPart).Text))
                ElseIf TypeOf part Is SBOStructureTextPart Then
                    Yield New XElement(_xNS + "Text", ReadTextPartItem(CType(part, SBOStructureTextPart).Text))
                ElseIf TypeOf part Is SBONumericTextPart Then
                    Yield New XElement(_xNS + "Text",
                        ReadTextPartItem(CType(part, SBONumericTextPart).Head),
                        New XElement(_xNS + "span", CType(part, SBONumericTextPart).EditableText.Text),
                        ReadTextPartItem(CType(part, SBONumericTextPart).Tail))
                ElseIf TypeOf part Is SBOComplementTextPart Then
                    Dim compl As SBOComplementTextPart = CType(part, SBOComplementTextPart)
                    ' Incremented before use, so the first mark is 01. The "00" format only sets a
                    ' minimum width, so a hundredth complement gets the mark 100.
                    _TextComplementNr += 1
                    Yield New XElement(_xNS + "TextComplement",
                        New XAttribute("MarkLbl", _TextComplementNr.ToString("00")),
                        New XAttribute("Kind", GetComplementKind(grp, compl.PropertyId)),
                        New XAttribute("ArtChrIdent", compl.PropertyId.ToString),
                        New XElement(_xNS + "ComplCaption", ReadTextPartItem(compl.Head)),
                        New XElement(_xNS + "ComplBody", ReadTextPartItem(compl.EditableText)),
                        New XElement(_xNS + "ComplTail", ReadTextPartItem(compl.Tail)))
                End If
            Next
        Catch ex As Exception
            AddErrorToList(ex)
            _lastError = ESTLBError.CouldNotExportData
        End Try
    End Function

    ''' <summary>
    ''' Turns spans into span elements and breaks into br elements and drops any other item kind. A
    ''' Nothing array makes For Each throw; that exception is caught here, so the caller gets an
    ''' empty sequence. This method only logs errors and leaves _lastError unchanged.
    ''' </summary>
    Private Iterator Function ReadTextPartItem(tpis As SBOTextPartItem()) As IEnumerable(Of XElement)
        Try
            For Each tpi In tpis
                If TypeOf tpi Is SBOSpan Then
                    Yield New XElement(_xNS + "span", CType(tpi, SBOSpan).Text)
                ElseIf TypeOf tpi Is SBOBreak Then
                    Yield New XElement(_xNS + "br")
                End If
            Next
        Catch ex As Exception
            AddErrorToList(ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps each DIN 276 taxonomy edition to one of the four CtlgID values the template declares in
    ''' BoQInfo, so every CtlgAssign points to a declared catalog. WC is left out here because
    ''' GetStlbBauCatalog writes it to WCtg, and other taxonomy types are ignored.
    ''' </summary>
    Private Iterator Function GetItemCtlgAssign(gr As SBOGroup) As IEnumerable(Of XElement)
        Try
            For Each tax In gr.Taxonomies
                Select Case tax.Type
                    Case SBOTaxonomyType.DIN276_06
                        Yield New XElement(_xNS + "CtlgAssign",
                            New XElement(_xNS + "CtlgID", "idDIN276_2006"),
                            New XElement(_xNS + "CtlgCode", tax.Value))
                    Case SBOTaxonomyType.DIN276_08
                        Yield New XElement(_xNS + "CtlgAssign",
                            New XElement(_xNS + "CtlgID", "idDIN276_2008"),
                            New XElement(_xNS + "CtlgCode", tax.Value))
                    Case SBOTaxonomyType.DIN276_81
                        Yield New XElement(_xNS + "CtlgAssign",
                            New XElement(_xNS + "CtlgID", "idDIN276_1981"),
                            New XElement(_xNS + "CtlgCode", tax.Value))
                    Case SBOTaxonomyType.DIN276_93
                        Yield New XElement(_xNS + "CtlgAssign",
                            New XElement(_xNS + "CtlgID", "idDIN276_1993"),
                            New XElement(_xNS + "CtlgCode", tax.Value))
                    Case SBOTaxonomyType.WC

                    Case Else

                End Select
            Next
        Catch ex As Exception
            AddErrorToList(ex)
        End Try
    End Function

    ''' <summary>
    ''' Wage, material, equipment and other parts become UPComp1 to UPComp4, matching the four
    ''' component labels in the template. Elements appear in the order of PriceParts, not sorted by
    ''' component number.
    ''' </summary>
    Private Iterator Function GetItemUPComps(pr As SBOUnitPrice) As IEnumerable(Of XElement)
        Try
            For Each part In pr.PriceParts
                If TypeOf part Is SBOPricePartWage Then
                    Yield New XElement(_xNS + "UPComp1", part.Value)
                ElseIf TypeOf part Is SBOPricePartMaterial Then
                    Yield New XElement(_xNS + "UPComp2", part.Value)
                ElseIf TypeOf part Is SBOPricePartEquipment Then
                    Yield New XElement(_xNS + "UPComp3", part.Value)
                ElseIf TypeOf part Is SBOPricePartOther Then
                    Yield New XElement(_xNS + "UPComp4", part.Value)
                End If
            Next
        Catch ex As Exception
            AddErrorToList(ex)
        End Try
    End Function

    ''' <summary>
    ''' A bidder complement gives "Bidder" and any other complement type gives "Owner". A missing or
    ''' non-complement property gives an empty string, so the Kind attribute is still written, but
    ''' empty.
    ''' </summary>
    Private Function GetComplementKind(grp As SBOGroup, propID As Integer) As String
        Try
            Dim prop As SBOProperty = FindProperty(grp, propID)
            If TypeOf prop Is SBOComplementProperty Then
                If CType(prop, SBOComplementProperty).Type = SBOComplementPropertyType.bidder Then
                    Return "Bidder"
                Else
                    Return "Owner"
                End If
            End If
        Catch ex As Exception
            AddErrorToList(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Linear search that returns the first property with a matching Id, or Nothing when the group
    ''' is Nothing or no property matches.
    ''' </summary>
    Private Function FindProperty(grp As SBOGroup, id As Integer) As SBOProperty
        If grp Is Nothing Then
            Return Nothing
        End If
        For Each prop In grp.Properties
            If prop.Id = id Then
                Return prop
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a fresh skeleton on every call, so no content carries over between exports. Date and
    ''' Time are left empty for Set_GAEBInfo, and the Itemlist inside BoQBody is left empty for
    ''' Set_Item.
    ''' </summary>
    Private Function xDocumentPattern() As XElement
        Dim ele As New XElement(XName.Get("GAEB", NS))

        ' Declaring NS as the xmlns attribute makes it the default namespace, so the serialized
        ' elements have no prefix.
        ele.Add(New XAttribute(XName.Get("xmlns", ""), NS))
        ele.Add(New XElement(XName.Get("GAEBInfo", NS),
                             New XElement(XName.Get("Version", NS)) With {.Value = "3.1"},
                             New XElement(XName.Get("VersDate", NS)) With {.Value = "2009-12"},
                             New XElement(XName.Get("Date", NS)) With {.Value = ""},
                             New XElement(XName.Get("Time", NS)) With {.Value = ""},
                             New XElement(XName.Get("ProgSystem", NS)) With {.Value = "MiraTix"},
                             New XElement(XName.Get("ProgName", NS)) With {.Value = "MiraTix"}
                            )
                )

        ele.Add(New XElement(XName.Get("PrjInfo", NS),
            New XElement(XName.Get("NamePrj", NS)) With {.Value = "solmeRel"},
            New XElement(XName.Get("Cur", NS)) With {.Value = "EUR"}
            ))

        ' Award holds a single BoQ. Its BoQInfo declares four unit price components, whose labels
        ' apply in order to UPComp1 to UPComp4, and the four DIN 276 catalogs that
        ' GetItemCtlgAssign refers to.
        ele.Add(New XElement(XName.Get("Award", NS),
            New XElement(XName.Get("DP", NS)) With {.Value = "81"},
            New XElement(XName.Get("AwardInfo", NS),
                New XElement(XName.Get("Cur", NS)) With {.Value = "EUR"}),
            New XElement(XName.Get("BoQ", NS),
                New XAttribute(XName.Get("ID", ""), "BoQID1"),
                New XElement(XName.Get("BoQInfo", NS),
                    New XElement(XName.Get("Name", NS)) With {.Value = ""},
                    New XElement(XName.Get("LblBoQ", NS)) With {.Value = ""},
                    New XElement(XName.Get("OutlCompl", NS)) With {.Value = "AllTxt"},
                    New XElement(XName.Get("BoQBkdn", NS),
                        New XElement(XName.Get("Type", NS)) With {.Value = ""},
                        New XElement(XName.Get("Length", NS)) With {.Value = ""},
                        New XElement(XName.Get("Num", NS)) With {.Value = ""}
                    ),
                    New XElement(XName.Get("NoUPComps", NS)) With {.Value = "4"},
                    New XElement(XName.Get("LblUPComp1", NS)) With {.Value = "Löhne"},
                    New XElement(XName.Get("LblUPComp2", NS)) With {.Value = "Stoffe"},
                    New XElement(XName.Get("LblUPComp3", NS)) With {.Value = "Geräte"},
                    New XElement(XName.Get("LblUPComp4", NS)) With {.Value = "Sonstige"},
                    New XElement(XName.Get("LblTime", NS)) With {.Value = "Stunden"},
                    New XElement(XName.Get("Ctlg", NS),
                        New XElement(XName.Get("CtlgID", NS)) With {.Value = "idDIN276_1981"},
                        New XElement(XName.Get("CtlgType", NS)) With {.Value = "cost group DIN 276-81"},
                        New XElement(XName.Get("CtlgName", NS)) With {.Value = "DIN 276-81"}
                    ),
                    New XElement(XName.Get("Ctlg", NS),
                        New XElement(XName.Get("CtlgID", NS)) With {.Value = "idDIN276_1993"},
                        New XElement(XName.Get("CtlgType", NS)) With {.Value = "cost group DIN 276-93"},
                        New XElement(XName.Get("CtlgName", NS)) With {.Value = "DIN 276-93"}
                    ),
                    New XElement(XName.Get("Ctlg", NS),
                        New XElement(XName.Get("CtlgID", NS)) With {.Value = "idDIN276_2006"},
                        New XElement(XName.Get("CtlgType", NS)) With {.Value = "cost group DIN 276-06"},
                        New XElement(XName.Get("CtlgName", NS)) With {.Value = "DIN 276-06"}
                    ),
                    New XElement(XName.Get("Ctlg", NS),
                        New XElement(XName.Get("CtlgID", NS)) With {.Value = "idDIN276_2008"},
                        New XElement(XName.Get("CtlgType", NS)) With {.Value = "cost group DIN 276-1 2008-12"},
                        New XElement(XName.Get("CtlgName", NS)) With {.Value = "DIN 276-1 2008-12"}
                    )
                ),
                New XElement(XName.Get("BoQBody", NS),
                    New XElement(XName.Get("Itemlist", NS)) With {.Value = ""}
                )
            )
        ))

        Return ele
    End Function

    Private Sub PrintDataInToDebugWindow()
        Try
            Dim resData As SBOGroup() = _resultSTLBData.Groups
            Dim msgList As SBOAPIMessage() = _resultSTLBData.Messages
            For Each item As SBOAPIMessage In msgList
            Next
            For Each grp In resData
                Dim j As Long = 0
                For Each part In grp.Price.UnitPrice.PriceParts
                    If TypeOf part Is SBOPricePartWage Then
                    ElseIf TypeOf part Is SBOPricePartMaterial Then
                    ElseIf TypeOf part Is SBOPricePartEquipment Then
                    End If
                Next

                For Each txtPart In grp.DetailDescription
                    j += 1
                    Dim partType As String = txtPart.GetType.Name
                    Select Case partType
                        Case "SBOAlphanumericTextPart"
                            Dim tp As SBOAlphanumericTextPart = txtPart
                            For Each itm As SBOTextPartItem In tp.Text
                                Dim tpi As SBOTextPartItem = itm
                                Dim itemType As String = tpi.GetType.Name
                                Select Case itemType
                                    Case "SBOSpan"
                                        Dim sp As SBOSpan = tpi
                                    Case "SBOBreak"
                                        Dim br As SBOBreak = tpi
                                End Select
                            Next
                        Case "SBOStructureTextPart"
                            Dim tp As SBOStructureTextPart = txtPart
                            For Each itm As SBOTextPartItem In tp.Text
                                Dim tpi As SBOTextPartItem = itm
                                Dim itemType As String = tpi.GetType.Name
                                Select Case itemType
                                    Case "SBOSpan"
                                        Dim sp As SBOSpan = tpi
                                    Case "SBOBreak"
                                        Dim br As SBOBreak = tpi
                                End Select
                            Next
                        Case "SBONumericTextPart"
                            Dim tp As SBONumericTextPart = txtPart
                            For Each itm As SBOTextPartItem In tp.Head
                                Dim tpi As SBOTextPartItem = itm
                                Dim sp As SBOSpan = tpi
                            Next

                            For Each itm As SBOTextPartItem In tp.Tail
                                Dim tpi As SBOTextPartItem = itm
                                Dim sp As SBOSpan = tpi
                            Next
                        Case "SBOComplementTextPart"
                            Dim tp As SBOComplementTextPart = txtPart
                            For Each itm As SBOTextPartItem In tp.Head
                                Dim tpi As SBOTextPartItem = itm
                                Dim itemType As String = tpi.GetType.Name

                                Select Case itemType
                                    Case "SBOSpan"
                                        Dim sp As SBOSpan = tpi
                                    Case "SBOBreak"
                                        Dim br As SBOBreak = tpi
                                End Select
                            Next

                            For Each itm As SBOTextPartItem In tp.Tail
                                Dim tpi As SBOTextPartItem = itm
                                Dim itemType As String = tpi.GetType.Name
                                Select Case itemType
                                    Case "SBOSpan"
                                        Dim sp As SBOSpan = tpi
                                    Case "SBOBreak"

                                End Select
                            Next

                            For Each itm As SBOTextPartItem In tp.EditableText
                                Dim tpi As SBOTextPartItem = itm
                                Dim itemType As String = tpi.GetType.Name
                                Select Case itemType
                                    Case "SBOSpan"
                                        Dim sp As SBOSpan = tpi
                                    Case "SBOBreak"

                                End Select
                            Next
                    End Select
                Next

                j = 0
                For Each prop In grp.Properties
                    j += 1
                    Dim propName As String = prop.GetType().Name
                    Select Case propName
                        Case "SBOComplementProperty"
                            Dim complProp As SBOComplementProperty = CType(prop, SBOComplementProperty)
                        Case Else

                    End Select
                Next

                For Each tax In grp.Taxonomies
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates the browser form only when none exists. Both handlers are attached before
    ''' navigation, so a data event raised by the page reaches OnGetData. ShowDialog then blocks
    ''' until the form closes. Only an OK result keeps the XML built during the dialog; Abort and
    ''' every other result empty it.
    ''' </summary>
    Private Function InitBrowser() As Boolean
        Try
            If _browser Is Nothing Then
                _browser = New frmChromeBrowser()
                AddHandler _browser.OnDataReady, AddressOf OnGetData
                AddHandler _browser.OnClose, AddressOf OnClose
                _browser.Navigate(New Uri(_url))
            End If

            ' The browser must be a Form for this cast and for the Dispose in OnClose to work.
            Dim result As System.Windows.Forms.DialogResult = CType(_browser, Form).ShowDialog()
            Select Case result
                Case DialogResult.OK

                Case DialogResult.Abort
                    _result = String.Empty
                Case Else
                    _result = String.Empty
            End Select
        Catch ex As Exception
            ' Shows the failure to the user and records it as a browser initialization error;
            ' GetData then returns an empty string.
            MessageBox.Show("Es ist ein Fehler bei der Initialisierung der Browserkomponennte aufgetreten:" & vbNewLine & vbNewLine & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            AddErrorToList(ex)
            _lastError = ESTLBError.CouldNotInitializeBrowser
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Public entry point: it shows the dialog and returns the XML string, or an empty string on
    ''' failure or cancel. Init must have succeeded first, because InitBrowser needs the GUI
    ''' address.
    ''' </summary>
    Function GetData() As String Implements STLBContractsOnline.GetData
        Try
            If Not InitBrowser() Then
                Return String.Empty
            End If

            Return _result
        Catch ex As Exception
            AddErrorToList(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Starts the session, initializes the GUI, shows any messages the service returns, and stores
    ''' the home GUI address. Service messages do not make it return False; only exceptions do.
    ''' Those exceptions are logged, but no error code is set here.
    ''' </summary>
    Function Init() As Boolean Implements STLBContractsOnline.Init
        Try
            If BeginSession() Then
                Dim initResult As SBOInitializeGuiResult = _STLBService.InitializeGui(_sessionID, "", False)
                ShowSBOMessages(initResult.Messages)
                Dim homeResult As SBOHomeGuiResult = _STLBService.HomeGui(_sessionID)
                _url = homeResult.GuiUrl
                Return True
            End If
        Catch ex As Exception
            AddErrorToList(ex)
        End Try
        Return False
    End Function

    Function LastError() As Integer Implements STLBContractsOnline.LastError
        Return _lastError
    End Function

    ''' <summary>
    ''' Shows one modal error box per message, with the code, the text and the value on separate
    ''' lines. The box is titled BeginSession even when Init calls this method, and nothing is shown
    ''' for Nothing.
    ''' </summary>
    Private Sub ShowSBOMessages(msgs As SBOAPIMessage())
        Try
            If msgs Is Nothing Then
                Return
            End If
            For Each msg As SBOAPIMessage In msgs
                MessageBox.Show(String.Format("Fehler bei der Initialisierung der Sitzung: {0}Code: {1}{0}Msg: {2}{0}Val: {3}", vbNewLine, msg.Code.ToString, msg.Message, msg.Value), "BeginSession", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates a new service client and starts a session with the stored credentials and the
    ''' language from Lng. Messages are shown, but the method still continues. If the result has no
    ''' Session, the exception is reported in a message box and the method returns False.
    ''' </summary>
    Private Function BeginSession() As Boolean
        Try
            _STLBService = New SBOService

            Dim sessionResult As SBOBeginSessionResult = _STLBService.BeginSession(_login, _pass, AppID, ConvLng)
            ShowSBOMessages(sessionResult.Messages)

            _sessionID = sessionResult.Session.Id
            Return True
        Catch ex As Exception
            MessageBox.Show(String.Format("Session konnte nicht gestartet werden!{0}{1}", vbNewLine, ex.Message), "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            AddErrorToList(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The inner Finally disposes the client and clears the field even if ending the session fails;
    ''' the outer catch then logs that failure.
    ''' </summary>
    Private Sub EndSession()
        Try
            If _STLBService Is Nothing Then
                Return
            End If
            Try
                _STLBService.EndSession(_sessionID)
            Finally
                _STLBService.Dispose()
                _STLBService = Nothing
            End Try
        Catch ex As Exception
            AddErrorToList(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Values are only stored; they take effect when Init next calls BeginSession, so this must be
    ''' called before Init.
    ''' </summary>
    Public Sub LoginData(user As String, pass As String) Implements STLBContractsOnline.LoginData
        _login = user
        _pass = pass
    End Sub

    ''' <summary>
    ''' Only the value "en" selects English; anything else, including Nothing, selects German.
    ''' </summary>
    Private Function ConvLng() As SBOLanguage
        Select Case Lng
            Case "en"
                Return SBOLanguage.eng

            Case Else
                Return SBOLanguage.deu

        End Select
    End Function

    ''' <summary>
    ''' Read only when BeginSession runs, so changing it later has no effect on an open session.
    ''' </summary>
    Public Property Lng As String Implements STLBContractsOnline.Lng

    Private Function AppID() As Guid
        Return New Guid(ONLINE_ID)
    End Function

    ''' <summary>
    ''' Builds a new Uri on each read; the constructor throws while the address is still Nothing,
    ''' that is, before a successful Init.
    ''' </summary>
    Public ReadOnly Property GuiURL As Uri Implements STLBContractsOnline.GuiURL
        Get
            Return New Uri(_url)
        End Get
    End Property

    Public ReadOnly Property IsReady As Boolean Implements STLBContractsOnline.IsReady
        Get
            Return _isReady
        End Get
    End Property

    ''' <summary>
    ''' Returns the internal list itself, so callers see later additions and any change they make
    ''' affects this object.
    ''' </summary>
    Public ReadOnly Property ErrorsList As IList(Of String) Implements STLBContractsOnline.ErrorsList
        Get
            Return _errList
        End Get
    End Property

    Private Sub AddErrorToList(exc As Exception)
        Try
            Dim st As StackTrace = New StackTrace(exc, True)
            Dim sf As StackFrame = st.GetFrame(0)
            Dim msg As String = String.Format("name {0}: line {1}: msg {2}", sf.GetMethod.Name, sf.GetFileLineNumber, exc.Message)
            _errList.Add(msg)
        Catch ex As Exception
        End Try
    End Sub
End Class
