' Runs a client session against a SOAP web service on a dedicated STA thread: startApp launches
' run, which starts a 500 ms Windows Forms timer and that thread's message loop. User events leave
' through sendEvent, either synchronously, with the response applied at once, or asynchronously,
' where a thread-pool callback only queues the response. A locked work list carries responses,
' request exceptions and the shutdown request from other threads to UITimer_Tick. UITimer_Tick
' takes one item per tick, applies it through processEventResponse or processStatusResponse, and
' sends periodic status checks while the server keeps the status monitor on. Failures end the
' message loop through stopRun and are reported by handleSoapException, handleXException or a
' plain message box.
Imports System.Configuration
Imports System.Threading
Imports System.Windows.Forms
Imports org.bralano.excep
Imports org.bralano.message
Imports org.bralano.ui
Imports org.bralano.ui.util
Imports org.bralano.util
Imports System.Xml

Namespace bralano.client
    Partial Public Class XClientApp
        ' Fields
        Private Const UI_TIMER_INTERVAL As Integer = 500
        ''' <summary>
        ''' Public connection settings are set only by the constructor in this code; nothing here
        ''' reads serverUrl or params.
        ''' </summary>
        Public serverUrl As String = Nothing
        Public applicationName As String = Nothing
        Public params As ParamElem() = Nothing
        ''' <summary>
        ''' The session supplies componentRoot and xUpdates for scanning and serializing ui changes,
        ''' and is also placed in each callback thread's named data slot.
        ''' </summary>
        Private session As XUserSession = Nothing
        Private ws As TALRORASrvProxy = Nothing
        Private scriptHost As XScriptHost = Nothing
        Private uiThread As Thread = Nothing
        ''' <summary>
        ''' Holds EventResponse and StatusResponse objects, or the exceptions of failed requests,
        ''' from worker-thread callbacks and the "shutdown" string. UITimer_Tick consumes the items
        ''' in FIFO order on the ui thread.
        ''' </summary>
        Private uiThreadWorkList As New ArrayList
        ''' <summary>
        ''' Its Tick drives all deferred work on the ui thread; the same 500 ms period is the floor
        ''' for the status-check interval.
        ''' </summary>
        Private uiTimer As New System.Windows.Forms.Timer
        ''' <summary>
        ''' Milliseconds between a status response and the next status request; -1 means the monitor
        ''' is off, and any value of 0 or more means it is on.
        ''' </summary>
        Private statusTimerInterval As Integer = -1
        ''' <summary>
        ''' True from the moment UITimer_Tick sends a status request until the matching
        ''' StatusResponse is processed, so at most one status request is outstanding.
        ''' </summary>
        Private statusReqStarted As Boolean = False
        ''' <summary>
        ''' MinValue makes the elapsed time huge, so the first check after the monitor starts is
        ''' sent on the very next tick.
        ''' </summary>
        Private statusReqCompletionTime As DateTime = DateTime.MinValue
        ''' <summary>
        ''' When True, each status request carries the ui value changes found by scanUIValueChanges.
        ''' </summary>
        Private statusUpdateUI As Boolean = False
        Private currentProc As Process = Process.GetCurrentProcess

        ''' <summary>
        ''' Raised on the ui thread, either by stopRun or by run when startup fails, so handlers
        ''' must not assume they run on the thread that called startApp.
        ''' </summary>
        Public Event AppExit As EventHandler

        ' Methods
        Public Sub New(ByVal url As String, ByVal app As String, ByVal params As ParamElem())
            ' Only stores the settings; nothing runs until startApp is called.
            MyBase.New()
            Me.serverUrl = url
            Me.applicationName = app
            Me.params = params
        End Sub

        Public Sub startApp()
            ' The ui work runs on its own thread so the caller of startApp is not blocked by the
            ' message loop that run starts.
            Me.uiThread = New Thread(AddressOf Me.run)
            ' The apartment state must be set before Start, because it cannot be changed once the
            ' thread is running; Windows Forms controls and dialogs need STA.
            Me.uiThread.SetApartmentState(ApartmentState.STA)
            Me.uiThread.Start()
        End Sub

        ''' <summary>
        ''' Callers may be pool-thread callbacks, shutdownApp on any thread, or the ui thread; items
        ''' are appended at the end, and UITimer_Tick removes them from index 0.
        ''' </summary>
        Private Sub addTask(ByVal task As Object)
            ' the work-list is accessed by both the ui and worker threads
            SyncLock Me.uiThreadWorkList.SyncRoot
                Me.uiThreadWorkList.Add(task)
            End SyncLock
        End Sub

        Private Sub checkStatus()
            Debug.WriteLine("xclientapp.checkstatus: begin; th=" & CStr(Thread.CurrentThread.GetHashCode()))
            ' Marking the session header MustUnderstand requires the server to process it or
            ' return a SOAP fault instead of silently ignoring it.
            CType(Me.ws.session, System.Web.Services.Protocols.SoapHeader).MustUnderstand = True
            ' The application name is written into the header only when one was given, so a
            ' Nothing name leaves whatever the header already holds.
            If (Not (Me.applicationName) Is Nothing) Then
                Me.ws.session.application = Me.applicationName
            End If
            Dim sreq As New StatusElem
            Try
                ' Ui changes are scanned and serialized only when the server asked for them;
                ' otherwise the request goes out with no uiUpdates.
                If Me.statusUpdateUI Then
                    Me.scanUIValueChanges(Me.session.componentRoot)
                    sreq.uiUpdates = Me.session.xUpdates.serializeUI(New XmlDocument, True)
                End If
            Catch xex As XException
                Throw
            Catch ex As Exception
                Throw New XExtErrorException(Nothing, ex)
            End Try
            ' The call returns at once; the response arrives in checkStatusCallback, and
            ' statusReqStarted stays True until UITimer_Tick processes the queued StatusResponse.
            Dim ar As IAsyncResult = Me.ws.BegincheckStatus(sreq, New AsyncCallback(AddressOf Me.checkStatusCallback), Nothing)
            Debug.WriteLine("xclientapp.checkstatus: end; th=" & CStr(Thread.CurrentThread.GetHashCode()))
        End Sub

        ''' <summary>
        ''' This runs on a thread-pool thread, not the ui thread, so it does not touch controls. The
        ''' response, or its failure, is only queued for UITimer_Tick to apply.
        ''' </summary>
        Private Sub checkStatusCallback(ByVal ar As IAsyncResult)
            ' reestablish the current session using thread-local storage
            Dim slot As LocalDataStoreSlot = Thread.GetNamedDataSlot("talrora:session")
            ' Thread-local data is per thread, so the ui thread's value is not visible here;
            ' setting it before EndcheckStatus makes the session readable from the slot while the
            ' response is completed on this pool thread.
            Thread.SetData(slot, Me.session)
            ' A failed request is queued as its exception, which UITimer_Tick reports; thrown
            ' here it would end the process.
            Try
                ' EndcheckStatus rethrows any transport or SOAP fault of the request, which the
                ' catch below queues.
                Dim res As StatusResponse = Me.ws.EndcheckStatus(ar)
                ' place the response message inside the ui-thread work list
                Me.addTask(res)
            Catch ex As Exception
                Me.addTask(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Reached only on the ui thread, after stopRun, from sendEvent, UITimer_Tick or shutdown;
        ''' it reports the fault and leaves the exit already under way unchanged.
        ''' </summary>
        Private Sub handleSoapException(ByVal ex As System.Web.Services.Protocols.SoapException)
            ' Only faults in the talrora namespace are mapped to framework exceptions. Any other SOAP
            ' fault, or one that createInstance cannot map, shows its raw message.
            If (ex.Code.Namespace = "http://www.bralano.org/2004/02/talrora") Then
                ' A Nothing result means the fault could not be turned into a framework exception,
                ' and the raw fault message is shown instead.
                Dim fex As XFrameworkException = XFrameworkException.createInstance(ex)
                If (Not (fex) Is Nothing) Then
                    ' For ui errors the specific cause travels in detailException, so that inner
                    ' type picks the message and the extra fields shown, such as component,
                    ' attribute, selector or resource ids.
                    If TypeOf fex Is XUIErrorException Then
                        Dim uiex As XUIErrorException = CType(fex, XUIErrorException)
                        If (Not (uiex.detailException) Is Nothing) Then
                            If TypeOf uiex.detailException Is XUnsupportedEventException Then
                                Dim usex As XUnsupportedEventException = CType(uiex.detailException, XUnsupportedEventException)
                                MessageBox.Show(XClientResx.getString("unsupported-event") + ControlChars.Cr + usex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            ElseIf TypeOf uiex.detailException Is XUnsupportedUIException Then
                                Dim uusex As XUnsupportedUIException = CType(uiex.detailException, XUnsupportedUIException)
                                ' An unsupported ui problem may concern the whole component or one
                                ' attribute; the attribute name is added only when attr is set.
                                If (uusex.attr Is Nothing) Then
                                    MessageBox.Show((XClientResx.getString("unsupported-ui") + ControlChars.Cr) & "Component ID: " & uusex.element, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                                Else
                                    MessageBox.Show(((((XClientResx.getString("unsupported-ui") + ControlChars.Cr) & "Component ID: " & uusex.element) & "; attribute: " & uusex.attr.Name)), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                                End If
                            ElseIf TypeOf uiex.detailException Is XEventErrorException Then
                                Dim eex As XEventErrorException = CType(uiex.detailException, XEventErrorException)
                                MessageBox.Show(eex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            ElseIf TypeOf uiex.detailException Is XSelectorErrorException Then
                                Dim sex As XSelectorErrorException = CType(uiex.detailException, XSelectorErrorException)
                                MessageBox.Show(((sex.Message + ControlChars.Cr) & "Selector ID: " & sex.selector), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            ElseIf TypeOf uiex.detailException Is XResourceErrorException Then
                                Dim rex As XResourceErrorException = CType(uiex.detailException, XResourceErrorException)
                                MessageBox.Show(((rex.Message + ControlChars.Cr) & "Resource ID: " & rex.resource), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            ElseIf TypeOf uiex.detailException Is XElementErrorException Then
                                Dim elex As XElementErrorException = CType(uiex.detailException, XElementErrorException)
                                MessageBox.Show(((elex.Message + ControlChars.Cr) & "Component ID: " & elex.element), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            ElseIf TypeOf uiex.detailException Is XAttrErrorException Then
                                Dim atex As XAttrErrorException = CType(uiex.detailException, XAttrErrorException)
                                MessageBox.Show(((((atex.Message + ControlChars.Cr) & "Component ID: " & atex.element) & "; attribute: " & atex.attr.Name)), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            ElseIf TypeOf uiex.detailException Is XIllegalUIValueException Then
                                Dim vex As XIllegalUIValueException = CType(uiex.detailException, XIllegalUIValueException)
                                ' Without an attribute the value is the component's content, so it
                                ' is labelled Content; otherwise it is labelled Value after the
                                ' attribute name.
                                If (vex.attr Is Nothing) Then
                                    MessageBox.Show((((vex.Message + ControlChars.Cr) & "Component ID: " & vex.element) + ControlChars.Cr & "Content: " & vex.value), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                                Else
                                    MessageBox.Show((((((vex.Message + ControlChars.Cr) & "Component ID: " & vex.element) & "; attribute: " & vex.attr.Name) + ControlChars.Cr & "Value: " & vex.value)), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                                End If
                            Else
                                ' A detail of any other type falls back to the outer ui error's
                                ' own message.
                                MessageBox.Show(uiex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            End If
                        Else
                            MessageBox.Show(uiex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                        End If
                    ElseIf TypeOf fex Is XApplicationNotFoundException Then
                        MessageBox.Show(fex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    ElseIf TypeOf fex Is XClientIPChangedException Then
                        ' Prefixing a localized text from XClientResx gives the user context
                        ' before the server's message, as in the following branches.
                        MessageBox.Show(XClientResx.getString("client-ip-changed") + ControlChars.Cr + fex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    ElseIf TypeOf fex Is XConfigErrorException Then
                        ' The server-config-error text tells this case apart from the
                        ' client-config-error text that handleXException uses for an exception
                        ' raised locally.
                        MessageBox.Show(XClientResx.getString("server-config-error") + ControlChars.Cr + fex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    ElseIf TypeOf fex Is XExtErrorException Then
                        MessageBox.Show(XResx.getString("ext-error") + ControlChars.Cr + fex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    ElseIf TypeOf fex Is XUnknownSessionIDException Then
                        MessageBox.Show(XClientResx.getString("sess-not-found") + ControlChars.Cr + fex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    ElseIf TypeOf fex Is XUnsupportedUIModelException Then
                        MessageBox.Show(fex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    Else
                        MessageBox.Show(fex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    End If
                Else
                    ' A fault in the expected namespace that createInstance cannot map also shows
                    ' its raw message.
                    MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                End If
            Else
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End If
        End Sub

        ''' <summary>
        ''' Handles exceptions raised on the client side, so the ui subtypes are tested on the
        ''' exception itself rather than on a detailException as in handleSoapException.
        ''' </summary>
        Private Sub handleXException(ByVal ex As XException)
            If TypeOf ex Is XFrameworkException Then
                Dim fex As XFrameworkException = CType(ex, XFrameworkException)
                If TypeOf fex Is XUIErrorException Then
                    Dim uiex As XUIErrorException = CType(fex, XUIErrorException)
                    ' The order of these TypeOf tests decides which message is shown; an exception
                    ' matching none of them shows uiex.Message.
                    If TypeOf uiex Is XUnsupportedUIException Then
                        Dim usex As XUnsupportedUIException = CType(uiex, XUnsupportedUIException)
                        If (usex.attr Is Nothing) Then
                            MessageBox.Show((XClientResx.getString("unsupported-ui") + ControlChars.Cr) & "Component ID: " & usex.element, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                        Else
                            MessageBox.Show(((((XClientResx.getString("unsupported-ui") + ControlChars.Cr) & "Component ID: " & usex.element) & "; attribute: " & usex.attr.Name)), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                        End If
                    ElseIf TypeOf uiex Is XEventErrorException Then
                        Dim eex As XEventErrorException = CType(uiex, XEventErrorException)
                        MessageBox.Show(eex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    ElseIf TypeOf uiex Is XSelectorErrorException Then
                        Dim sex As XSelectorErrorException = CType(uiex, XSelectorErrorException)
                        MessageBox.Show(((sex.Message + ControlChars.Cr) & "Selector ID: " & sex.selector), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    ElseIf TypeOf uiex Is XResourceErrorException Then
                        Dim rex As XResourceErrorException = CType(uiex, XResourceErrorException)
                        MessageBox.Show(((rex.Message + ControlChars.Cr) & "Resource ID: " & rex.resource), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    ElseIf TypeOf uiex Is XElementErrorException Then
                        Dim elex As XElementErrorException = CType(uiex, XElementErrorException)
                        MessageBox.Show(((elex.Message + ControlChars.Cr) & "Component ID: " & elex.element), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    ElseIf TypeOf uiex Is XAttrErrorException Then
                        Dim atex As XAttrErrorException = CType(uiex, XAttrErrorException)
                        MessageBox.Show(((((atex.Message + ControlChars.Cr) & "Component ID: " & atex.element) & "; attribute: " & atex.attr.Name)), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    ElseIf TypeOf uiex Is XIllegalUIValueException Then
                        Dim vex As XIllegalUIValueException = CType(uiex, XIllegalUIValueException)
                        If (vex.attr Is Nothing) Then
                            MessageBox.Show((((vex.Message + ControlChars.Cr) & "Component ID: " & vex.element) + ControlChars.Cr & "Content: " & vex.value), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                        Else
                            MessageBox.Show((((((vex.Message + ControlChars.Cr) & "Component ID: " & vex.element) & "; attribute: " & vex.attr.Name) + ControlChars.Cr & "Value: " & vex.value)), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                        End If
                    Else
                        MessageBox.Show(uiex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    End If
                ElseIf TypeOf fex Is XConfigErrorException Then
                    ' The config error is reported with the client-config-error text because this
                    ' path handles locally raised exceptions.
                    MessageBox.Show(XClientResx.getString("client-config-error") + ControlChars.Cr + fex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                ElseIf TypeOf fex Is XExtErrorException Then
                    MessageBox.Show(XResx.getString("ext-error") + ControlChars.Cr + fex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                ElseIf TypeOf fex Is XUnsupportedUIModelException Then
                    MessageBox.Show(fex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Else
                    MessageBox.Show(fex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                End If
            Else
                ' Any XException that is not a framework exception shows only its message, with no
                ' localized prefix.
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End If
        End Sub

        ''' <summary>
        ''' Runs on the ui thread, either directly from a synchronous sendEvent or from UITimer_Tick
        ''' for queued asynchronous responses.
        ''' </summary>
        Private Sub processEventResponse(ByVal res As EventResponse)
            Debug.WriteLine("xclientapp.processEventResponse: begin; th=" & CStr(Thread.CurrentThread.GetHashCode()))
            ' start , update or stop the status monitor
            If (Not (res.startStatusMon) Is Nothing) Then
                ' A start is ignored by startStatusMonitor when the monitor is already on, so a
                ' running monitor's settings change only through updateStatusMonitor.
                Me.startStatusMonitor(res.startStatusMon.interval, res.startStatusMon.updateUI)
            ElseIf (Not (res.updateStatusMon) Is Nothing) Then
                Me.updateStatusMonitor(res.updateStatusMon.interval, res.updateStatusMon.updateUI)
            ElseIf (Not (res.stopStatusMon) Is Nothing) Then
                Me.stopStatusMonitor()
            End If
            ' perform all server-driven ui and selector changes
            Dim upd As New XUpdates
            upd.deserializeResources(res.addRes, res.updateRes, res.rmRes)
            upd.deserializeUI(res.uiUpdates)
            upd.deserializeSelectors(res.addEvSelectors, res.updateEvSelectors, res.rmEvSelectors)
            Me.processServerUpdates(upd)
            Debug.WriteLine("xclientapp.processEventResponse: end; th=" & CStr(Thread.CurrentThread.GetHashCode()))
        End Sub

        ''' <summary>
        ''' Unlike an event response, a status response cannot start the monitor and carries no
        ''' resource changes, so only ui and selector updates are applied.
        ''' </summary>
        Private Sub processStatusResponse(ByVal res As StatusResponse)
            Debug.WriteLine("xclientapp.processStatusResponse: begin; th=" & CStr(Thread.CurrentThread.GetHashCode()))
            ' update or stop the status monitor
            If (Not (res.updateStatusMon) Is Nothing) Then
                Me.updateStatusMonitor(res.updateStatusMon.interval, res.updateStatusMon.updateUI)
            ElseIf (Not (res.stopStatusMon) Is Nothing) Then
                Me.stopStatusMonitor()
            End If
            ' perform all server-driven ui and selector changes
            Dim upd As New XUpdates
            upd.deserializeUI(res.uiUpdates)
            upd.deserializeSelectors(res.addEvSelectors, res.updateEvSelectors, res.rmEvSelectors)
            Me.processServerUpdates(upd)
            Debug.WriteLine("xclientapp.processStatusResponse: end; th=" & CStr(Thread.CurrentThread.GetHashCode()))
        End Sub

        ''' <summary>
        ''' Entry point of the ui thread; everything that follows, including every Tick, runs on
        ''' this thread.
        ''' </summary>
        Private Sub run()
            ' set current ui culture if specified in config file
            XUtil.setCurrentUICulture(ConfigurationManager.AppSettings("lang"))
            Me.uiTimer.Interval = UI_TIMER_INTERVAL
            ' The timer is enabled on this thread before Application.Run pumps its messages, so
            ' Tick is raised on the ui thread and can touch controls directly.
            Me.uiTimer.Enabled = True
            AddHandler uiTimer.Tick, AddressOf UITimer_Tick
            ' When startup fails, no message loop is started; AppExit is raised and the thread
            ' ends at once.
            If Me.startup() Then
                ' Runs without a main form until stopRun calls Application.ExitThread, which makes
                ' this call return and the thread end.
                Application.Run()
            Else
                RaiseEvent AppExit(Me, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Returns the event's deserialized result only for a synchronous event whose response
        ''' carries one; for asynchronous events, results without content and any failure it returns
        ''' Nothing, so callers cannot tell these cases apart.
        ''' </summary>
        Private Function sendEvent(ByVal xev As XEvent) As XEventResult
            Debug.WriteLine("xclientapp.sendevent: begin; th=" & CStr(Thread.CurrentThread.GetHashCode()))
            CType(Me.ws.session, System.Web.Services.Protocols.SoapHeader).MustUnderstand = True
            If (Not (Me.applicationName) Is Nothing) Then
                Me.ws.session.application = Me.applicationName
            End If
            ' serialize event to send
            Dim xeve_req As New EventElem
            Dim doc As New XmlDocument
            Try
                Try
                    xeve_req.type = xev.qualifiedType
                    ' The selector decides both whether ui changes ride along with the event and
                    ' whether the call waits for the server.
                    xeve_req.selector = xev.selector.id
                    xeve_req.detail = xev.serializeDetail(doc)
                    If (xev.selector.updateUI = True) Then
                        ' first serialize resources, then any potential UI changes
                        Me.session.xUpdates.serializeResources(doc, xeve_req.addRes, xeve_req.updateRes, xeve_req.rmRes, True)
                        Me.scanUIValueChanges(Me.session.componentRoot)
                        xeve_req.uiUpdates = Me.session.xUpdates.serializeUI(doc, True)
                    End If
                Catch xex As XException
                    Throw
                Catch ex As Exception
                    Throw New XExtErrorException(Nothing, ex)
                End Try
                If xev.selector.asynchronous Then
                    ' The callback only queues the response; the ui is updated later by
                    ' UITimer_Tick, and the caller gets Nothing immediately.
                    Dim ar As IAsyncResult = Me.ws.BeginsendEvent(xeve_req, New AsyncCallback(AddressOf Me.sendEventCallback), Nothing)
                    Debug.WriteLine("xclientapp.sendevent: end-async; th=" & CStr(Thread.CurrentThread.GetHashCode()))
                    Return Nothing
                Else
                    Dim eres As EventResponse
                    Dim result As XEventResult = Nothing
                    ' The wait cursor covers the blocking web call and the processing of its
                    ' response; on failure, stopRun resets it.
                    Cursor.Current = Cursors.WaitCursor
                    ' This call is outside the inner Try, so a SOAP fault here reaches the outer
                    ' SoapException handler unwrapped.
                    eres = Me.ws.sendEvent(xeve_req)
                    Try
                        ' The response's ui changes are applied before the result is built, so the
                        ' caller sees the ui already updated when it reads the result.
                        Me.processEventResponse(eres)
                        If (Not (eres.result) Is Nothing) Then
                            result = xev.newResult()
                            result.deserialize(eres.result)
                        End If
                    Catch xex As XException
                        Throw
                    Catch ex As Exception
                        Throw New XExtErrorException(Nothing, ex)
                    End Try
                    Cursor.Current = Cursors.Default
                    Debug.WriteLine("xclientapp.sendevent: end; th=" & CStr(Thread.CurrentThread.GetHashCode()))
                    Return result
                End If
            Catch se As System.Web.Services.Protocols.SoapException
                ' Every failure path logs the error, ends the message loop through stopRun, and
                ' only then shows the message, so any failed event ends the session.
                XSysLog.writeLn(TraceLevel.Error, Nothing, se)
                Me.stopRun()
                Me.handleSoapException(se)
            Catch xex As XException
                XSysLog.writeLn(TraceLevel.Error, Nothing, xex)
                Me.stopRun()
                Me.handleXException(xex)
            Catch ex As Exception
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)
                Me.stopRun()
                ' Exceptions that are neither SOAP faults nor XExceptions also get the stack trace
                ' in the box.
                MessageBox.Show(ex.Message + ControlChars.Cr & "STACK: " & ex.StackTrace, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End Try
            Return Nothing
        End Function

        Private Sub sendEventCallback(ByVal ar As IAsyncResult)
            ' reestablish the current session using thread-local storage
            Dim slot As LocalDataStoreSlot = Thread.GetNamedDataSlot("talrora:session")
            ' As in checkStatusCallback, the session is placed in this pool thread's own named
            ' slot before EndsendEvent runs.
            Thread.SetData(slot, Me.session)
            ' A failure is queued as in checkStatusCallback.
            Try
                Dim eres As EventResponse = Me.ws.EndsendEvent(ar)
                ' place the response message inside the ui-thread work list
                Me.addTask(eres)
            Catch ex As Exception
                Me.addTask(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Depth-first walk from the given component through all children, recording into
        ''' session.xUpdates each content or attribute whose view value differs; it relies on
        ''' children being enumerable on every node.
        ''' </summary>
        Private Sub scanUIValueChanges(ByVal comp As XComponent)
            ' Content is recorded only when the component reports it has scannable content and
            ' that content has changed in the view.
            If comp.scanContent() Then
                If comp.contentViewChanged() Then
                    Me.session.xUpdates.updateComponent(comp)
                End If
            End If
            Dim attrs As XQName() = comp.scanAttrs()
            ' A component with no scannable attributes returns Nothing, and its attribute checks
            ' are skipped while its children are still scanned.
            If Not attrs Is Nothing Then
                For Each attr As XQName In attrs
                    If comp.attrViewChanged(attr) Then
                        ' Each changed attribute is recorded by its name, prefix and namespace.
                        Me.session.xUpdates.updateAttr(comp, attr.Name, attr.Prefix, attr.Namespace)
                    End If
                Next
            End If
            Dim c As XComponent
            For Each c In comp.children
                Me.scanUIValueChanges(c)
            Next
        End Sub

        ''' <summary>
        ''' Tells the server the session is ending; errors are shown but not rethrown, so stopRun
        ''' still ends the thread afterwards.
        ''' </summary>
        Private Sub shutdown()
            Dim xes_req As New ShutdownElem
            Try
                Me.ws.shutdown(xes_req)
            Catch se As System.Web.Services.Protocols.SoapException
                XSysLog.writeLn(TraceLevel.Error, Nothing, se)
                Me.handleSoapException(se)
            Catch ex As Exception
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)
                MessageBox.Show(ex.Message + ControlChars.Cr & "STACK: " & ex.StackTrace, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End Try
        End Sub

        Public Sub shutdownApp()
            ' Safe to call from any thread; the shutdown is queued and runs on the ui thread when
            ' UITimer_Tick reaches this item, after any items already queued.
            Me.addTask("shutdown")
        End Sub

        ''' <summary>
        ''' Only a user-requested exit, from the queued shutdown item, notifies the server; error
        ''' paths end the thread without calling shutdown.
        ''' </summary>
        Private Sub stopRun(Optional ByVal byEndUser As Boolean = False)
            Debug.WriteLine("xclientapp.stoprun: th=" & CStr(Thread.CurrentThread.GetHashCode()))
            If byEndUser Then
                Me.shutdown()
            End If
            ' just in case we are currently showing the wait cursor
            If Cursor.Current Is Cursors.WaitCursor Then
                Cursor.Current = Cursors.Default
            End If
            ' indicate that we are exiting the app
            ' The ui thread (this) pumps messages using Application.Run, so only the
            ' ui thread is ended rather than the application-domain-wide process.
            RaiseEvent AppExit(Me, Nothing)
            ' Ends only the calling thread's message loop, so run's Application.Run returns and
            ' the ui thread finishes.
            Application.ExitThread()
        End Sub

        ''' <summary>
        ''' Ignored while the monitor is already on. The interval is given in seconds and stored in
        ''' milliseconds with a 500 ms floor, for example 2.5 gives 2500 and 0.2 gives 200, raised
        ''' to 500.
        ''' </summary>
        Public Sub startStatusMonitor(ByVal interval As Double, ByVal updateUI As Boolean)
            If Me.statusTimerInterval >= 0 Then
                ' status timer already active
            Else
                ' Convert.ToInt32 rounds to the nearest integer rather than truncating.
                Me.statusTimerInterval = Convert.ToInt32(interval * 1000.0R)
                If Me.statusTimerInterval < UI_TIMER_INTERVAL Then
                    ' in the case of very short intervals we will check the status with the same frequency as the UI is updated
                    Me.statusTimerInterval = UI_TIMER_INTERVAL
                End If
                Me.statusUpdateUI = updateUI
            End If
        End Sub

        ''' <summary>
        ''' Setting the interval to -1 stops status requests at the next tick; a request already
        ''' sent still completes and is processed.
        ''' </summary>
        Public Sub stopStatusMonitor()
            If Me.statusTimerInterval < 0 Then
                ' status timer already inactive
            Else
                Me.statusTimerInterval = -1
                Me.statusUpdateUI = False
            End If
        End Sub

        ''' <summary>
        ''' Ignored while the monitor is off, so a stopped monitor can be restarted only through
        ''' startStatusMonitor. The same seconds-to-milliseconds conversion and 500 ms floor apply.
        ''' </summary>
        Public Sub updateStatusMonitor(ByVal interval As Double, ByVal updateUI As Boolean)
            If Me.statusTimerInterval < 0 Then
                ' status timer inactive
            Else
                Me.statusTimerInterval = Convert.ToInt32(interval * 1000.0R)
                If Me.statusTimerInterval < UI_TIMER_INTERVAL Then
                    ' in the case of very short intervals we will check the status with the same frequency as the UI is updated
                    Me.statusTimerInterval = UI_TIMER_INTERVAL
                End If
                Me.statusUpdateUI = updateUI
            End If
        End Sub

        ''' <summary>
        ''' One tick may send a status request and then handles at most one queued item, so a
        ''' backlog drains at about two items per second; three queued responses take three ticks,
        ''' about 1.5 s.
        ''' </summary>
        Private Sub UITimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            Try
                ' see if status check needs to be performed
                If (Me.statusTimerInterval >= 0) AndAlso (Me.statusReqStarted = False) Then
                    Dim now As System.DateTime = System.DateTime.Now
                    ' Time is measured from the last processed status response, not from the last
                    ' request, so with a 2000 ms interval the next request goes out on the first
                    ' tick at least 2000 ms after that response, up to about 500 ms later.
                    Dim elapsedTime As TimeSpan = (now.Subtract(CType(Me.statusReqCompletionTime, DateTime)))
                    If (elapsedTime.TotalMilliseconds >= Me.statusTimerInterval) Then
                        ' it is time to check the status again
                        Me.statusReqStarted = True
                        Me.checkStatus()
                    End If
                End If
                Dim task As Object = Nothing
                ' the work-list is accessed by both the ui and worker threads
                SyncLock Me.uiThreadWorkList.SyncRoot
                    If Me.uiThreadWorkList.Count > 0 Then
                        ' Items are taken from the front, so responses are applied in the order
                        ' their callbacks queued them.
                        task = Me.uiThreadWorkList.Item(0)
                        Me.uiThreadWorkList.RemoveAt(0)
                    End If
                End SyncLock
                If Not task Is Nothing Then
                    If TypeOf task Is EventResponse Then
                        Try
                            Me.processEventResponse(CType(task, EventResponse))
                        Catch xex As XException
                            Throw
                        Catch ex As Exception
                            Throw New XExtErrorException(Nothing, ex)
                        End Try
                    ElseIf TypeOf task Is StatusResponse Then
                        Try
                            Me.processStatusResponse(CType(task, StatusResponse))
                        Catch xex As XException
                            Throw
                        Catch ex As Exception
                            Throw New XExtErrorException(Nothing, ex)
                        End Try
                        ' compute time to next status check (if enabled)
                        If (Me.statusTimerInterval >= 0) Then
                            Me.statusReqCompletionTime = DateTime.Now
                        Else
                            Me.statusReqCompletionTime = DateTime.MinValue
                        End If
                        Me.statusReqStarted = False
                    ElseIf TypeOf task Is String Then
                        ' shutdown work-item
                        If CType(task, String) = "shutdown" Then
                            stopRun(True)
                        End If
                    ElseIf TypeOf task Is Exception Then
                        ' Rethrowing on the ui thread lets a failed asynchronous request reach the
                        ' same handlers below as a synchronous failure.
                        Throw CType(task, Exception)
                    End If
                End If
            Catch se As System.Web.Services.Protocols.SoapException
                ' The handler is removed before stopRun and the message box, whose modal loop
                ' keeps pumping messages, so no further ticks run this method while the session is
                ' ending.
                RemoveHandler uiTimer.Tick, AddressOf UITimer_Tick
                XSysLog.writeLn(TraceLevel.Error, Nothing, se)
                Me.stopRun()
                Me.handleSoapException(se)
            Catch xex As XException
                RemoveHandler uiTimer.Tick, AddressOf UITimer_Tick
                XSysLog.writeLn(TraceLevel.Error, Nothing, xex)
                Me.stopRun()
                Me.handleXException(xex)
            Catch ex As Exception
                RemoveHandler uiTimer.Tick, AddressOf UITimer_Tick
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)
                Me.stopRun()
                MessageBox.Show(ex.Message + ControlChars.Cr & "STACK: " & ex.StackTrace, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End Try
        End Sub

    End Class
End Namespace
