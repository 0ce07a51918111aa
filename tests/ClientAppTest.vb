Imports System.Reflection
Imports System.Threading
Imports org.talrora.client
Imports org.talrora.message
Imports org.talrora.stubs

''' <summary>
''' Runs XClientApp against the stand-in server, started on this machine for each test.
''' </summary>
Public Class ClientAppTest
    Implements IDisposable

    ''' <summary>
    ''' The test server listens on this address and every client is pointed at it; the restart tests
    ''' bring up a new server on the same address, so the client keeps using a session id that the
    ''' new server never issued.
    ''' </summary>
    Const URL As String = "http://localhost:18080/talrora/srv/xupws/TALRORASrv.asmx"
    Const HELLO As String = "csharpapp1/bin/csharpapp1:HelloWorldApp"

    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so each test gets its own server.
    ''' The restart tests replace this field, so Dispose stops whichever server is current.
    ''' </summary>
    Private server As New TALRORAStubServer(URL)
    ''' <summary>
    ''' Everything written to the console is collected here. The tests search this text for "event
    ''' session=" and "shutdown session=" to see which requests reached the server.
    ''' </summary>
    Private requests As New IO.StringWriter()
    ''' <summary>
    ''' Captured before the constructor redirects the console, so Dispose can put the original
    ''' writer back.
    ''' </summary>
    Private savedOut As IO.TextWriter = Console.Out
    ''' <summary>
    ''' Set by the AppExit handler of any client started through start. It is never reset, so one
    ''' wait per test is enough.
    ''' </summary>
    Private exited As New ManualResetEvent(False)

    Public Sub New()
        ' The writer is synchronized because the client and server write from threads other than
        ' the test thread.
        Console.SetOut(IO.TextWriter.Synchronized(requests))
        ' The server starts after the redirect, so its first output is already captured.
        server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server stops before the console is restored, so anything written during shutdown
        ' still lands in requests.
        server.Stop()
        Console.SetOut(savedOut)
    End Sub

    Private Function start(ByVal app As String, ByVal params As ParamElem()) As XClientApp
        Dim client As New XClientApp(URL, app, params)
        ' The handler is attached before startApp, so an exit during startup, such as for an
        ' unknown application, still sets exited.
        AddHandler client.AppExit, Sub(sender As Object, e As EventArgs) exited.Set()
        client.startApp()
        Return client
    End Function

    ''' <summary>
    ''' Waits up to 30 s for f to give something other than Nothing.
    ''' </summary>
    Private Shared Function waitFor(Of T As Class)(ByVal f As Func(Of T)) As T
        Dim deadline As DateTime = DateTime.Now.AddSeconds(30)
        Do
            Dim value As T = f()
            ' At the deadline the last value, possibly Nothing, is returned instead of throwing.
            ' Callers either assert NotNull or fail on the next use, for example controlText
            ' throwing on a Nothing form.
            If value IsNot Nothing OrElse DateTime.Now > deadline Then
                Return value
            End If
            Thread.Sleep(200)
        Loop
    End Function

    Private Shared Function openForm(ByVal typeName As String) As Form
        ' Only the exact runtime type name is compared, so "Form" does not match a subclass of
        ' Form. If several forms match, the first open one is taken.
        Return waitFor(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = typeName))
    End Function

    Private Shared Function controlText(ByVal form As Form, ByVal id As String) As String
        ' Find with True searches nested containers. The (0) index throws if no control has that
        ' id.
        Dim c As Control = form.Controls.Find(id, True)(0)
        ' Invoke runs the read on the thread that owns the control, which is not the test thread.
        Return DirectCast(c.Invoke(Function() c.Text), String)
    End Function

    Private Shared Sub onUI(ByVal form As Form, ByVal id As String, ByVal action As Action(Of Control))
        Dim c As Control = form.Controls.Find(id, True)(0)
        ' Invoke blocks until the action returns, so any synchronous work inside a click handler
        ' is finished when onUI returns.
        c.Invoke(Sub() action(c))
    End Sub

    ''' <summary>
    ''' The text of the message box the client shows, which is then closed.
    ''' </summary>
    Private Shared Function messageBoxText() As String
        Dim box As Form = openForm("MessageBoxForm")
        ' The text is read from the non-public instance field msgbox_text by reflection. If that
        ' field is renamed, GetField returns Nothing and this line throws.
        Dim text As String = DirectCast(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box), String)
        ' The box is closed on its own thread, so the client can move past it; callers then wait
        ' for the application to exit.
        box.Invoke(Sub() box.Close())
        Return text
    End Function

    Private Sub terminate(ByVal client As XClientApp)
        client.shutdownApp()
        ' shutdownApp must lead to AppExit within 30000 ms, or the test fails.
        Assert.True(exited.WaitOne(30000))
    End Sub

    <Fact>
    Public Sub StartupShowsTheApplicationWithItsParameters()
        ' The label lists the parameters in the order given, each as name=value, separated by ",
        ' ".
        Dim client As XClientApp = start(HELLO, New ParamElem() {New ParamElem("p1", "v1"), New ParamElem("p2", "v2")})
        Dim form As Form = openForm("Form")
        Assert.Equal("Hello World", form.Text)
        Assert.Equal("Parameters: p1=v1, p2=v2", controlText(form, "params"))
        terminate(client)
    End Sub

    <Fact>
    Public Sub GreetAnswersTheTypedName()
        Dim client As XClientApp = start(HELLO, Nothing)
        Dim form As Form = openForm("Form")
        onUI(form, "name", Sub(c) c.Text = "Bob")
        onUI(form, "greet", Sub(c) DirectCast(c, Button).PerformClick())
        Assert.Equal("Hello, Bob!", controlText(form, "greeting"))
        terminate(client)
    End Sub

    <Fact>
    Public Sub ClockPollsUntilStopped()
        Dim client As XClientApp = start(HELLO, Nothing)
        Dim form As Form = openForm("Form")
        onUI(form, "clock", Sub(c) DirectCast(c, Button).PerformClick())
        ' waitFor needs a reference result, so the empty string means the label reads "Polls: 2"
        ' and Nothing means keep polling.
        Assert.NotNull(waitFor(Function() If(controlText(form, "polls") = "Polls: 2", "", Nothing)))
        onUI(form, "stop", Sub(c) DirectCast(c, Button).PerformClick())
        Dim stopped As String = controlText(form, "polls")
        Assert.StartsWith("Clock stopped after ", stopped)
        ' After seven idle seconds the label must be unchanged, which shows that no later poll
        ' updated it.
        Thread.Sleep(7000)
        Assert.Equal(stopped, controlText(form, "polls"))
        terminate(client)
    End Sub

    <Fact>
    Public Sub ScriptButtonChangesTheFormOnTheClientAlone()
        Dim client As XClientApp = start(HELLO, Nothing)
        Dim form As Form = openForm("Form")
        onUI(form, "name", Sub(c) c.Text = "bob")
        ' The click does something once the client has compiled the script.
        Assert.NotNull(waitFor(Function()
                                   ' The click is repeated on every round because clicks made
                                   ' before the script is compiled have no effect.
                                   onUI(form, "upper", Sub(c) DirectCast(c, Button).PerformClick())
                                   Return If(controlText(form, "name") = "BOB", "", Nothing)
                               End Function))
        ' The uppercasing must not have sent any event request to the server.
        Assert.DoesNotContain("event session=", requests.ToString())
        terminate(client)
    End Sub

    ''' <summary>
    ''' The tray runs on its own thread as Main runs it, and opens the application from its Open
    ''' application window; Terminate is clicked in its Current applications submenu.
    ''' </summary>
    <Fact>
    Public Sub TerminateFromTheTrayEndsOnlyTheApplication()
        Dim tray As TelvaVia = Nothing
        ' The tray is built and runs its message loop on this thread, so its windows and menus
        ' belong to it.
        Dim trayThread As New Thread(Sub()
                                         tray = New TelvaVia(True)
                                         Application.Run()
                                     End Sub)
        ' A background thread does not keep the test process alive after the test ends.
        trayThread.IsBackground = True
        trayThread.Start()
        Dim formOpen As Form = openForm("FormOpen")
        onUI(formOpen, "serverCombo", Sub(c) c.Text = URL)
        onUI(formOpen, "appCombo", Sub(c) c.Text = HELLO)
        onUI(formOpen, "ButtonOpen", Sub(c) DirectCast(c, Button).PerformClick())
        Dim form As Form = openForm("Form")
        ' Records the thread that runs the application's form; that thread ending is what shows
        ' the application has stopped.
        Dim appThread As Thread = DirectCast(form.Invoke(Function() Thread.CurrentThread), Thread)
        ' Reads the non-public field _curAppCtxMI, which holds the Current applications menu.
        Dim current As MenuItem = DirectCast(GetType(TelvaVia).GetField("_curAppCtxMI", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(tray), MenuItem)
        ' The click runs through formOpen's Invoke, so it executes on the tray's thread. The first
        ' entry's first submenu item is Terminate.
        formOpen.Invoke(Sub() current.MenuItems(0).MenuItems(0).PerformClick())
        Assert.True(appThread.Join(30000))
        Assert.Contains("shutdown session=", requests.ToString())
        ' The tray thread must outlive the application it terminated.
        Assert.True(trayThread.IsAlive)
        ' The application's entry is removed from the Current applications menu once it ends.
        Assert.Equal(0, DirectCast(formOpen.Invoke(Function() current.MenuItems.Count), Integer))
    End Sub

    <Fact>
    Public Sub UnknownApplicationShowsTheServersMessage()
        ' No form opens for this name; the client shows the server's message and then exits.
        start("nowhere:NoApp", Nothing)
        Assert.Equal("Application not found: nowhere:NoApp", messageBoxText())
        Assert.True(exited.WaitOne(30000))
    End Sub

    <Theory>
    <InlineData("greet")>
    <InlineData("clock")>
    Public Sub RestartedServerShowsUnknownSession(ByVal button As String)
        start(HELLO, Nothing)
        Dim form As Form = openForm("Form")
        server.Stop()
        ' The new server instance holds none of the sessions that existed before the restart.
        server = New TALRORAStubServer(URL)
        server.Start()
        ' BeginInvoke queues the click and Invoke returns at once. A direct PerformClick would
        ' block inside the message box, and the test thread could never read or close it.
        onUI(form, button, Sub(c) c.BeginInvoke(Sub() DirectCast(c, Button).PerformClick()))
        ' Only the prefix comes from the resource; the shown message continues past it.
        Assert.StartsWith(org.talrora.client.XClientResx.getString("sess-not-found"), messageBoxText())
        Assert.True(exited.WaitOne(30000))
    End Sub

    <Fact>
    Public Sub RestartedServerUnderTheClockShowsUnknownSession()
        start(HELLO, Nothing)
        Dim form As Form = openForm("Form")
        onUI(form, "clock", Sub(c) DirectCast(c, Button).PerformClick())
        ' Waiting for the first poll ensures the clock is running before the restart, so a later
        ' poll reaches the new server.
        Assert.NotNull(waitFor(Function() If(controlText(form, "polls") = "Polls: 1", "", Nothing)))
        server.Stop()
        server = New TALRORAStubServer(URL)
        server.Start()
        ' No button is clicked here; the periodic poll alone must bring up the message.
        Assert.StartsWith(org.talrora.client.XClientResx.getString("sess-not-found"), messageBoxText())
        Assert.True(exited.WaitOne(30000))
    End Sub
End Class
