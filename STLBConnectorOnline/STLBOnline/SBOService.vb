Option Strict On
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

'The rest of the generated client of the online service that Reference.vb begins: the calls
'STLBOnlineCore makes, the data classes it reads and the types Reference.vb's delegates name.
Namespace STLBOnline

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2556.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     WebServiceBindingAttribute(Name:="SBOServiceSoap", [Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Partial Public Class SBOService
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' Shared by every SoapDocumentMethod attribute below: each action is this namespace plus
        ''' the method name, and requests and responses are wrapped in elements of this namespace.
        ''' </summary>
        Private Const NS As String = "http://weltetro.de/SBOService/V1"

        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The endpoint comes from the application settings, so another server needs no code
            ' change; setting Url after construction overrides it.
            Me.Url = Global.STLBConnectorOnline.My.MySettings.Default.STLBConnectorOnline_STLBOnline_SBOService
        End Sub

        '''<remarks/>
        <SoapDocumentMethodAttribute(NS & "/BeginSession", RequestNamespace:=NS, ResponseNamespace:=NS, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
        Public Function BeginSession(ByVal login As String, ByVal password As String, ByVal appId As System.Guid, ByVal lng As SBOLanguage) As SBOBeginSessionResult
            ' Invoke sends the arguments in this order as elements named like the parameters and
            ' returns the decoded response parts; a SOAP fault surfaces as a SoapException.
            Dim results() As Object = Me.Invoke("BeginSession", New Object() {login, password, appId, lng})
            ' The response holds only the return value, at index 0.
            Return CType(results(0),SBOBeginSessionResult)
        End Function

        '''<remarks/>
        <SoapDocumentMethodAttribute(NS & "/InitializeGui", RequestNamespace:=NS, ResponseNamespace:=NS, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
        Public Function InitializeGui(ByVal sessionId As System.Guid, ByVal startGroup As String, ByVal shopMode As Boolean) As SBOInitializeGuiResult
            ' startGroup and shopMode are passed through unchanged; the result carries only
            ' Messages.
            Dim results() As Object = Me.Invoke("InitializeGui", New Object() {sessionId, startGroup, shopMode})
            Return CType(results(0),SBOInitializeGuiResult)
        End Function

        '''<remarks/>
        <SoapDocumentMethodAttribute(NS & "/HomeGui", RequestNamespace:=NS, ResponseNamespace:=NS, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
        Public Function HomeGui(ByVal sessionId As System.Guid) As SBOHomeGuiResult
            ' Takes only the session id; its result adds GuiUrl beside Messages.
            Dim results() As Object = Me.Invoke("HomeGui", New Object() {sessionId})
            Return CType(results(0),SBOHomeGuiResult)
        End Function

        '''<remarks/>
        <SoapDocumentMethodAttribute(NS & "/GetData", RequestNamespace:=NS, ResponseNamespace:=NS, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
        Public Function GetData(ByVal sessionId As System.Guid) As SBOGetDataResult
            ' Returns the groups together with the catalogue name and version for this session.
            Dim results() As Object = Me.Invoke("GetData", New Object() {sessionId})
            Return CType(results(0),SBOGetDataResult)
        End Function

        '''<remarks/>
        <SoapDocumentMethodAttribute(NS & "/EndSession", RequestNamespace:=NS, ResponseNamespace:=NS, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
        Public Sub EndSession(ByVal sessionId As System.Guid)
            ' No return value, so the response array is not read; failures still throw from
            ' Invoke.
            Me.Invoke("EndSession", New Object() {sessionId})
        End Sub
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOAPIMessage
        ''' <summary>
        ''' Each result carries an array of these; Code, Message and Value are kept as sent, with no
        ''' checking here.
        ''' </summary>
        Public Property Code As Integer
        Public Property Message As String
        Public Property Value As String
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOSession
        ''' <summary>
        ''' A Guid, the same type every later call takes as sessionId.
        ''' </summary>
        Public Property Id As System.Guid
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOBeginSessionResult
        ''' <summary>
        ''' Messages stays Nothing when the response has no such element, so readers should check
        ''' before looping.
        ''' </summary>
        Public Property Messages As SBOAPIMessage()
        ''' <summary>
        ''' Session likewise stays Nothing when the response omits it.
        ''' </summary>
        Public Property Session As SBOSession
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOInitializeGuiResult
        ''' <summary>
        ''' Nothing but Messages comes back, so they are the only outcome InitializeGui reports
        ''' besides an exception.
        ''' </summary>
        Public Property Messages As SBOAPIMessage()
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOHomeGuiResult
        Public Property Messages As SBOAPIMessage()
        ''' <summary>
        ''' A plain string; the online contract exposes GuiURL as a Uri, so it needs converting.
        ''' </summary>
        Public Property GuiUrl As String
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOGetDataResult
        ''' <summary>
        ''' Every result type has its own Messages array; no base class is shared between them.
        ''' </summary>
        Public Property Messages As SBOAPIMessage()
        ''' <summary>
        ''' One entry per group; with no groups the array may be Nothing rather than empty.
        ''' </summary>
        Public Property Groups As SBOGroup()
        Public Property CatalogName As String
        ''' <summary>
        ''' Year and month arrive as strings and are not parsed here.
        ''' </summary>
        Public Property CatalogVersionYear As String
        Public Property CatalogVersionMonth As String
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOGroup
        Public Property Id As Integer
        Public Property Identifier As String
        Public Property Unit As String
        Public Property BriefDescription As String
        Public Property Price As SBOPrice
        ''' <summary>
        ''' Taxonomies, Properties and DetailDescription hold derived types; the XmlInclude lists on
        ''' their base classes are what let them deserialize.
        ''' </summary>
        Public Property Taxonomies As SBOTaxonomy()
        Public Property Properties As SBOProperty()
        Public Property DetailDescription As SBOTextPart()
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOPrice
        ''' <summary>
        ''' Price holds no amount of its own; the amount sits in UnitPrice.Value, and a missing
        ''' UnitPrice element leaves it Nothing.
        ''' </summary>
        Public Property UnitPrice As SBOUnitPrice
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOUnitPrice
        ''' <summary>
        ''' Decimal keeps amounts such as 48.50 exact; the parts are listed separately, and nothing
        ''' here checks that they add up to Value.
        ''' </summary>
        Public Property Value As Decimal
        ''' <summary>
        ''' The list may mix the four SBOPricePart subclasses; each element's xsi:type picks the
        ''' concrete class.
        ''' </summary>
        Public Property PriceParts As SBOPricePart()
    End Class

    '''<remarks/>
    <XmlIncludeAttribute(GetType(SBOPricePartWage)), XmlIncludeAttribute(GetType(SBOPricePartMaterial)),  _
     XmlIncludeAttribute(GetType(SBOPricePartEquipment)), XmlIncludeAttribute(GetType(SBOPricePartOther)),  _
     XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public MustInherit Class SBOPricePart
        ''' <summary>
        ''' XmlSerializer cannot create an abstract type, so every part must arrive with an xsi:type
        ''' naming one of the four included subclasses; those subclasses add no data of their own.
        ''' </summary>
        Public Property Value As Decimal
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOPricePartWage
        Inherits SBOPricePart
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOPricePartMaterial
        Inherits SBOPricePart
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOPricePartEquipment
        Inherits SBOPricePart
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOPricePartOther
        Inherits SBOPricePart
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOTaxonomy
        ''' <summary>
        ''' Type says which kind of classification Value holds; both are stored unchanged.
        ''' </summary>
        Public Property Type As SBOTaxonomyType
        Public Property Value As String
    End Class

    '''<remarks/>
    <XmlIncludeAttribute(GetType(SBODomainProperty)), XmlIncludeAttribute(GetType(SBONumericProperty)),  _
     XmlIncludeAttribute(GetType(SBOComplementProperty)),  _
     XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public MustInherit Class SBOProperty
        ''' <summary>
        ''' Every property kind has Id and Idx; only the domain and complement kinds add a field.
        ''' </summary>
        Public Property Id As Integer
        Public Property Idx As Integer
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBODomainProperty
        Inherits SBOProperty
        Public Property ValueId As Integer
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBONumericProperty
        Inherits SBOProperty
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOComplementProperty
        Inherits SBOProperty
        Public Property Type As SBOComplementPropertyType
    End Class

    '''<remarks/>
    <XmlIncludeAttribute(GetType(SBOAlphanumericTextPart)), XmlIncludeAttribute(GetType(SBOStructureTextPart)),  _
     XmlIncludeAttribute(GetType(SBONumericTextPart)), XmlIncludeAttribute(GetType(SBOComplementTextPart)),  _
     XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public MustInherit Class SBOTextPart
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOAlphanumericTextPart
        Inherits SBOTextPart
        ''' <summary>
        ''' Alphanumeric and structure parts hold the same item list; only the element's type tells
        ''' them apart.
        ''' </summary>
        Public Property Text As SBOTextPartItem()
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOStructureTextPart
        Inherits SBOTextPart
        Public Property Text As SBOTextPartItem()
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBONumericTextPart
        Inherits SBOTextPart
        ''' <summary>
        ''' A numeric part is split into Head, one editable span and Tail; its editable text is a
        ''' single SBOSpan, not a list.
        ''' </summary>
        Public Property Head As SBOTextPartItem()
        Public Property EditableText As SBOSpan
        Public Property Tail As SBOTextPartItem()
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOComplementTextPart
        Inherits SBOTextPart
        ''' <summary>
        ''' Unlike the numeric part, the complement part's editable text is a list of items, and it
        ''' names its property by PropertyId.
        ''' </summary>
        Public Property PropertyId As Integer
        Public Property Head As SBOTextPartItem()
        Public Property EditableText As SBOTextPartItem()
        ''' <summary>
        ''' Tail closes the text after the editable part, as in SBONumericTextPart.
        ''' </summary>
        Public Property Tail As SBOTextPartItem()
    End Class

    '''<remarks/>
    <XmlIncludeAttribute(GetType(SBOSpan)), XmlIncludeAttribute(GetType(SBOBreak)),  _
     XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public MustInherit Class SBOTextPartItem
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOSpan
        Inherits SBOTextPartItem
        ''' <summary>
        ''' Only spans carry text; SBOBreak has no members, so a break is known by its type alone.
        ''' </summary>
        Public Property Text As String
    End Class

    '''<remarks/>
    <XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Class SBOBreak
        Inherits SBOTextPartItem
    End Class

    '''<remarks/>
    Public Class SBOBatchComputeResult
    End Class

    '''<remarks/>
    Public Class SBOSetDataGuiResult
    End Class

    '''<remarks/>
    Public Class SBOShopGuiResult
    End Class

    '''<remarks/>
    Public Class InitializeGuiCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        ''' <summary>
        ''' These event args carry only the error, the cancel flag and the user state; none of them
        ''' holds a result.
        ''' </summary>
        Friend Sub New(ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
        End Sub
    End Class

    '''<remarks/>
    Public Class GetDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        ''' <summary>
        ''' Same shape as the other completed-event args, and constructed only inside this assembly,
        ''' as Friend allows.
        ''' </summary>
        Friend Sub New(ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
        End Sub
    End Class

    '''<remarks/>
    Public Class EndSessionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Friend Sub New(ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
        End Sub
    End Class

    '''<remarks/>
    Public Class HomeGuiCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Friend Sub New(ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
        End Sub
    End Class

    '''<remarks/>
    Public Class BeginSessionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Friend Sub New(ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
        End Sub
    End Class
End Namespace
