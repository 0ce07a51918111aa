Imports System.Configuration
Imports System.Diagnostics
Imports System.Reflection
Imports System.Web.Services.Protocols

Imports org.talrora.excep
Imports org.talrora.message
Imports org.talrora.ui
Imports org.talrora.ui.util
Imports org.talrora.util

Namespace talrora.client
    Partial Public Class XClientApp
        ''' <summary>
        ''' For each selector id: the control, the event and the handler added to it, and the
        ''' selector.
        ''' </summary>
        Private selectorBindings As New Hashtable()

        ''' <summary>
        ''' Starts the application on the server and shows its first user interface. A failure is
        ''' shown and logged, and gives False.
        ''' </summary>
        Private Function startup() As Boolean
            Try
                ws = New TALRORASrvProxy(serverUrl, ConfigurationManager.AppSettings("lang"))
                ws.clientInfo = New ClientInfo()
                ws.uiModelNamespaces = New UIModelNamespaces() With {.ns = New String() {XComponent.UI_MODEL_NS}}
                session = New XUserSession()
                scriptHost = New XScriptHost(session)

                Dim req As New StartupElem() With {.application = applicationName, .params = params}
                processEventResponse(ws.startup(req))
                ' Mono starts a Windows Forms timer only on a thread that already has a message
                ' queue, which the first window gives it; run enabled uiTimer before that.
                uiTimer.Enabled = False
                uiTimer.Enabled = True
                Return True

            Catch ex As SoapException
                handleSoapException(ex)
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)
            Catch ex As XException
                handleXException(ex)
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Applies the server's changes: resources and UI first, then the selectors (removed,
        ''' updated, added), compiling the scripts when any changed.
        ''' </summary>
        Private Sub processServerUpdates(ByVal updates As XUpdates)
            updates.apply(session, AddressOf scriptHost.exposeComponent, AddressOf scriptHost.unexposeComponent)

            Dim scriptsChanged As Boolean = False
            If updates.rmSelectors IsNot Nothing Then
                For Each sel As SelectorElem In updates.rmSelectors
                    If unbindSelector(sel.id).script IsNot Nothing Then
                        scriptHost.removeScript(sel.id)
                        scriptsChanged = True
                    End If
                Next
            End If
            If updates.updateSelectors IsNot Nothing Then
                For Each sel As SelectorElem In updates.updateSelectors
                    unbindSelector(sel.id)
                    bindSelector(sel)
                    If sel.script IsNot Nothing Then
                        scriptHost.updateScript(sel.id, sel.script.text)
                        scriptsChanged = True
                    End If
                Next
            End If
            If updates.addSelectors IsNot Nothing Then
                For Each sel As SelectorElem In updates.addSelectors
                    bindSelector(sel)
                    If sel.script IsNot Nothing Then
                        scriptHost.addScript(sel.id, sel.script.text, sel.script.lang)
                        scriptsChanged = True
                    End If
                Next
            End If
            If scriptsChanged Then
                scriptHost.compile()
            End If
        End Sub

        ''' <summary>
        ''' Adds a handler to the .NET event the selector names on its component's control.
        ''' </summary>
        Private Sub bindSelector(ByVal sel As SelectorElem)
            Dim comp As XComponent = session.componentRoot.find(sel.component)
            If comp Is Nothing OrElse comp.control Is Nothing Then
                Throw New XSelectorErrorException("Unknown component: " & sel.component) With {.selector = sel.id}
            End If
            Dim ev As EventInfo = comp.control.GetType().GetEvent(sel.event)
            If ev Is Nothing Then
                Throw New XUnsupportedEventException("Unsupported event: " & sel.event)
            End If
            Dim fire As EventHandler = Sub(sender As Object, e As EventArgs) onSelectorEvent(sel, comp, e)
            ' Any handler type with (Object, EventArgs or a subclass) can call fire.
            Dim handler As [Delegate] = [Delegate].CreateDelegate(ev.EventHandlerType, fire, fire.GetType().GetMethod("Invoke"))
            ev.AddEventHandler(comp.control, handler)
            selectorBindings(sel.id) = New Object() {comp.control, ev, handler, sel}
        End Sub

        ''' <summary>
        ''' Removes the selector's handler and gives the selector back.
        ''' </summary>
        Private Function unbindSelector(ByVal id As String) As SelectorElem
            Dim binding As Object() = DirectCast(selectorBindings(id), Object())
            If binding Is Nothing Then
                Throw New XSelectorErrorException("Unknown selector: " & id) With {.selector = id}
            End If
            DirectCast(binding(1), EventInfo).RemoveEventHandler(binding(0), DirectCast(binding(2), [Delegate]))
            selectorBindings.Remove(id)
            Return DirectCast(binding(3), SelectorElem)
        End Function

        ''' <summary>
        ''' A script selector runs its script on the client; any other goes to the server.
        ''' </summary>
        Private Sub onSelectorEvent(ByVal sel As SelectorElem, ByVal comp As XComponent, ByVal e As EventArgs)
            Dim xev As New XEvent(sel, comp, e)
            If sel.script IsNot Nothing Then
                scriptHost.execScript(sel.id, xev)
            Else
                sendEvent(xev)
            End If
        End Sub
    End Class
End Namespace
