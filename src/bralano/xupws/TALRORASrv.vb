' Calls a SOAP web service with four operations: startup, sendEvent, checkStatus and shutdown.
' Each is offered as a blocking call, a Begin/End pair and an event-based Async call whose
' completion is reported through a matching event-args class and delegate. SoapHttpClientProtocol
' serializes each argument as a bare literal element and maps SOAP headers to the public header
' fields. startup fills the session and server headers from its response, and the other three
' operations send the session header back, so startup runs first on the same instance. The Url and
' UseDefaultCredentials shadows decide when default credentials are switched on.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Imports org.bralano.message

Namespace bralano.xupws

''' <summary>
''' Proxy for the TALRORASrv SOAP binding. Namespace and action URIs in the attributes must match the
''' service description exactly.
''' </summary>
<System.Web.Services.WebServiceBindingAttribute(Name:="TALRORASrvSoap", [Namespace]:="http://www.bralano.org/2004/02/talrora"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class TALRORASrv
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    ''' <summary>
    ''' Header fields are bound by name through SoapHeaderAttribute. clientInfo and
    ''' uiModelNamespaces are sent with startup, and serverInfo and session are overwritten from
    ''' startup's response. session is then sent with every other operation.
    ''' </summary>
    Public clientInfo As ClientInfo
    Public uiModelNamespaces As UIModelNamespaces
    Public session As Session
    Public serverInfo As ServerInfo

    ''' <summary>
    ''' Completion callbacks for InvokeAsync, one per operation, are created on the first Async call
    ''' and reused afterwards.
    ''' </summary>
    Private startupOperationCompleted As System.Threading.SendOrPostCallback

    Private sendEventOperationCompleted As System.Threading.SendOrPostCallback

    Private checkStatusOperationCompleted As System.Threading.SendOrPostCallback

    Private shutdownOperationCompleted As System.Threading.SendOrPostCallback

    ''' <summary>
    ''' This flag is False only when the constructor switched default credentials on by itself for a
    ''' local-range URL. Any value set through the UseDefaultCredentials property makes it True,
    ''' which stops the Url setter from switching them off again.
    ''' </summary>
    Private useDefaultCredentialsSetExplicitly As Boolean

    Public Sub New()
        MyBase.New()
        Me.Url = "http://localhost/talrora/srv/xupws/TALRORASrv.asmx"
        ' The default URL has no port, so Uri reports 80, which is outside 1024 to 5000. The Else
        ' branch runs, and credentials count as explicitly chosen.
        If IsLocalFileSystemWebService(Me.Url) = True Then
            Me.UseDefaultCredentials = True
            Me.useDefaultCredentialsSetExplicitly = False
        Else
            Me.useDefaultCredentialsSetExplicitly = True
        End If
    End Sub

    ''' <summary>
    ''' Shadows the base Url so that setting it can also adjust default credentials; reads pass
    ''' straight through.
    ''' </summary>
    Public Shadows Property Url() As String
        Get
            Return MyBase.Url
        End Get
        Set(ByVal value As String)
            ' Default credentials are dropped only when moving from a local-range URL to one
            ' outside it while the constructor's automatic choice still stands. For example,
            ' moving from localhost on port 2000 to localhost on port 80 clears them. The setter
            ' writes MyBase.UseDefaultCredentials rather than the shadowed property, so the
            ' explicit flag stays False.
            If (((Me.IsLocalFileSystemWebService(MyBase.Url) = True) _
                        AndAlso (Me.useDefaultCredentialsSetExplicitly = False)) _
                        AndAlso (Me.IsLocalFileSystemWebService(value) = False)) Then
                MyBase.UseDefaultCredentials = False
            End If
            MyBase.Url = value
        End Set
    End Property

    Public Shadows Property UseDefaultCredentials() As Boolean
        Get
            Return MyBase.UseDefaultCredentials
        End Get
        Set(ByVal value As Boolean)
            ' Setting through this property, unlike the base class setter, records the choice so
            ' that the Url setter leaves it alone.
            MyBase.UseDefaultCredentials = value
            Me.useDefaultCredentialsSetExplicitly = True
        End Set
    End Property

    Public Event startupCompleted As startupCompletedEventHandler

    Public Event sendEventCompleted As sendEventCompletedEventHandler

    Public Event checkStatusCompleted As checkStatusCompletedEventHandler

    Public Event shutdownCompleted As shutdownCompletedEventHandler

    ''' <summary>
    ''' startup sends clientInfo and uiModelNamespaces as request headers. Through Direction Out, it
    ''' copies serverInfo and session from the response into those fields after the call returns.
    ''' </summary>
    <System.Web.Services.Protocols.SoapHeaderAttribute("clientInfo"), _
     System.Web.Services.Protocols.SoapHeaderAttribute("serverInfo", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out), _
     System.Web.Services.Protocols.SoapHeaderAttribute("uiModelNamespaces"), _
     System.Web.Services.Protocols.SoapHeaderAttribute("session", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out), _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bralano.org/2004/02/talrora/startup", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)> _
    Public Function startup(<System.Xml.Serialization.XmlElementAttribute("startup", [Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=True)> ByVal startup1 As StartupElem) As <System.Xml.Serialization.XmlElementAttribute("startupResponse", [Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=True)> StartupResponse
        ' Invoke returns the return value first, followed by any out values. This operation has
        ' none, so index 0 is the whole response element. A SOAP fault arrives here as an
        ' exception, not as a result.
        Dim results() As Object = Me.Invoke("startup", New Object() {startup1})
        Return CType(results(0), StartupResponse)
    End Function

    Public Function Beginstartup(ByVal startup1 As StartupElem, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' BeginInvoke starts the call without blocking. Endstartup must be given the returned
        ' IAsyncResult to obtain the response or rethrow the call's error.
        Return Me.BeginInvoke("startup", New Object() {startup1}, callback, asyncState)
    End Function

    Public Function Endstartup(ByVal asyncResult As System.IAsyncResult) As StartupResponse
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0), StartupResponse)
    End Function

    Public Overloads Sub startupAsync(ByVal startup1 As StartupElem)
        Me.startupAsync(startup1, Nothing)
    End Sub

    Public Overloads Sub startupAsync(ByVal startup1 As StartupElem, ByVal userState As Object)
        ' The delegate is built lazily once, so repeated Async calls share one callback, which
        ' InvokeAsync posts back to the calling synchronization context.
        If (Me.startupOperationCompleted Is Nothing) Then
            Me.startupOperationCompleted = AddressOf Me.OnstartupOperationCompleted
        End If
        Me.InvokeAsync("startup", New Object() {startup1}, Me.startupOperationCompleted, userState)
    End Sub

    Private Sub OnstartupOperationCompleted(ByVal arg As Object)
        ' startupCompletedEvent is the hidden backing field VB generates for the event, and
        ' checking it skips building the event args when no handler is attached. The error and
        ' cancel flags travel inside the args, so a failed call surfaces only when Result is read.
        If (Not (Me.startupCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent startupCompleted(Me, New startupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' sendEvent sends only the session header, taking whatever the session field holds, which is
    ''' Nothing unless startup or the caller has set it.
    ''' </summary>
    <System.Web.Services.Protocols.SoapHeaderAttribute("session"), _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bralano.org/2004/02/talrora/sendEvent", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)> _
    Public Function sendEvent(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=True)> ByVal [event] As EventElem) As <System.Xml.Serialization.XmlElementAttribute("eventResponse", [Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=True)> EventResponse
        ' The same unpacking as startup applies: index 0 is the response element.
        Dim results() As Object = Me.Invoke("sendEvent", New Object() {[event]})
        Return CType(results(0), EventResponse)
    End Function

    Public Function BeginsendEvent(ByVal [event] As EventElem, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("sendEvent", New Object() {[event]}, callback, asyncState)
    End Function

    Public Function EndsendEvent(ByVal asyncResult As System.IAsyncResult) As EventResponse
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0), EventResponse)
    End Function

    Public Overloads Sub sendEventAsync(ByVal [event] As EventElem)
        Me.sendEventAsync([event], Nothing)
    End Sub

    Public Overloads Sub sendEventAsync(ByVal [event] As EventElem, ByVal userState As Object)
        If (Me.sendEventOperationCompleted Is Nothing) Then
            Me.sendEventOperationCompleted = AddressOf Me.OnsendEventOperationCompleted
        End If
        Me.InvokeAsync("sendEvent", New Object() {[event]}, Me.sendEventOperationCompleted, userState)
    End Sub

    Private Sub OnsendEventOperationCompleted(ByVal arg As Object)
        If (Not (Me.sendEventCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent sendEventCompleted(Me, New sendEventCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapHeaderAttribute("session"), _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bralano.org/2004/02/talrora/checkStatus", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)> _
    Public Function checkStatus(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=True)> ByVal status As StatusElem) As <System.Xml.Serialization.XmlElementAttribute("statusResponse", [Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=True)> StatusResponse
        ' checkStatus also sends only the session header and unpacks index 0 as its response.
        Dim results() As Object = Me.Invoke("checkStatus", New Object() {status})
        Return CType(results(0), StatusResponse)
    End Function

    Public Function BegincheckStatus(ByVal status As StatusElem, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("checkStatus", New Object() {status}, callback, asyncState)
    End Function

    Public Function EndcheckStatus(ByVal asyncResult As System.IAsyncResult) As StatusResponse
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0), StatusResponse)
    End Function

    Public Overloads Sub checkStatusAsync(ByVal status As StatusElem)
        Me.checkStatusAsync(status, Nothing)
    End Sub

    Public Overloads Sub checkStatusAsync(ByVal status As StatusElem, ByVal userState As Object)
        If (Me.checkStatusOperationCompleted Is Nothing) Then
            Me.checkStatusOperationCompleted = AddressOf Me.OncheckStatusOperationCompleted
        End If
        Me.InvokeAsync("checkStatus", New Object() {status}, Me.checkStatusOperationCompleted, userState)
    End Sub

    Private Sub OncheckStatusOperationCompleted(ByVal arg As Object)
        If (Not (Me.checkStatusCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent checkStatusCompleted(Me, New checkStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapHeaderAttribute("session"), _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bralano.org/2004/02/talrora/shutdown", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)> _
    Public Sub shutdown(<System.Xml.Serialization.XmlElementAttribute("shutdown", [Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=True)> ByVal shutdown1 As ShutdownElem)
        ' shutdown returns nothing, so the result array from Invoke is discarded.
        Me.Invoke("shutdown", New Object() {shutdown1})
    End Sub

    Public Function Beginshutdown(ByVal shutdown1 As ShutdownElem, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("shutdown", New Object() {shutdown1}, callback, asyncState)
    End Function

    Public Sub Endshutdown(ByVal asyncResult As System.IAsyncResult)
        Me.EndInvoke(asyncResult)
    End Sub

    Public Overloads Sub shutdownAsync(ByVal shutdown1 As ShutdownElem)
        Me.shutdownAsync(shutdown1, Nothing)
    End Sub

    Public Overloads Sub shutdownAsync(ByVal shutdown1 As ShutdownElem, ByVal userState As Object)
        If (Me.shutdownOperationCompleted Is Nothing) Then
            Me.shutdownOperationCompleted = AddressOf Me.OnshutdownOperationCompleted
        End If
        Me.InvokeAsync("shutdown", New Object() {shutdown1}, Me.shutdownOperationCompleted, userState)
    End Sub

    Private Sub OnshutdownOperationCompleted(ByVal arg As Object)
        If (Not (Me.shutdownCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' There is no result to carry, so the plain AsyncCompletedEventArgs is used instead of
            ' a dedicated class.
            RaiseEvent shutdownCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Forwards to the base class; the userState must be the same object that was passed to the
    ''' Async call being cancelled.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub

    ''' <summary>
    ''' A URL counts as local when its host is localhost, compared without case, and its port lies
    ''' in 1024 to 5000 inclusive. For example, port 1080 returns True, while port 80 or 8080
    ''' returns False. Nothing returns False, and a relative or malformed string makes the Uri
    ''' constructor throw.
    ''' </summary>
    Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
        If ((url Is Nothing) OrElse (url Is String.Empty)) Then
            Return False
        End If
        Dim wsUri As System.Uri = New System.Uri(url)
        If (((wsUri.Port >= 1024) AndAlso (wsUri.Port <= 5000)) AndAlso (String.Compare(wsUri.Host, "localHost", True) = 0)) Then
            Return True
        End If
        Return False
    End Function
End Class

''' <summary>
''' Carries the outcome of startupAsync to startupCompleted handlers. The raw results array from the
''' invocation is kept and only unpacked when Result is read.
''' </summary>
Public Class startupCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As StartupResponse
        Get
            ' RaiseExceptionIfNecessary throws when the call failed or was cancelled, so results,
            ' which may then hold nothing, is indexed only after a successful call.
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), StartupResponse)
        End Get
    End Property
End Class

''' <summary>
''' Same shape as startupCompletedEventArgs, typed for the sendEvent response.
''' </summary>
Public Class sendEventCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As EventResponse
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), EventResponse)
        End Get
    End Property
End Class

''' <summary>
''' Same shape again, typed for the checkStatus response.
''' </summary>
Public Class checkStatusCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As StatusResponse
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), StatusResponse)
        End Get
    End Property
End Class

''' <summary>
''' Handler signatures for the four completion events; shutdown's uses the base args because it
''' returns no value.
''' </summary>
Public Delegate Sub shutdownCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

Public Delegate Sub startupCompletedEventHandler(ByVal sender As Object, ByVal e As startupCompletedEventArgs)

Public Delegate Sub checkStatusCompletedEventHandler(ByVal sender As Object, ByVal e As checkStatusCompletedEventArgs)

Public Delegate Sub sendEventCompletedEventHandler(ByVal sender As Object, ByVal e As sendEventCompletedEventArgs)

End Namespace
