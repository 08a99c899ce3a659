Imports nsEVBEVIK.nsRedirect

Namespace STLBConnector
    ''' <summary>
    ''' A connector to the first product of one type that the redirect offers: GetData asks it for
    ''' its GAEB data (ProcessXML) and keeps the return code for LastError.
    ''' </summary>
    Public MustInherit Class ProductImport
        Implements STLBContracts.STLBContracts

        ''' <summary>
        ''' Picks which product list to read from the redirect's DBDUIV2 object, e.g.
        ''' GetTEProductList for STLBImport.
        ''' </summary>
        Private ReadOnly _productList As Func(Of IDBDUIV2, String)
        ''' <summary>
        ''' The request XML, sent as is to ProcessXML; subclasses differ only in this and the list
        ''' function.
        ''' </summary>
        Private ReadOnly _request As String
        Private _factory As TDBDUIFactory
        Private _productGuid As String
        ''' <summary>
        ''' 0 until the first GetData, whatever Init did.
        ''' </summary>
        Private _lastError As Integer

        Protected Sub New(productList As Func(Of IDBDUIV2, String), request As String)
            _productList = productList
            _request = request
        End Sub

        ''' <summary>False when the redirect offers no product of this type.</summary>
        Public Function Init() As Boolean Implements STLBContracts.STLBContracts.Init
            _factory = New TDBDUIFactory
            ' The list is XML with Product children carrying a GUID attribute; an empty or Nothing
            ' list means no product.
            Dim list = _productList(_factory.GetDBDUIV2())
            If String.IsNullOrEmpty(list) Then Return False
            ' Only the first Product is used; malformed XML throws an XmlException from Parse.
            Dim product = XElement.Parse(list).Elements("Product").FirstOrDefault
            If product Is Nothing Then Return False
            ' A Product without a GUID attribute throws a NullReferenceException here.
            _productGuid = product.Attribute("GUID").Value
            Return True
        End Function

        Public Function GetData() As String Implements STLBContracts.STLBContracts.GetData
            Dim response As String = Nothing
            Dim responseData As String = Nothing
            ' Needs a successful Init first, which sets _factory and _productGuid; the response
            ' text is dropped and only responseData is returned, even when the code is not 0.
            _lastError = _factory.GetDBDUIV2().ProcessXML(_productGuid, _request, "", response, responseData)
            Return responseData
        End Function

        Public Function LastError() As Integer Implements STLBContracts.STLBContracts.LastError
            Return _lastError
        End Function

        Public Sub Disconnect() Implements STLBContracts.STLBContracts.Disconnect
            If _factory Is Nothing Then Return
            ' Connections are reset before the factory is disposed, while it is still usable.
            _factory.GetDBDUIV2().ResetActiveConnections()
            _factory.Dispose()
            ' Cleared so that a second Disconnect returns at once and a later Init builds a new
            ' factory.
            _factory = Nothing
        End Sub
    End Class

    ''' <summary>STLB-Bau: the first TE product.</summary>
    Public Class STLBImport
        Inherits ProductImport
        Public Sub New()
            MyBase.New(Function(d) d.GetTEProductList(), "<Request xmlns=""http://www.belnoro.de/ProcessXML""><GAEBOutCommand /></Request>")
        End Sub
    End Class
End Namespace

Namespace STLBConnectorZ
    ''' <summary>STLB-Bau Z: the first BT product.</summary>
    Public Class STLBImportZ
        Inherits STLBConnector.ProductImport
        Public Sub New()
            ' Uses another list and a request with its own namespace and command element.
            MyBase.New(Function(d) d.GetBTProductList(), "<Request xmlns=""http://www.belnoro.de/ProcessXML-BAUZ""><PosList_GAEBOutCommand /></Request>")
        End Sub
    End Class
End Namespace

Namespace DBDKAConnector
    ''' <summary>DBD-KostenAnsätze: the first KA product.</summary>
    Public Class DBDKAImport
        Inherits STLBConnector.ProductImport
        Public Sub New()
            MyBase.New(Function(d) d.GetKAProductList(), "<Request xmlns=""http://www.belnoro.de/ProcessXML""><GAEBOutCommand /></Request>")
        End Sub
    End Class
End Namespace
