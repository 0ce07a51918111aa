Imports System.Threading
Imports org.talrora.client
Imports org.talrora.message
Imports org.talrora.ui
Imports org.talrora.util

Public Class ScriptHostTest
    ''' <summary>
    ''' One event is shared by every run; run clears qualifiedType before each attempt.
    ''' </summary>
    Private ev As New XEvent(New SelectorElem() With {.event = "Click"}, New XComponent("b") With {.control = New Button()}, EventArgs.Empty)

    ''' <summary>
    ''' A Visual Basic script whose onClick puts mark in the event's qualifiedType.
    ''' </summary>
    Private Shared Function script(ByVal selectorId As String, ByVal mark As String) As String
        ' The class name must equal the selector id. The lines are joined with vbLf.
        Return "Class " & selectorId & vbLf & "Shared Function onClick(ByVal ev As org.talrora.ui.XEvent) As org.talrora.ui.XEventResult" & vbLf & _
          "ev.qualifiedType = """ & mark & """" & vbLf & "Return ev.newResult()" & vbLf & "End Function" & vbLf & "End Class"
    End Function

    ''' <summary>
    ''' Runs the script once the host has compiled it, waiting up to 60 s; gives the mark it set.
    ''' </summary>
    Private Function run(ByVal host As XScriptHost, ByVal selectorId As String) As String
        Dim deadline As DateTime = DateTime.Now.AddSeconds(60)
        ev.qualifiedType = Nothing
        ' execScript returns Nothing until the selector's compiled code is available. If that
        ' never happens before the deadline, the result is Nothing.
        Do While host.execScript(selectorId, ev) Is Nothing AndAlso DateTime.Now < deadline
            Thread.Sleep(200)
        Loop
        Return ev.qualifiedType
    End Function

    <Fact>
    Public Sub UpdatedRemovedAndBrokenScripts()
        Dim host As New XScriptHost(New XUserSession())
        host.addScript("a", script("a", "one"), "VisualBasic")
        ' Both "VisualBasic" and "vb" are accepted as the language name.
        host.addScript("b", script("b", "b"), "vb")
        host.compile()
        Assert.Equal("one", run(host, "a"))

        Dim shown As New XComponent("shown") With {.control = New Label()}
        host.exposeComponent(shown)
        ' Exposing the same component a second time must not throw.
        host.exposeComponent(shown)

        host.updateScript("a", script("a", "two"))
        host.compile()
        Assert.Equal("two", run(host, "a"))

        host.removeScript("a")
        host.compile()
        Assert.Equal("b", run(host, "b"))
        ' A removed selector can no longer be run.
        Assert.Null(host.execScript("a", ev))

        host.addScript("c", "Class c" & vbLf & "Broken", "VisualBasic")
        host.compile()
        Thread.Sleep(3000)
        ' After a failed compile, even selector b, whose code did not change, gives Nothing, so
        ' one broken script stops every selector.
        Assert.Null(host.execScript("b", ev))
        ' Fixing the broken script and compiling again makes the selectors runnable once more.
        host.updateScript("c", script("c", "c"))
        host.compile()
        Assert.Equal("c", run(host, "c"))
    End Sub

    <Fact>
    Public Sub JavaScriptSelectorsWithoutAVisualBasicEngine()
        Dim host As New XScriptHost(New XUserSession())
        ' JavaScript selectors can be added, updated and removed without error, but execScript
        ' gives Nothing for them here.
        host.addScript("j", "function onClick(ev) {}", "JavaScript")
        host.updateScript("j", "function onClick(ev) { return ev; }")
        Assert.Null(host.execScript("j", ev))
        host.removeScript("j")
    End Sub
End Class
