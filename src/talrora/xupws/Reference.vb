' Wraps a SOAP web service with four operations (startup, sendEvent, checkStatus and shutdown) as
' a client proxy on SoapHttpClientProtocol. Each operation is offered as a blocking call, a
' Begin/End pair and an event-based Async call. Public fields carry SOAP headers: startup sends
' clientInfo and uiModelNamespaces and fills session and serverInfo from the reply, while the
' other three operations send session back, so startup must run first for them to carry a session.
' The Url and UseDefaultCredentials shadows track whether credentials were chosen by the caller,
' so default credentials granted for a localhost URL on ports 1024 to 5000 are dropped when the
' URL moves elsewhere. Async completions pass through one lazily created callback per operation
' into typed event-args classes whose Result rethrows any failure.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace talrora.xupws
    
    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="TALRORASrvSoap", [Namespace]:="http://www.bralano.org/2004/02/talrora")>  _
    Public Class TALRORASrv
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Sent as an inbound header on startup only, so it must be assigned before startup is
        ''' called.
        ''' </summary>
        Public clientInfo As org.talrora.message.ClientInfo
        
        ''' <summary>
        ''' Also sent as an inbound header on startup only.
        ''' </summary>
        Public uiModelNamespaces As org.talrora.message.UIModelNamespaces
        
        ''' <summary>
        ''' Filled from the startup response header (Out direction) and sent back as a header on
        ''' sendEvent, checkStatus and shutdown. Replacing or clearing it between calls changes
        ''' which session those calls carry.
        ''' </summary>
        Public session As org.talrora.message.Session
        
        ''' <summary>
        ''' Filled from the startup response header; no other operation sends or receives it.
        ''' </summary>
        Public serverInfo As org.talrora.message.ServerInfo
        
        ''' <summary>
        ''' Created on the first startupAsync call and reused on every later one; the three fields
        ''' below follow the same pattern for their operations.
        ''' </summary>
        Private startupOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendEventOperationCompleted As System.Threading.SendOrPostCallback
        
        Private checkStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private shutdownOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials come from the local-URL rule in the constructor.
        ''' That is the only state in which the Url setter withdraws them.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' No port is given, so the Uri port is 80, outside 1024 to 5000. The check below
            ' therefore returns false for this default, and the Else branch runs.
            Me.Url = "http://localhost/talrora/srv/xupws/TALRORASrv.asmx"
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Assigning through the shadowed property marks the flag true, so the next line
                ' resets it to record that this value came from the local rule.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local starting URL counts as an explicit choice, so later Url changes
                ' never touch the credentials setting.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are withdrawn only when all three conditions hold: the
                ' current URL is local, the credentials were never set explicitly, and the new URL
                ' is not local. For example, moving from localhost port 2000 to localhost port
                ' 8080 clears them, while moving from port 2000 to port 3000 keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Written to MyBase so the explicit flag stays false.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Assigned last, because the check above must test the old URL.
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Any assignment by a caller, even of the current value, marks the credentials as
                ' explicit, so later Url changes leave them alone.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event startupCompleted As startupCompletedEventHandler
        
        '''<remarks/>
        Public Event sendEventCompleted As sendEventCompletedEventHandler
        
        '''<remarks/>
        Public Event checkStatusCompleted As checkStatusCompletedEventHandler
        
        '''<remarks/>
        Public Event shutdownCompleted As shutdownCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("uiModelNamespaces"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("session", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bralano.org/2004/02/talrora/startup", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("serverInfo", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("clientInfo")>  _
        Public Function startup(<System.Xml.Serialization.XmlElementAttribute("startup", [Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=true)> ByVal startup1 As org.talrora.message.StartupElem) As <System.Xml.Serialization.XmlElementAttribute("startupResponse", [Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=true)> org.talrora.message.StartupResponse
            ' Invoke serializes startup1 as the single body element and attaches the inbound
            ' headers. It returns an array of deserialized results; a SOAP fault is thrown here as
            ' a SoapException.
            Dim results() As Object = Me.Invoke("startup", New Object() {startup1})
            ' With the Bare parameter style there is one return element, at index 0; a nil
            ' response element yields Nothing.
            Return CType(results(0),org.talrora.message.StartupResponse)
        End Function
        
        '''<remarks/>
        Public Function Beginstartup(ByVal startup1 As org.talrora.message.StartupElem, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The IAsyncResult must later be passed to Endstartup to obtain the response or the
            ' failure.
            Return Me.BeginInvoke("startup", New Object() {startup1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function Endstartup(ByVal asyncResult As System.IAsyncResult) As org.talrora.message.StartupResponse
            ' EndInvoke waits for the call to finish and rethrows any failure at this point.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),org.talrora.message.StartupResponse)
        End Function
        
        '''<remarks/>
        Public Overloads Sub startupAsync(ByVal startup1 As org.talrora.message.StartupElem)
            ' Passes Nothing as userState, so handlers cannot tell overlapping startupAsync calls
            ' apart.
            Me.startupAsync(startup1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub startupAsync(ByVal startup1 As org.talrora.message.StartupElem, ByVal userState As Object)
            If (Me.startupOperationCompleted Is Nothing) Then
                Me.startupOperationCompleted = AddressOf Me.OnstartupOperationCompleted
            End If
            ' The callback runs when the call completes and receives an InvokeCompletedEventArgs
            ' holding results, error, cancellation and userState.
            Me.InvokeAsync("startup", New Object() {startup1}, Me.startupOperationCompleted, userState)
        End Sub
        
        Private Sub OnstartupOperationCompleted(ByVal arg As Object)
            ' The event backing field is Nothing when no handler is attached; the completion,
            ' including any error, is then dropped unreported.
            If (Not (Me.startupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the raw result array so handlers read a typed StartupResponse through
                ' Result.
                RaiseEvent startupCompleted(Me, New startupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("session"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bralano.org/2004/02/talrora/sendEvent", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function sendEvent(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=true)> ByVal [event] As org.talrora.message.EventElem) As <System.Xml.Serialization.XmlElementAttribute("eventResponse", [Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=true)> org.talrora.message.EventResponse
            ' Carries the session header filled by startup; the response is at index 0 as with
            ' startup.
            Dim results() As Object = Me.Invoke("sendEvent", New Object() {[event]})
            Return CType(results(0),org.talrora.message.EventResponse)
        End Function
        
        '''<remarks/>
        Public Function BeginsendEvent(ByVal [event] As org.talrora.message.EventElem, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Finish with EndsendEvent to get the EventResponse or the failure.
            Return Me.BeginInvoke("sendEvent", New Object() {[event]}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndsendEvent(ByVal asyncResult As System.IAsyncResult) As org.talrora.message.EventResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),org.talrora.message.EventResponse)
        End Function
        
        '''<remarks/>
        Public Overloads Sub sendEventAsync(ByVal [event] As org.talrora.message.EventElem)
            ' Nothing as userState means these calls cannot be told apart in the completed event.
            Me.sendEventAsync([event], Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub sendEventAsync(ByVal [event] As org.talrora.message.EventElem, ByVal userState As Object)
            If (Me.sendEventOperationCompleted Is Nothing) Then
                Me.sendEventOperationCompleted = AddressOf Me.OnsendEventOperationCompleted
            End If
            ' Uses the callback created once on the first call.
            Me.InvokeAsync("sendEvent", New Object() {[event]}, Me.sendEventOperationCompleted, userState)
        End Sub
        
        Private Sub OnsendEventOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the result and any error of the call are discarded.
            If (Not (Me.sendEventCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendEventCompleted(Me, New sendEventCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("session"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bralano.org/2004/02/talrora/checkStatus", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function checkStatus(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=true)> ByVal status As org.talrora.message.StatusElem) As <System.Xml.Serialization.XmlElementAttribute("statusResponse", [Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=true)> org.talrora.message.StatusResponse
            ' Sends the session header, like sendEvent.
            Dim results() As Object = Me.Invoke("checkStatus", New Object() {status})
            Return CType(results(0),org.talrora.message.StatusResponse)
        End Function
        
        '''<remarks/>
        Public Function BegincheckStatus(ByVal status As org.talrora.message.StatusElem, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Finish with EndcheckStatus to get the StatusResponse or the failure.
            Return Me.BeginInvoke("checkStatus", New Object() {status}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndcheckStatus(ByVal asyncResult As System.IAsyncResult) As org.talrora.message.StatusResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),org.talrora.message.StatusResponse)
        End Function
        
        '''<remarks/>
        Public Overloads Sub checkStatusAsync(ByVal status As org.talrora.message.StatusElem)
            Me.checkStatusAsync(status, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub checkStatusAsync(ByVal status As org.talrora.message.StatusElem, ByVal userState As Object)
            If (Me.checkStatusOperationCompleted Is Nothing) Then
                Me.checkStatusOperationCompleted = AddressOf Me.OncheckStatusOperationCompleted
            End If
            ' Uses the callback created once on the first call.
            Me.InvokeAsync("checkStatus", New Object() {status}, Me.checkStatusOperationCompleted, userState)
        End Sub
        
        Private Sub OncheckStatusOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the result and any error are discarded.
            If (Not (Me.checkStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent checkStatusCompleted(Me, New checkStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("session"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.bralano.org/2004/02/talrora/shutdown", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Sub shutdown(<System.Xml.Serialization.XmlElementAttribute("shutdown", [Namespace]:="http://www.bralano.org/2004/02/talrora", IsNullable:=true)> ByVal shutdown1 As org.talrora.message.ShutdownElem)
            ' No response body is expected, so the returned array is ignored and only a fault
            ' surfaces, as an exception.
            Me.Invoke("shutdown", New Object() {shutdown1})
        End Sub
        
        '''<remarks/>
        Public Function Beginshutdown(ByVal shutdown1 As org.talrora.message.ShutdownElem, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("shutdown", New Object() {shutdown1}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Sub Endshutdown(ByVal asyncResult As System.IAsyncResult)
            ' Still needed to complete the call and rethrow any failure, even though no value
            ' comes back.
            Me.EndInvoke(asyncResult)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub shutdownAsync(ByVal shutdown1 As org.talrora.message.ShutdownElem)
            Me.shutdownAsync(shutdown1, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub shutdownAsync(ByVal shutdown1 As org.talrora.message.ShutdownElem, ByVal userState As Object)
            If (Me.shutdownOperationCompleted Is Nothing) Then
                Me.shutdownOperationCompleted = AddressOf Me.OnshutdownOperationCompleted
            End If
            ' Uses the callback created once on the first call.
            Me.InvokeAsync("shutdown", New Object() {shutdown1}, Me.shutdownOperationCompleted, userState)
        End Sub
        
        Private Sub OnshutdownOperationCompleted(ByVal arg As Object)
            If (Not (Me.shutdownCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' No result exists, so the plain AsyncCompletedEventArgs is raised instead of a
                ' typed class.
                RaiseEvent shutdownCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending async call started with this same userState.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A null or empty URL counts as non-local without building a Uri.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A string that is not an absolute URI makes the Uri constructor throw, so the
            ' constructor and the Url setter throw too.
            Dim wsUri As System.Uri = New System.Uri(url)
            If (((wsUri.Port >= 1024)  _
                        AndAlso (wsUri.Port <= 5000))  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", true) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Used by shutdownCompleted, whose calls have no result to expose.
    ''' </summary>
    Public Delegate Sub shutdownCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    Public Delegate Sub startupCompletedEventHandler(ByVal sender As Object, ByVal e As startupCompletedEventArgs)
    
    '''<remarks/>
    Public Class startupCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the whole result array of the call; Result reads only index 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The array is kept without checks, so Result is the first point where a missing
            ' element would show.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As org.talrora.message.StartupResponse
            Get
                ' Throws when Error is set or the call was cancelled, so the array is read only
                ' after a successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),org.talrora.message.StartupResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    Public Delegate Sub sendEventCompletedEventHandler(ByVal sender As Object, ByVal e As sendEventCompletedEventArgs)
    
    '''<remarks/>
    Public Class sendEventCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the whole result array; Result reads only index 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As org.talrora.message.EventResponse
            Get
                ' Throws on error or cancellation before the array is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),org.talrora.message.EventResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    Public Delegate Sub checkStatusCompletedEventHandler(ByVal sender As Object, ByVal e As checkStatusCompletedEventArgs)
    
    '''<remarks/>
    Public Class checkStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the whole result array; Result reads only index 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As org.talrora.message.StatusResponse
            Get
                ' Throws on error or cancellation, as in the other event-args classes.
                Me.RaiseExceptionIfNecessary
                ' Index 0 holds the StatusResponse, or Nothing if the response element was nil.
                Return CType(Me.results(0),org.talrora.message.StatusResponse)
            End Get
        End Property
    End Class
    
End Namespace
