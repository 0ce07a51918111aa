' STAND-IN: a small replacement for a TALRORA server, for trying and testing the client on this
' machine. It listens on localhost only and serves one application, ...:HelloWorldApp: a form
' that greets the name typed in it, shows its startup parameters, runs a clock through the
' client's status monitor, and upper-cases the name through a Visual Basic script that runs on the
' client alone. Every answer is computed from the request.
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports org.talrora.excep
Imports org.talrora.message
Imports org.talrora.ui

Namespace talrora.stubs
    Public Class TALRORAStubServer
        Public Const DEFAULT_URL As String = "http://localhost:8080/talrora/srv/xupws/TALRORASrv.asmx"
        Const NS As String = "http://www.bralano.org/2004/02/talrora"
        Const SOAP_NS As String = "http://schemas.xmlsoap.org/soap/envelope/"
        ''' <summary>
        ''' The upper button's script: it finds the form by its id and upper-cases the name box. Its
        ''' selector id, the script's type, differs from the ids of the components, which the
        ''' client registers in the same engine.
        ''' </summary>
        Const UPPER_SCRIPT As String = "Imports System.Windows.Forms" & vbLf & "Imports org.talrora.ui" & vbLf & _
          "Class toUpper" & vbLf & "Shared Function onClick(ByVal ev As XEvent) As XEventResult" & vbLf & _
          "Dim name As Control = Application.OpenForms(""hello"").Controls(""name"")" & vbLf & _
          "name.Text = name.Text.ToUpper()" & vbLf & "Return ev.newResult()" & vbLf & "End Function" & vbLf & "End Class"

        ''' <summary>
        ''' One running HelloWorldApp: the name last typed and the status polls since the clock
        ''' started.
        ''' </summary>
        Private Class HelloSession
            Public name As String = ""
            Public polls As Integer
        End Class

        Private listener As New HttpListener()
        Private sessions As Hashtable = Hashtable.Synchronized(New Hashtable())

        ''' <summary>
        ''' Serves the address's folder, e.g. http://localhost:8080/talrora/srv/xupws/.
        ''' </summary>
        Public Sub New(ByVal url As String)
            listener.Prefixes.Add(url.Substring(0, url.LastIndexOf("/"c) + 1))
        End Sub

        Public Shared Sub Main(ByVal args As String())
            Dim url As String = If(args.Length > 0, args(0), DEFAULT_URL)
            Dim server As New TALRORAStubServer(url)
            server.Start()
            Console.WriteLine("TALRORA stand-in server at " & url)
            Thread.Sleep(Timeout.Infinite)
        End Sub

        Public Sub Start()
            listener.Start()
            Dim loopThread As New Thread(AddressOf serve)
            loopThread.IsBackground = True
            loopThread.Start()
        End Sub

        Public Sub [Stop]()
            listener.Close()
        End Sub

        Private Sub serve()
            Do
                Dim ctx As HttpListenerContext
                Try
                    ctx = listener.GetContext()
                Catch ex As Exception
                    Return
                End Try
                ThreadPool.QueueUserWorkItem(AddressOf handle, ctx)
            Loop
        End Sub

        ''' <summary>
        ''' Answers one SOAP request; a framework exception becomes a fault whose code names its
        ''' class in the TALRORA namespace.
        ''' </summary>
        Private Sub handle(ByVal state As Object)
            Dim ctx As HttpListenerContext = DirectCast(state, HttpListenerContext)
            Dim doc As New XmlDocument()
            doc.Load(ctx.Request.InputStream)
            Dim nsm As New XmlNamespaceManager(doc.NameTable)
            nsm.AddNamespace("soap", SOAP_NS)
            nsm.AddNamespace("t", NS)
            Dim body As XmlElement = DirectCast(doc.SelectSingleNode("/soap:Envelope/soap:Body/*", nsm), XmlElement)
            Dim sessionHeader As XmlNode = doc.SelectSingleNode("/soap:Envelope/soap:Header/t:session", nsm)
            Dim sessionId As String = Nothing
            If sessionHeader IsNot Nothing Then
                sessionId = read(Of Session)(sessionHeader).id
            End If
            Console.WriteLine("{0} session={1} Accept-Language={2}", body.LocalName, sessionId, ctx.Request.Headers("Accept-Language"))

            Dim response As New MemoryStream()
            Try
                Dim w As XmlWriter = XmlWriter.Create(response)
                w.WriteStartElement("soap", "Envelope", SOAP_NS)
                If body.LocalName = "startup" Then
                    Dim models As XmlNode = doc.SelectSingleNode("/soap:Envelope/soap:Header/t:uiModelNamespaces", nsm)
                    Dim req As StartupElem = read(Of StartupElem)(body)
                    Dim res As StartupResponse = startup(req, read(Of UIModelNamespaces)(models), sessionId)
                    w.WriteStartElement("soap", "Header", SOAP_NS)
                    write(w, New Session() With {.id = sessionId, .application = req.application}, Nothing)
                    write(w, New ServerInfo(), Nothing)
                    w.WriteEndElement()
                    w.WriteStartElement("soap", "Body", SOAP_NS)
                    write(w, res, "startupResponse")
                Else
                    Dim sess As HelloSession = DirectCast(sessions(If(sessionId, "")), HelloSession)
                    If sess Is Nothing Then
                        Throw New XUnknownSessionIDException("Unknown or ended session: " & sessionId)
                    End If
                    w.WriteStartElement("soap", "Body", SOAP_NS)
                    Select Case body.LocalName
                        Case "event"
                            write(w, onEvent(sess, read(Of EventElem)(body)), "eventResponse")
                        Case "status"
                            sess.polls += 1
                            write(w, New StatusResponse() With {.uiUpdates = ui(doc, "<update id='polls'>Polls: " & sess.polls & "</update>")}, "statusResponse")
                        Case "shutdown"
                            sessions.Remove(sessionId)
                    End Select
                End If
                w.WriteEndDocument()
                w.Flush()
                ctx.Response.ContentType = "text/xml; charset=utf-8"
            Catch ex As XFrameworkException
                response.SetLength(0)
                Dim fault As String = "<soap:Envelope xmlns:soap='" & SOAP_NS & "'><soap:Body><soap:Fault>" & _
                  "<faultcode xmlns:t='" & NS & "'>t:" & ex.GetType().Name & "</faultcode>" & _
                  "<faultstring>" & SecurityElement.Escape(ex.Message) & "</faultstring><detail/></soap:Fault></soap:Body></soap:Envelope>"
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(fault)
                response.Write(bytes, 0, bytes.Length)
                ctx.Response.StatusCode = 500
                ctx.Response.ContentType = "text/xml; charset=utf-8"
            End Try
            ctx.Response.ContentLength64 = response.Length
            ctx.Response.OutputStream.Write(response.ToArray(), 0, CInt(response.Length))
            ctx.Response.Close()
        End Sub

        ''' <summary>
        ''' Starts HelloWorldApp, when it is asked for and the client renders Windows Forms, in a
        ''' new session whose id is given back in sessionId.
        ''' </summary>
        Private Function startup(ByVal req As StartupElem, ByVal models As UIModelNamespaces, ByRef sessionId As String) As StartupResponse
            If req.application Is Nothing OrElse Not req.application.EndsWith(":HelloWorldApp") Then
                Throw New XApplicationNotFoundException("Application not found: " & req.application)
            End If
            If models Is Nothing OrElse models.ns Is Nothing OrElse Array.IndexOf(models.ns, XComponent.UI_MODEL_NS) < 0 Then
                Throw New XUnsupportedUIModelException("HelloWorldApp needs the UI model " & XComponent.UI_MODEL_NS)
            End If
            sessionId = Guid.NewGuid().ToString()
            sessions(sessionId) = New HelloSession()

            Dim params As String = "none"
            If req.params IsNot Nothing Then
                Dim pairs As New ArrayList()
                For Each p As ParamElem In req.params
                    pairs.Add(p.name & "=" & p.value)
                Next
                params = String.Join(", ", DirectCast(pairs.ToArray(GetType(String)), String()))
            End If
            Dim doc As New XmlDocument()
            Return New StartupResponse() With { _
              .uiUpdates = ui(doc, "<add><Form xmlns='" & XComponent.UI_MODEL_NS & "' id='hello' Text='Hello World' ClientSize='330, 180'>" & _
                "<Label id='prompt' Location='10, 13' Size='80, 20'>Your name:</Label>" & _
                "<TextBox id='name' Location='95, 10' Size='130, 20'/>" & _
                "<Button id='greet' Location='235, 8' Size='80, 24'>Greet</Button>" & _
                "<Label id='greeting' Location='10, 45' Size='310, 20'/>" & _
                "<Label id='params' Location='10, 75' Size='310, 20'>Parameters: " & SecurityElement.Escape(params) & "</Label>" & _
                "<Button id='clock' Location='10, 105' Size='80, 24'>Clock</Button>" & _
                "<Button id='stop' Location='100, 105' Size='80, 24'>Stop</Button>" & _
                "<Button id='upper' Location='190, 105' Size='80, 24'>Upper</Button>" & _
                "<Label id='polls' Location='10, 140' Size='310, 20'/></Form></add>"), _
              .addEvSelectors = New SelectorElem() { _
                New SelectorElem() With {.id = "greet", .component = "greet", .event = "Click", .updateUI = True}, _
                New SelectorElem() With {.id = "clock", .component = "clock", .event = "Click", .asynchronous = True}, _
                New SelectorElem() With {.id = "stop", .component = "stop", .event = "Click"}, _
                New SelectorElem() With {.id = "toUpper", .component = "upper", .event = "Click", _
                  .script = New ScriptElem() With {.lang = "VisualBasic", .text = UPPER_SCRIPT}}}}
        End Function

        ''' <summary>
        ''' greet answers with a greeting for the name the user typed; clock starts the status
        ''' monitor and stop stops it.
        ''' </summary>
        Private Function onEvent(ByVal sess As HelloSession, ByVal ev As EventElem) As EventResponse
            If ev.uiUpdates IsNot Nothing AndAlso ev.uiUpdates.items IsNot Nothing Then
                For Each item As XmlElement In ev.uiUpdates.items
                    If item.GetAttribute("id") = "name" Then
                        sess.name = item.InnerText.Trim()
                    End If
                Next
            End If
            Dim doc As New XmlDocument()
            Select Case ev.selector
                Case "greet"
                    Dim greeting As String = "Hello, " & If(sess.name.Length = 0, "World", sess.name) & "!"
                    Dim result As XmlElement = doc.CreateElement("result", NS)
                    result.SetAttribute("greeting", greeting)
                    Return New EventResponse() With {.uiUpdates = ui(doc, "<update id='greeting'>" & SecurityElement.Escape(greeting) & "</update>"), .result = result}
                Case "clock"
                    sess.polls = 0
                    Return New EventResponse() With {.startStatusMon = New StatusMonElem() With {.interval = 1}}
                Case "stop"
                    Return New EventResponse() With {.stopStatusMon = New StatusMonElem(), _
                      .uiUpdates = ui(doc, "<update id='polls'>Clock stopped after " & sess.polls & " polls</update>")}
                Case Else
                    Throw New XSelectorErrorException("Unknown selector: " & ev.selector)
            End Select
        End Function

        ''' <summary>
        ''' A UI change list from its elements, written without namespace for the TALRORA one.
        ''' </summary>
        Private Shared Function ui(ByVal doc As XmlDocument, ByVal items As String) As UIUpdatesElem
            Dim list As XmlElement = doc.CreateElement("uiUpdates", NS)
            list.InnerXml = "<items xmlns='" & NS & "'>" & items & "</items>"
            Dim elems As New ArrayList()
            For Each n As XmlNode In list.FirstChild.ChildNodes
                elems.Add(n)
            Next
            Return New UIUpdatesElem() With {.items = DirectCast(elems.ToArray(GetType(XmlElement)), XmlElement())}
        End Function

        Private Shared Function read(Of T)(ByVal node As XmlNode) As T
            If node Is Nothing Then
                Return Nothing
            End If
            Dim root As New XmlRootAttribute(node.LocalName) With {.Namespace = node.NamespaceURI}
            Return DirectCast(New XmlSerializer(GetType(T), root).Deserialize(New XmlNodeReader(node)), T)
        End Function

        Private Shared Sub write(ByVal w As XmlWriter, ByVal value As Object, ByVal name As String)
            Dim ser As XmlSerializer
            If name Is Nothing Then
                ser = New XmlSerializer(value.GetType())
            Else
                ser = New XmlSerializer(value.GetType(), New XmlRootAttribute(name) With {.Namespace = NS})
            End If
            ser.Serialize(w, value)
        End Sub
    End Class
End Namespace
