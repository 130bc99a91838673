' Calls a remote SOAP web service through CTWebSvc, a proxy offering three operations: opening a
' session for an instance and application, running a named routine with an object array of inputs
' inside a session, and releasing that session. Each operation can be called blocking, as a
' Begin/End pair with an IAsyncResult, or through the event-based Async overloads. The Async
' overloads route completion through a private handler that raises the matching Completed event.
' The return classes below receive the response fields, which XmlSerializer fills by property
' name, and the event-args classes hand those results to Completed handlers.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' The binding name and namespace must match the service description, because they shape the SOAP
''' action and element namespaces sent on the wire. The included Object() type lets the serializer
''' handle object arrays nested inside the routine inputs.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="CTWebSvcSoap", [Namespace]:="http://tempuri.org/"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(Object()))>  _
Public Class CTWebSvc
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Completion callbacks, one per operation, created on the first Async call and then reused for
    ''' the life of the proxy.
    ''' </summary>
    Private WSJSObtainSessionOperationCompleted As System.Threading.SendOrPostCallback
    
    Private WSJSBasicRoutineCall1OperationCompleted As System.Threading.SendOrPostCallback
    
    Private WSReleaseSessionOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Points at a local endpoint by default; set Url before the first call to reach another
    ''' server.
    ''' </summary>
    Public Sub New()
        MyBase.New
        Me.Url = "http://localhost/CTWebSvc/CTWebSvc.asmx"
    End Sub
    
    Public Event WSJSObtainSessionCompleted As WSJSObtainSessionCompletedEventHandler
    
    Public Event WSJSBasicRoutineCall1Completed As WSJSBasicRoutineCall1CompletedEventHandler
    
    Public Event WSReleaseSessionCompleted As WSReleaseSessionCompletedEventHandler
    
    ''' <summary>
    ''' The SOAP action and the request and response namespaces must agree with the service. Wrapped
    ''' style places the parameters inside an element named after the operation.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WSJSObtainSession", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function WSJSObtainSession(ByVal sInstanceName As String, ByVal sAppName As String) As WSJSSessionReturnStruct
        ' Invoke finds this method's SOAP metadata by the name passed, so the string must equal
        ' the method name. The array must list the arguments in parameter order, and element 0 of
        ' the result is the return value.
        Dim results() As Object = Me.Invoke("WSJSObtainSession", New Object() {sInstanceName, sAppName})
        Return CType(results(0),WSJSSessionReturnStruct)
    End Function
    
    ''' <summary>
    ''' Pass the IAsyncResult returned here to EndWSJSObtainSession, which waits for completion and
    ''' surfaces any failure as an exception.
    ''' </summary>
    Public Function BeginWSJSObtainSession(ByVal sInstanceName As String, ByVal sAppName As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("WSJSObtainSession", New Object() {sInstanceName, sAppName}, callback, asyncState)
    End Function
    
    Public Function EndWSJSObtainSession(ByVal asyncResult As System.IAsyncResult) As WSJSSessionReturnStruct
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),WSJSSessionReturnStruct)
    End Function
    
    Public Overloads Sub WSJSObtainSessionAsync(ByVal sInstanceName As String, ByVal sAppName As String)
        Me.WSJSObtainSessionAsync(sInstanceName, sAppName, Nothing)
    End Sub
    
    ''' <summary>
    ''' Completion is posted to the synchronization context captured at this call, so a UI caller
    ''' receives the Completed event on its own thread. userState comes back in the event args and
    ''' identifies this call for CancelAsync.
    ''' </summary>
    Public Overloads Sub WSJSObtainSessionAsync(ByVal sInstanceName As String, ByVal sAppName As String, ByVal userState As Object)
        If (Me.WSJSObtainSessionOperationCompleted Is Nothing) Then
            Me.WSJSObtainSessionOperationCompleted = AddressOf Me.OnWSJSObtainSessionOperationCompleted
        End If
        Me.InvokeAsync("WSJSObtainSession", New Object() {sInstanceName, sAppName}, Me.WSJSObtainSessionOperationCompleted, userState)
    End Sub
    
    Private Sub OnWSJSObtainSessionOperationCompleted(ByVal arg As Object)
        ' The event is raised only when a handler is attached; otherwise the result is discarded.
        If (Not (Me.WSJSObtainSessionCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent WSJSObtainSessionCompleted(Me, New WSJSObtainSessionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WSJSBasicRoutineCall1", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function WSJSBasicRoutineCall1(ByVal sSessionID As String, ByVal sInstanceName As String, ByVal sAppName As String, ByVal sRoutine As String, ByVal oInputAL() As Object, ByVal bReTryOnLostSession As Boolean) As WSJSBasicCall1RetStruct
        ' The same name-and-order rule as in WSJSObtainSession applies; oInputAL travels as one
        ' array argument in fifth position.
        Dim results() As Object = Me.Invoke("WSJSBasicRoutineCall1", New Object() {sSessionID, sInstanceName, sAppName, sRoutine, oInputAL, bReTryOnLostSession})
        Return CType(results(0),WSJSBasicCall1RetStruct)
    End Function
    
    Public Function BeginWSJSBasicRoutineCall1(ByVal sSessionID As String, ByVal sInstanceName As String, ByVal sAppName As String, ByVal sRoutine As String, ByVal oInputAL() As Object, ByVal bReTryOnLostSession As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("WSJSBasicRoutineCall1", New Object() {sSessionID, sInstanceName, sAppName, sRoutine, oInputAL, bReTryOnLostSession}, callback, asyncState)
    End Function
    
    Public Function EndWSJSBasicRoutineCall1(ByVal asyncResult As System.IAsyncResult) As WSJSBasicCall1RetStruct
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),WSJSBasicCall1RetStruct)
    End Function
    
    Public Overloads Sub WSJSBasicRoutineCall1Async(ByVal sSessionID As String, ByVal sInstanceName As String, ByVal sAppName As String, ByVal sRoutine As String, ByVal oInputAL() As Object, ByVal bReTryOnLostSession As Boolean)
        Me.WSJSBasicRoutineCall1Async(sSessionID, sInstanceName, sAppName, sRoutine, oInputAL, bReTryOnLostSession, Nothing)
    End Sub
    
    ''' <summary>
    ''' Keeps its own cached callback, so completions of this operation raise only
    ''' WSJSBasicRoutineCall1Completed.
    ''' </summary>
    Public Overloads Sub WSJSBasicRoutineCall1Async(ByVal sSessionID As String, ByVal sInstanceName As String, ByVal sAppName As String, ByVal sRoutine As String, ByVal oInputAL() As Object, ByVal bReTryOnLostSession As Boolean, ByVal userState As Object)
        If (Me.WSJSBasicRoutineCall1OperationCompleted Is Nothing) Then
            Me.WSJSBasicRoutineCall1OperationCompleted = AddressOf Me.OnWSJSBasicRoutineCall1OperationCompleted
        End If
        Me.InvokeAsync("WSJSBasicRoutineCall1", New Object() {sSessionID, sInstanceName, sAppName, sRoutine, oInputAL, bReTryOnLostSession}, Me.WSJSBasicRoutineCall1OperationCompleted, userState)
    End Sub
    
    Private Sub OnWSJSBasicRoutineCall1OperationCompleted(ByVal arg As Object)
        If (Not (Me.WSJSBasicRoutineCall1CompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent WSJSBasicRoutineCall1Completed(Me, New WSJSBasicRoutineCall1CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WSReleaseSession", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Sub WSReleaseSession(ByVal sSessionID As String)
        ' No value comes back, but the call still blocks until the response arrives and throws on
        ' a SOAP fault.
        Me.Invoke("WSReleaseSession", New Object() {sSessionID})
    End Sub
    
    Public Function BeginWSReleaseSession(ByVal sSessionID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("WSReleaseSession", New Object() {sSessionID}, callback, asyncState)
    End Function
    
    Public Sub EndWSReleaseSession(ByVal asyncResult As System.IAsyncResult)
        Me.EndInvoke(asyncResult)
    End Sub
    
    Public Overloads Sub WSReleaseSessionAsync(ByVal sSessionID As String)
        Me.WSReleaseSessionAsync(sSessionID, Nothing)
    End Sub
    
    Public Overloads Sub WSReleaseSessionAsync(ByVal sSessionID As String, ByVal userState As Object)
        If (Me.WSReleaseSessionOperationCompleted Is Nothing) Then
            Me.WSReleaseSessionOperationCompleted = AddressOf Me.OnWSReleaseSessionOperationCompleted
        End If
        Me.InvokeAsync("WSReleaseSession", New Object() {sSessionID}, Me.WSReleaseSessionOperationCompleted, userState)
    End Sub
    
    Private Sub OnWSReleaseSessionOperationCompleted(ByVal arg As Object)
        If (Not (Me.WSReleaseSessionCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' With no result to carry, the plain AsyncCompletedEventArgs is used; handlers should
            ' check its Error and Cancelled.
            RaiseEvent WSReleaseSessionCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Exposes the base cancel to callers. Passing the same userState given to an Async overload
    ''' cancels that call, and its Completed event then reports Cancelled.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>  _
Public Class WSJSSessionReturnStruct
    
    Private returnValueField As Boolean
    
    Private sessionIDField As String
    
    Private rejectCodeField As Integer
    
    Public Property ReturnValue() As Boolean
        Get
            Return Me.returnValueField
        End Get
        Set
            Me.returnValueField = value
        End Set
    End Property
    
    Public Property SessionID() As String
        Get
            Return Me.sessionIDField
        End Get
        Set
            Me.sessionIDField = value
        End Set
    End Property
    
    Public Property RejectCode() As Integer
        Get
            Return Me.rejectCodeField
        End Get
        Set
            Me.rejectCodeField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>  _
Public Class WSJSBasicCall1RetStruct
    
    Private replacedSessionIDField As String
    
    Private returnValueField As Boolean
    
    Private outputArgsField() As String
    
    Private errorsField() As String
    
    Private warningsField() As String
    
    Public Property ReplacedSessionID() As String
        Get
            Return Me.replacedSessionIDField
        End Get
        Set
            Me.replacedSessionIDField = value
        End Set
    End Property
    
    Public Property ReturnValue() As Boolean
        Get
            Return Me.returnValueField
        End Get
        Set
            Me.returnValueField = value
        End Set
    End Property
    
    Public Property OutputArgs() As String()
        Get
            Return Me.outputArgsField
        End Get
        Set
            Me.outputArgsField = value
        End Set
    End Property
    
    Public Property Errors() As String()
        Get
            Return Me.errorsField
        End Get
        Set
            Me.errorsField = value
        End Set
    End Property
    
    Public Property Warnings() As String()
        Get
            Return Me.warningsField
        End Get
        Set
            Me.warningsField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class WSJSObtainSessionCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As WSJSSessionReturnStruct
        Get
            ' Throws if the call failed or was cancelled, so a handler that must not throw should
            ' check Error and Cancelled before reading Result.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),WSJSSessionReturnStruct)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class WSJSBasicRoutineCall1CompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As WSJSBasicCall1RetStruct
        Get
            Me.RaiseExceptionIfNecessary
            ' Same check as above; element 0 holds the WSJSBasicCall1RetStruct returned by the
            ' service.
            Return CType(Me.results(0),WSJSBasicCall1RetStruct)
        End Get
    End Property
End Class
