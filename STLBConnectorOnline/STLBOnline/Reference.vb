' Carries the outcome of asynchronous web-service calls back to the code that started them. Each
' operation has a completed-event delegate, and its handler receives an event-args object holding
' the call's error, cancellation flag, user state and raw result array. The args classes keep that
' array as handed to them and turn its first element into the operation's typed result only on
' request, after checking that the call neither failed nor was cancelled. The enums give the
' integer codes used here for values the service exchanges in XML under its own namespace. Option
' Strict On is why each result needs an explicit CType from Object.
Option Strict On
Option Explicit On


Namespace STLBOnline
    
    ''' <summary>
    ''' Handlers should check e.Error or e.Cancelled before reading e.Result, because Result throws
    ''' in either case instead of returning Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2556.0")>  _
    Public Delegate Sub BatchComputeCompletedEventHandler(ByVal sender As Object, ByVal e As BatchComputeCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Enum SBOComplementPropertyType
        
        '''<remarks/>
        bidder = 0
        
        '''<remarks/>
        planner = 1
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2556.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class BatchComputeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Response values of the call; only element 0 is ever read, as the operation's single
        ''' return value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly can build these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps exception, cancelled and userState and exposes them as Error,
            ' Cancelled and UserState, which RaiseExceptionIfNecessary reads.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SBOBatchComputeResult
            Get
                ' Runs before indexing, so a failed or cancelled call never reaches results(0).
                ' With Error set, reading Result throws a TargetInvocationException whose
                ' InnerException is that error. With Cancelled True, it throws
                ' InvalidOperationException.
                Me.RaiseExceptionIfNecessary
                ' CType lets Nothing in element 0 come back as Nothing. An element of any other
                ' type throws InvalidCastException.
                Return CType(Me.results(0),SBOBatchComputeResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2556.0")>  _
    Public Delegate Sub InitializeGuiCompletedEventHandler(ByVal sender As Object, ByVal e As InitializeGuiCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2556.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SetDataGuiCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Same contract as the BatchCompute args: the array reference is stored as given, so later
        ''' changes to that array show through Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SBOSetDataGuiResult
            Get
                ' The error and cancel check again comes first, so a failed SetDataGui call throws
                ' here instead of yielding a partial result.
                Me.RaiseExceptionIfNecessary
                ' An empty results array would throw IndexOutOfRangeException here, since element
                ' 0 is read without a length check.
                Return CType(Me.results(0),SBOSetDataGuiResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2556.0")>  _
    Public Delegate Sub GetDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetDataCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2556.0")>  _
    Public Delegate Sub TestSoapExceptionCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Enum SBOLanguage
        
        '''<remarks/>
        deu = 0
        
        '''<remarks/>
        eng = 1
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2556.0")>  _
    Public Delegate Sub SetDataGuiCompletedEventHandler(ByVal sender As Object, ByVal e As SetDataGuiCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2556.0")>  _
    Public Delegate Sub EndSessionCompletedEventHandler(ByVal sender As Object, ByVal e As EndSessionCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2556.0")>  _
    Public Delegate Sub ShopGuiCompletedEventHandler(ByVal sender As Object, ByVal e As ShopGuiCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2556.0")>  _
    Public Delegate Sub HomeGuiCompletedEventHandler(ByVal sender As Object, ByVal e As HomeGuiCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2556.0")>  _
    Public Delegate Sub BeginSessionCompletedEventHandler(ByVal sender As Object, ByVal e As BeginSessionCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2556.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ShopGuiCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Built only by code in this assembly, like the other args classes, with the same
        ''' base-class handling of error, cancel flag and user state.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SBOShopGuiResult
            Get
                ' Reading Result on a cancelled ShopGui call throws InvalidOperationException, so
                ' callers that cancel must test Cancelled first.
                Me.RaiseExceptionIfNecessary
                ' Only the first response value is used, cast to SBOShopGuiResult; any further
                ' elements in the array are ignored.
                Return CType(Me.results(0),SBOShopGuiResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://weltetro.de/SBOService/V1")>  _
    Public Enum SBOTaxonomyType
        
        '''<remarks/>
        DIN276_81 = 0
        
        '''<remarks/>
        DIN276_93 = 1
        
        '''<remarks/>
        DIN276_06 = 2
        
        '''<remarks/>
        DIN276_08 = 3
        
        '''<remarks/>
        WC = 4
    End Enum
    
End Namespace
