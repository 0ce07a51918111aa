' Runs a client session on its own UI thread: startApp starts the thread, which starts a message
' loop and a 3-second timer, and the tick handler is where all queued work is done. Events go to
' the server through sendEvent, either synchronously or asynchronously. Asynchronous event and
' status replies arrive on callback threads, which only queue them in uiThreadWorkList for the
' tick handler. Server replies are applied through processServerUpdates and can turn the status
' monitor on, change it or turn it off. Any error that reaches sendEvent or the tick handler is
' shown, logged and ends the loop through stopRun, which raises AppExit.
Imports System
Imports System.Configuration
Imports System.Diagnostics
Imports System.Threading
Imports System.Xml
Imports System.ComponentModel
Imports System.Web.Services.Protocols

Imports System.Windows.Forms

Imports org.talrora.excep
Imports org.talrora.message
Imports org.talrora.ui
Imports org.talrora.ui.util
Imports org.talrora.util

Namespace talrora.client
	''' <summary>
	''' Run the client application on Windows hosts.
	''' </summary>
	Partial Public Class XClientApp
		''' <summary>
		''' Period of the UI timer in milliseconds, and also the shortest status interval allowed:
		''' startStatusMonitor and updateStatusMonitor raise any shorter interval to this value,
		''' since a status check can only start on a tick.
		''' </summary>
		Const UI_TIMER_INTERVAL As Integer = 3000

		''' <summary>
		''' Created by startApp; run, the message loop, the timer ticks and the handling of the work
		''' list all happen on this thread.
		''' </summary>
		Private uiThread As Thread = Nothing
		''' <summary>
		''' Holds the EventResponse, StatusResponse and "shutdown" items, and the exceptions of
		''' failed asynchronous requests, queued from callback threads and other callers. It is
		''' only read or written while holding its SyncRoot lock.
		''' </summary>
		Private uiThreadWorkList As New ArrayList()
		''' <summary>
		''' Ticks every UI_TIMER_INTERVAL ms through the UI thread's message loop, and each tick may
		''' start a status check and handles at most one queued item.
		''' </summary>
		Private uiTimer As New System.Windows.Forms.Timer()
		''' <summary>
		''' The context of the UI thread's message loop; stopRun gives it a main form.
		''' </summary>
		Private uiContext As New ApplicationContext()

		''' <summary>
		''' Status check period in milliseconds, or -1 while the status monitor is off; the three
		''' status monitor methods use the sign of this value as their on/off test.
		''' </summary>
		Private statusTimerInterval As Integer = - 1
		''' <summary>
		''' True from the tick that starts a status check until its StatusResponse is handled, so at
		''' most one check is in flight at a time.
		''' </summary>
		Private statusReqStarted As Boolean = False
		''' <summary>
		''' Time the last StatusResponse was handled; MinValue makes the first check after a start
		''' go out on the next tick.
		''' </summary>
		Private statusReqCompletionTime As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Whether checkStatus scans and sends UI value changes with the request; it is set from
        ''' the server's monitor commands and cleared on stop.
        ''' </summary>
        Private statusUpdateUI As Boolean = False

        ''' <summary>
        ''' Raised from stopRun on the UI thread, or from run when startup fails, in which case no
        ''' message loop was started.
        ''' </summary>
        Public Event AppExit As EventHandler

        Public serverUrl As String = Nothing
        Public applicationName As String = Nothing
        Public params As ParamElem() = Nothing

        ''' <summary>
        ''' The request methods and callbacks dereference session and ws without a check, so both
        ''' must be assigned before the first event or status request.
        ''' </summary>
        Private session As XUserSession = Nothing
        Private ws As TALRORASrvProxy = Nothing
        Private scriptHost As XScriptHost = Nothing

#Region "Start the application"
        ''' <summary>
        ''' Returns as soon as the UI thread has started; startup, the message loop and all later UI
        ''' work run on that thread.
        ''' </summary>
        Public Sub startApp()
            uiThread = New Thread(AddressOf run)
            uiThread.Start()
        End Sub

        Private Sub run()
            ' The UI culture is set from the lang app setting before startup runs, so strings
            ' looked up from then on follow it.
            XUtil.setCurrentUICulture(ConfigurationManager.AppSettings("lang"))

            ' The timer is set up before the loop starts, so queued work and status checks are
            ' serviced as soon as Application.Run dispatches messages.
            uiTimer.Interval = UI_TIMER_INTERVAL
            uiTimer.Enabled = True
            AddHandler uiTimer.Tick, AddressOf UITimer_Tick

            ' Application.Run blocks until stopRun calls ExitThread; if startup reports failure,
            ' AppExit is raised without entering the loop.
            If startup() Then
                Application.Run(uiContext)
            Else
                RaiseEvent AppExit(Me, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Can be called from any thread: it only queues the request, and the next tick runs
        ''' stopRun(True) on the UI thread, so the exit may lag by up to one timer period.
        ''' </summary>
        Public Sub shutdownApp()
            addTask("shutdown")
        End Sub

        ''' <summary>
        ''' byEndUser is True only for a queued shutdown request, and then the server is told first;
        ''' the error paths pass False and skip that call. Must run on the UI thread, because
        ''' ExitThread ends the loop of the calling thread.
        ''' </summary>
        Private Sub stopRun(Optional ByVal byEndUser As Boolean = False)
            If byEndUser Then
                shutdown()
            End If

            ' A failed synchronous send can leave the wait cursor set, so it is put back before
            ' the exit.
            If Cursor.Current Is Cursors.WaitCursor Then
                Cursor.Current = Cursors.Default
            End If

            RaiseEvent AppExit(Me, Nothing)
            ' Mono posts the quit message of a loop without a main form to the first UI thread,
            ' which ends the tray's loop instead of this one. A main form with a window that is
            ' never shown outlives ExitThread and takes the message to this thread.
            Dim quitForm As New Form()
            ' Reading Handle creates the window without showing the form.
            Dim quitWindow As IntPtr = quitForm.Handle
            uiContext.MainForm = quitForm
            Application.ExitThread()
        End Sub
#End Region

#Region "Send and receive events and messages"
        Public Sub New(ByVal url As String, ByVal app As String, ByVal params As ParamElem())
            serverUrl = url
            applicationName = app
            Me.params = params
        End Sub

        ''' <summary>
        ''' Before sending, selectors marked updateUI also carry the client's pending resource and
        ''' UI value changes. A synchronous event blocks, applies the server's updates and returns
        ''' the decoded result, or Nothing when the reply has none. An asynchronous event returns
        ''' Nothing at once; its reply is applied later by the tick handler and its result goes
        ''' unused. Any failure is shown, logged and ends the client through stopRun, and the caller
        ''' gets Nothing.
        ''' </summary>
        Private Function sendEvent(ByVal xev As XEvent) As XEventResult
            ' The session header is marked must-understand and stamped with the application name,
            ' when one is set, on every request.
            ws.session.MustUnderstand = True
            If applicationName IsNot Nothing Then
                ws.session.application = applicationName
            End If

            Try
                Dim ev As New EventElem()
                Dim doc As New XmlDocument()

                ' Errors while building the request keep their XException type; any other error is
                ' wrapped in XExtErrorException, so handleXException shows it with the ext-error
                ' prefix.
                Try
                    ev.type = xev.qualifiedType
                    ev.selector = xev.selector.id
                    ev.detail = xev.serializeDetail(doc)
                    If xev.selector.updateUI Then
                        'add/update resources from client to server
                        session.xUpdates.serializeResources(doc, ev.addRes, ev.updateRes, ev.rmRes, True)

                        ' The whole component tree is scanned, so every changed content and
                        ' attribute is recorded in session.xUpdates before the UI updates are
                        ' serialized.
                        scanUIValueChanges(session.componentRoot)
                        ev.uiUpdates = session.xUpdates.serializeUI(doc, True)
                    End If
                Catch ex As XException
                    Throw
                Catch ex As Exception
                    Throw New XExtErrorException(Nothing, ex)
                End Try

                ' The reply is handed to sendEventCallback on another thread; nothing here waits
                ' for it.
                If xev.selector.asynchronous Then
                    'prepare callback function and send the event asynchronously
                    ws.BeginsendEvent(ev, AddressOf sendEventCallback, Nothing)
                    Return Nothing

                Else
                    ' The wait cursor covers the blocking call below. Until the server answers,
                    ' this thread dispatches no messages, timer ticks included.
                    Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

                    'send event and wait for server response
                    Dim res As EventResponse = ws.sendEvent(ev)
                    Dim evRes As XEventResult = Nothing
                    Try
                        ' Server updates are applied before the result is decoded, so a failure in
                        ' either step takes the same error path.
                        processEventResponse(res)
                        If res.result IsNot Nothing Then
                            ' xev.newResult supplies the result object, which then decodes the
                            ' returned XML.
                            evRes = xev.newResult()
                            evRes.deserialize(res.result)
                        End If

                    Catch ex As XException
                        Throw
                    Catch ex As Exception
                        Throw New XExtErrorException(Nothing, ex)
                    End Try

                    Cursor.Current = System.Windows.Forms.Cursors.Default

                    Return evRes
                End If

            Catch ex As SoapException
                'talrora exceptions are encapsulated in SOAP exception details at the server side
                'and Microsoft SOAP toolkit delivers XException to us after unwrapping it
                handleSoapException(ex)
                ' The error is shown, logged and the client is stopped; the two catches below
                ' follow the same sequence.
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)
                stopRun()
                Return Nothing

            Catch ex As XException
                handleXException(ex)
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)
                stopRun()
                Return Nothing

            Catch ex As Exception
                MessageBox.Show(ex.Message)
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)
                stopRun()
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs on a callback thread, not the UI thread. It only stores the session in the
        ''' "talrora:session" thread data slot for code on this thread and queues the response, or
        ''' its failure, for the UI thread.
        ''' </summary>
        Private Sub sendEventCallback(ByVal ar As IAsyncResult)
            ' The named slot holds a separate value on each thread, so every callback stores the
            ' session again on its own thread.
            Dim slot As LocalDataStoreSlot = Thread.GetNamedDataSlot("talrora:session")
            Thread.SetData(slot, session)

            'get response and queue it to the UI thread worklist
            addTaskResult(AddressOf ws.EndsendEvent, ar)
        End Sub

#Region "Status monitor"
        ''' <summary>
        ''' Called only from the tick handler, after it sets statusReqStarted. The reply comes back
        ''' through checkStatusCallback and the work list, and handling it clears the flag again.
        ''' </summary>
        Private Sub checkStatus()
            ws.session.MustUnderstand = True
            If applicationName IsNot Nothing Then
                ws.session.application = applicationName
            End If

            Dim status As New StatusElem()
            Try
                ' UI changes are scanned and sent only while the monitor asks for them; otherwise
                ' the request carries no UI updates.
                If statusUpdateUI Then
                    scanUIValueChanges(session.componentRoot)
                    status.uiUpdates = session.xUpdates.serializeUI(New XmlDocument(), True)
                End If
            Catch ex As XException
                Throw
            Catch ex As Exception
                Throw New XExtErrorException(Nothing, ex)
            End Try

            'prepare callback function and send the check status request asynchronously
            ws.BegincheckStatus(status, AddressOf checkStatusCallback, Nothing)
        End Sub

        ''' <summary>
        ''' Does the same work as sendEventCallback, for the status reply.
        ''' </summary>
        Private Sub checkStatusCallback(ByVal ar As IAsyncResult)
            Dim slot As LocalDataStoreSlot = Thread.GetNamedDataSlot("talrora:session")
            Thread.SetData(slot, session)

            'get response and queue it to the UI thread worklist
            addTaskResult(AddressOf ws.EndcheckStatus, ar)
        End Sub
#End Region

        ''' <summary>
        ''' Applies at most one monitor command, checked in start, update, stop order, and then the
        ''' resource, UI and selector updates. Serves both synchronous replies and asynchronous ones
        ''' taken off the work list.
        ''' </summary>
        Private Sub processEventResponse(ByVal res As EventResponse)
            'process the status monitor specified in the event response
            If res.startStatusMon IsNot Nothing Then
                startStatusMonitor(res.startStatusMon.interval, res.startStatusMon.updateUI)
            ElseIf res.updateStatusMon IsNot Nothing Then
                updateStatusMonitor(res.updateStatusMon.interval, res.updateStatusMon.updateUI)
            ElseIf res.stopStatusMon IsNot Nothing Then
                stopStatusMonitor()
            End If

            'process UI and selector updates
            Dim updates As New XUpdates()
            updates.deserializeResources(res.addRes, res.updateRes, res.rmRes)
            updates.deserializeUI(res.uiUpdates)
            updates.deserializeSelectors(res.addEvSelectors, res.updateEvSelectors, res.rmEvSelectors)
            processServerUpdates(updates)
        End Sub

        ''' <summary>
        ''' Works like processEventResponse, but a status reply can only change or stop the monitor,
        ''' never start it, and it carries no resource changes.
        ''' </summary>
        Private Sub processStatusResponse(ByVal res As StatusResponse)
            'process the status monitor specified in the event response
            If res.updateStatusMon IsNot Nothing Then
                updateStatusMonitor(res.updateStatusMon.interval, res.updateStatusMon.updateUI)
            ElseIf res.stopStatusMon IsNot Nothing Then
                stopStatusMonitor()
            End If

            'process UI and selector updates
            Dim updates As New XUpdates()
            updates.deserializeUI(res.uiUpdates)
            updates.deserializeSelectors(res.addEvSelectors, res.updateEvSelectors, res.rmEvSelectors)
            processServerUpdates(updates)
        End Sub

        ''' <summary>
        ''' Picks the message by exception type. UI errors add the component, attribute, selector or
        ''' resource they name, while config and ext errors get a localized prefix. UI error kinds
        ''' are tested before the other framework kinds, and any unmatched type shows its plain
        ''' message.
        ''' </summary>
        Private Sub handleXException(ByVal ex As XException)
            If TypeOf ex Is XFrameworkException Then
                If TypeOf ex Is XUIErrorException Then
                    If TypeOf ex Is XUnsupportedUIException Then
                        Dim unsupportUIEx As XUnsupportedUIException = CType(ex, _
                          XUnsupportedUIException)
                        ' With no attribute set, only the component ID is added to the message.
                        If unsupportUIEx.attr Is Nothing Then
                            MessageBox.Show(XClientResx.getString("unsupported-ui") & ControlChars.Cr & _
                              "Component ID: " & unsupportUIEx.element)
                        Else
                            MessageBox.Show(XClientResx.getString("unsupported-ui") & ControlChars.Cr & _
                              "Component ID: " & unsupportUIEx.element & "; attribute: " & _
                              unsupportUIEx.attr.Name)
                        End If
                    ElseIf TypeOf ex Is XEventErrorException Then
                        MessageBox.Show(ex.Message)
                    ElseIf TypeOf ex Is XSelectorErrorException Then
                        Dim seEx As XSelectorErrorException = CType(ex, XSelectorErrorException)
                        MessageBox.Show(seEx.Message & ControlChars.Cr & "Selector ID: " & seEx.selector)
                    ElseIf TypeOf ex Is XResourceErrorException Then
                        Dim resEx As XResourceErrorException = CType(ex, XResourceErrorException)
                        MessageBox.Show(resEx.Message & ControlChars.Cr & "Resource ID: " & resEx.resource)
                    ElseIf TypeOf ex Is XElementErrorException Then
                        Dim elemEx As XElementErrorException = CType(ex, XElementErrorException)
                        MessageBox.Show(elemEx.Message & ControlChars.Cr & "Component ID: " & elemEx.element)
                    ElseIf TypeOf ex Is XAttrErrorException Then
                        Dim attrEx As XAttrErrorException = CType(ex, XAttrErrorException)
                        MessageBox.Show(attrEx.Message & ControlChars.Cr & "Component ID: " & _
                          attrEx.element & "; attribute: " & attrEx.attr.Name)
                    ElseIf TypeOf ex Is XIllegalUIValueException Then
                        Dim cntEx As XIllegalUIValueException = CType(ex, XIllegalUIValueException)
                        ' Without an attribute, the rejected value is labelled as content;
                        ' otherwise it is labelled as the attribute's value.
                        If cntEx.attr Is Nothing Then
                            MessageBox.Show(cntEx.Message & ControlChars.Cr & "Component ID: " & _
                              cntEx.element & ControlChars.Cr & "Content: " & cntEx.value)
                        Else
                            MessageBox.Show(cntEx.Message & ControlChars.Cr & "Component ID: " & _
                              cntEx.element & "; attribute: " & cntEx.attr.Name & ControlChars.Cr & _
                              "Value: " & cntEx.value)
                        End If

                    Else
                        MessageBox.Show(ex.Message)
                    End If

                ElseIf TypeOf ex Is XConfigErrorException Then
                    MessageBox.Show(XClientResx.getString("client-config-error") & ControlChars.Cr & _
                      ex.Message)

                ElseIf TypeOf ex Is XExtErrorException Then
                    MessageBox.Show(XResx.getString("ext-error") & ControlChars.Cr & ex.Message)

                ElseIf TypeOf ex Is XUnsupportedUIModelException Then
                    MessageBox.Show(ex.Message)

                Else
                    MessageBox.Show(ex.Message)
                End If

            Else
                MessageBox.Show(ex.Message)
            End If
        End Sub

        ''' <summary>
        ''' Only faults whose code namespace is the TALRORA one are turned into framework exceptions.
        ''' Any other fault, or one that createInstance returns Nothing for, shows the raw SOAP
        ''' message.
        ''' </summary>
        Private Sub handleSoapException(ByVal ex As SoapException)
            'talrora exceptions are encapsulated in SOAP exception details at the server side
            'and Microsoft SOAP toolkit delivers XException to us after unwrapping it
            If ex.Code.Namespace = "http://www.bralano.org/2004/02/talrora" Then
                ' createInstance rebuilds the framework exception from the fault. A UI error may
                ' carry a detailException, which selects the message much as handleXException
                ' does; a UI error without one shows its own message.
                Dim talroraEx As XFrameworkException = XFrameworkException.createInstance(ex)

                If talroraEx IsNot Nothing Then
                    If TypeOf talroraEx Is XUIErrorException Then
                        Dim uiEx As XUIErrorException = CType(talroraEx, XUIErrorException)
                        If uiEx.detailException IsNot Nothing Then
                            If TypeOf uiEx.detailException Is XUnsupportedEventException Then
                                MessageBox.Show(XClientResx.getString("unsupported-event") & _
                                  ControlChars.Cr & uiEx.detailException.Message)

                            ElseIf TypeOf uiEx.detailException Is XUnsupportedUIException Then
                                Dim unsupportUIEx As XUnsupportedUIException = _
                                CType(uiEx.detailException, XUnsupportedUIException)
                                If unsupportUIEx.attr Is Nothing Then
                                    MessageBox.Show(XClientResx.getString("unsupported-ui") & _
                                      ControlChars.Cr & "Component ID: " & unsupportUIEx.element)
                                Else
                                    MessageBox.Show(XClientResx.getString("unsupported-ui") & _
                                      ControlChars.Cr & "Component ID: " & unsupportUIEx.element & _
                                      "; attribute: " & unsupportUIEx.attr.Name)
                                End If

                            ElseIf TypeOf uiEx.detailException Is XEventErrorException Then
                                MessageBox.Show(uiEx.detailException.Message)

                            ElseIf TypeOf uiEx.detailException Is XSelectorErrorException Then
                                Dim seEx As XSelectorErrorException = _
                                  CType(uiEx.detailException, XSelectorErrorException)
                                MessageBox.Show(seEx.Message & ControlChars.Cr & "Selector ID: " & _
                                  seEx.selector)

                            ElseIf TypeOf uiEx.detailException Is XResourceErrorException Then
                                Dim resEx As XResourceErrorException = _
                                  CType(uiEx.detailException, XResourceErrorException)
                                MessageBox.Show(resEx.Message & ControlChars.Cr & "Resource ID: " & _
                                  resEx.resource)
                            ElseIf TypeOf uiEx.detailException Is XElementErrorException Then
                                Dim elemEx As XElementErrorException = _
                                  CType(uiEx.detailException, XElementErrorException)
                                MessageBox.Show(elemEx.Message & ControlChars.Cr & "Component ID: " & _
                                  elemEx.element)

                            ElseIf TypeOf uiEx.detailException Is XAttrErrorException Then
                                Dim attrEx As XAttrErrorException = _
                                  CType(uiEx.detailException, XAttrErrorException)
                                MessageBox.Show(attrEx.Message & ControlChars.Cr & "Component ID: " & _
                                  attrEx.element & "; attribute: " & attrEx.attr.Name)

                            ElseIf TypeOf uiEx.detailException Is XIllegalUIValueException Then
                                Dim cntEx As XIllegalUIValueException = _
                                  CType(uiEx.detailException, XIllegalUIValueException)
                                If cntEx.attr Is Nothing Then
                                    MessageBox.Show(cntEx.Message & ControlChars.Cr & "Component ID: " & _
                                      cntEx.element & ControlChars.Cr & "Content: " & cntEx.value)
                                Else
                                    MessageBox.Show(cntEx.Message & ControlChars.Cr & "Component ID: " & _
                                      cntEx.element & "; attribute: " & cntEx.attr.Name & _
                                      ControlChars.Cr & "Value: " & cntEx.value)
                                End If

                            Else
                                MessageBox.Show(uiEx.Message)
                            End If

                        Else
                            MessageBox.Show(uiEx.Message)
                        End If

                    ElseIf TypeOf talroraEx Is XApplicationNotFoundException Then
                        MessageBox.Show(talroraEx.Message)

                    ElseIf TypeOf talroraEx Is XClientIPChangedException Then
                        ' Client IP, server config and unknown session faults put a localized line
                        ' naming the cause before the server's message.
                        MessageBox.Show(XClientResx.getString("client-ip-changed") & ControlChars.Cr & _
                          talroraEx.Message)

                    ElseIf TypeOf talroraEx Is XConfigErrorException Then
                        MessageBox.Show(XClientResx.getString("server-config-error") & ControlChars.Cr & _
                          talroraEx.Message)

                    ElseIf TypeOf talroraEx Is XExtErrorException Then
                        MessageBox.Show(XResx.getString("ext-error") & ControlChars.Cr & talroraEx.Message)

                    ElseIf TypeOf talroraEx Is XUnknownSessionIDException Then
                        MessageBox.Show(XClientResx.getString("sess-not-found") & ControlChars.Cr & _
                          talroraEx.Message)

                    ElseIf TypeOf talroraEx Is XUnsupportedUIModelException Then
                        MessageBox.Show(talroraEx.Message)
                    Else
                        MessageBox.Show(talroraEx.Message)
                    End If

                Else
                    MessageBox.Show(ex.Message)
                End If
            Else
                MessageBox.Show(ex.Message)
            End If
        End Sub

        ''' <summary>
        ''' Walks the component tree depth first, each parent before its children, and records in
        ''' session.xUpdates the content and each attribute whose view changed. Content is checked
        ''' only when scanContent allows it, and scanAttrs may return Nothing, in which case no
        ''' attribute is checked.
        ''' </summary>
        Private Sub scanUIValueChanges(ByVal comp As XComponent)
            If comp.scanContent() AndAlso comp.contentViewChanged() Then
                session.xUpdates.updateComponent(comp)
            End If

            'scan server-side changes and UI events
            Dim attrs As XQName() = comp.scanAttrs()
            If attrs IsNot Nothing Then
                Dim qname As XQName
                For Each qname In attrs
                    If comp.attrViewChanged(qname) Then
                        session.xUpdates.updateAttr(comp, qname.Name, qname.Prefix, qname.Namespace)
                    End If
                Next
            End If

            'scan UI value changes of the children
            Dim child As XComponent
            For Each child In comp.children
                scanUIValueChanges(child)
            Next
        End Sub

#Region "application lifetime"
        ''' <summary>
        ''' Errors are shown and logged but not rethrown, so stopRun still ends the loop after a
        ''' failed call.
        ''' </summary>
        Private Sub shutdown()
            Try
                ws.shutdown(New ShutdownElem())

            Catch ex As SoapException
                'talrora exceptions are encapsulated in SOAP exception details at the server side
                'and Microsoft SOAP toolkit delivers XException to us after unwrapping it
                handleSoapException(ex)
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)

            Catch ex As Exception
                MessageBox.Show(ex.Message)
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)
            End Try
        End Sub
#End Region

#End Region

#Region "Status monitor"
        ''' <summary>
        ''' Example: an interval of 1.5 s gives 1500 ms, which is raised to 3000; an interval of 10
        ''' gives 10000. A start while the monitor runs is ignored, so a new interval must come
        ''' through updateStatusMonitor.
        ''' </summary>
        Public Sub startStatusMonitor(ByVal interval As Double, ByVal updateUI As Boolean)
            'timer is already running - ignore this command
            If (statusTimerInterval >= 0) Then Return

            'start the status query timer with specified interval
            statusTimerInterval = Convert.ToInt32(interval * 1000) 'in ms
            If (statusTimerInterval < UI_TIMER_INTERVAL) Then _
              statusTimerInterval = UI_TIMER_INTERVAL
            statusUpdateUI = updateUI
        End Sub

        ''' <summary>
        ''' Applies the same 3000 ms floor as a start but never turns the monitor on. The new
        ''' interval is measured from the last completion time at the next tick.
        ''' </summary>
        Public Sub updateStatusMonitor(ByVal interval As Double, ByVal updateUI As Boolean)
            'timer is not running - ignore this command
            If (statusTimerInterval < 0) Then Return

            'update the status query timer with new interval
            statusTimerInterval = Convert.ToInt32(interval * 1000) 'in ms
            If (statusTimerInterval < UI_TIMER_INTERVAL) Then _
              statusTimerInterval = UI_TIMER_INTERVAL
            statusUpdateUI = updateUI
        End Sub

        ''' <summary>
        ''' statusReqStarted is left as it is; a reply still in flight is handled afterwards and
        ''' resets the completion time to MinValue.
        ''' </summary>
        Public Sub stopStatusMonitor()
            'timer is not running - ignore this command
            If (statusTimerInterval < 0) Then Return

            'stop the status query timer
            statusTimerInterval = - 1
            statusUpdateUI = False
        End Sub
#End Region

        ''' <summary>
        ''' Called from callback threads and from shutdownApp's caller. Items are taken in the order
        ''' they were added, one per tick.
        ''' </summary>
        Private Sub addTask(ByVal task As Object)
            SyncLock uiThreadWorkList.SyncRoot
                uiThreadWorkList.Add(task)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Queues what endRequest gives for ar, or the exception it throws: uncaught on a callback
        ''' thread that would end the whole process, so the UI thread reports it instead.
        ''' </summary>
        Private Sub addTaskResult(ByVal endRequest As Func(Of IAsyncResult, Object), ByVal ar As IAsyncResult)
            ' endRequest is an End method of the proxy. Passing it as a delegate lets both
            ' callbacks share this capture of a reply or a failure.
            Try
                addTask(endRequest(ar))
            Catch ex As Exception
                addTask(ex)
            End Try
        End Sub

        ''' <summary>
        ''' On each tick, first decides whether a status check is due, then takes and handles at
        ''' most one queued item, oldest first. A backlog drains at one item per tick, about every 3
        ''' s. Any exception, including a queued one, removes this handler, is shown and logged, and
        ''' stops the client.
        ''' </summary>
        Private Sub UITimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            Try
                'queue the next check status request if requested
                If statusTimerInterval >= 0 AndAlso Not statusReqStarted Then
                    ' Example: with a 10000 ms interval and the last reply handled at time T, the
                    ' check is due once 10000 ms have passed. Ticks are 3000 ms apart, so it goes
                    ' out between 10 and 13 s after T.
                    Dim span As TimeSpan = DateTime.Now.Subtract(statusReqCompletionTime)
                    If (span.TotalMilliseconds >= statusTimerInterval) Then
                        ' Set before the request so later ticks skip the check until the reply is
                        ' handled.
                        statusReqStarted = True
                        checkStatus()
                    End If
                End If

                'get the next pending UI work item
                Dim task As Object = Nothing
                ' The item is removed under the lock but processed outside it, so callback threads
                ' are not held up while server updates are applied.
                SyncLock uiThreadWorkList.SyncRoot
                    If (uiThreadWorkList.Count > 0) Then
                        task = uiThreadWorkList(0)
                        uiThreadWorkList.RemoveAt(0)
                    End If
                End SyncLock

                'process the event response if one is found
                If task IsNot Nothing Then
                    If TypeOf task Is EventResponse Then
                        Try
                            processEventResponse(CType(task, EventResponse))

                        Catch ex As XException
                            Throw
                        Catch ex As Exception
                            Throw New XExtErrorException(Nothing, ex)
                        End Try

                    ElseIf TypeOf task Is StatusResponse Then
                        Try
                            processStatusResponse(CType(task, StatusResponse))

                        Catch ex As XException
                            Throw
                        Catch ex As Exception
                            Throw New XExtErrorException(Nothing, ex)
                        End Try
                        ' A running monitor waits a full interval from now; a stopped one resets
                        ' to MinValue, so a later start checks on its next tick.
                        If statusTimerInterval >= 0 Then
                            statusReqCompletionTime = DateTime.Now
                        Else
                            statusReqCompletionTime = DateTime.MinValue
                        End If
                        statusReqStarted = False

                    ElseIf TypeOf task Is String AndAlso CType(task, String) = "shutdown" Then
                        stopRun(True)

                    ElseIf TypeOf task Is Exception Then
                        ' A failure captured on a callback thread is rethrown here, so it reaches
                        ' the same handlers as one raised on this thread.
                        Throw CType(task, Exception)
                    End If
                End If

            Catch ex As SoapException
                'talrora exceptions are encapsulated in SOAP exception details at the server side
                'and Microsoft SOAP toolkit delivers XException to us after unwrapping it
                RemoveHandler uiTimer.Tick, AddressOf UITimer_Tick
                handleSoapException(ex)
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)
                stopRun()

            Catch ex As XException
                ' In each catch the handler is removed first, because MessageBox.Show runs a modal
                ' loop that keeps dispatching timer ticks. Otherwise the handler would run again
                ' while the message is shown.
                RemoveHandler uiTimer.Tick, AddressOf UITimer_Tick
                handleXException(ex)
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)
                stopRun()

            Catch ex As Exception
                RemoveHandler uiTimer.Tick, AddressOf UITimer_Tick
                MessageBox.Show(ex.Message)
                XSysLog.writeLn(TraceLevel.Error, Nothing, ex)
                stopRun()
            End Try
        End Sub
    End Class
End Namespace
