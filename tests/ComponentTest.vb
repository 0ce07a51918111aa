Imports System.Drawing
Imports org.talrora.excep
Imports org.talrora.message
Imports org.talrora.ui
Imports org.talrora.ui.util
Imports org.talrora.util

Public Class ComponentTest
    ''' <summary>
    ''' Namespace of the update, add and remove elements. The controls inside them use
    ''' XComponent.UI_MODEL_NS instead.
    ''' </summary>
    Const NS As String = "http://www.bralano.org/2004/02/talrora"

    ''' <summary>
    ''' The first element of the XML, with the UI model as its default namespace.
    ''' </summary>
    Private Shared Function elem(ByVal xml As String, Optional ByVal ns As String = XComponent.UI_MODEL_NS) As XmlElement
        Dim doc As New XmlDocument()
        ' The wrapper makes ns the default namespace of the fragment. Passing NS builds the
        ' element in the message namespace instead of the UI model's.
        doc.LoadXml("<ui xmlns='" & ns & "'>" & xml & "</ui>")
        ' The fragment must start with an element; leading text or a comment would make this cast
        ' fail.
        Return DirectCast(doc.DocumentElement.FirstChild, XmlElement)
    End Function

    <Fact>
    Public Sub FormIsBuiltWithItsChildren()
        ' The ClientSize text "200, 100" is parsed into Size(200, 100).
        Dim comp As New XComponent(elem("<Form id='f' Text='Title' ClientSize='200, 100'><Label id='l'>Hi</Label><CheckBox id='c' Checked='true'/></Form>"))
        Using comp.control
            Dim form As Form = Assert.IsType(Of Form)(comp.control)
            Assert.Equal("Title", form.Text)
            Assert.Equal(New Size(200, 100), form.ClientSize)
            ' Only direct children are counted: the Label and the CheckBox.
            Assert.Equal(2, comp.children.Count)
            Assert.Equal("Hi", comp.find("l").control.Text)
            Assert.Same(form, comp.find("l").control.Parent)
            Assert.True(DirectCast(comp.find("c").control, CheckBox).Checked)
        End Using
    End Sub

    <Fact>
    Public Sub WhatTheModelCannotRenderIsRefused()
        ' An element name the model does not know is refused, and the exception carries the
        ' element's id "b".
        Assert.Equal("b", Assert.Throws(Of XUnsupportedUIException)(Function() New XComponent(elem("<Blink id='b'/>"))).element)
        ' A known element name in the wrong namespace is refused too.
        Assert.Throws(Of XUnsupportedUIException)(Function() New XComponent(elem("<Label id='l'/>", NS)))
        Dim unknown As XUnsupportedUIException = Assert.Throws(Of XUnsupportedUIException)(Function() New XComponent(elem("<Label id='l' Blinking='true'/>")))
        Assert.Equal("l", unknown.element)
        Assert.Equal("Blinking", unknown.attr.Name)
        ' A known attribute with a value that cannot be parsed raises a different exception,
        ' carrying the attribute and the raw value.
        Dim illegal As XIllegalUIValueException = Assert.Throws(Of XIllegalUIValueException)(Function() New XComponent(elem("<Label id='l' Width='wide'/>")))
        Assert.Equal("Width", illegal.attr.Name)
        Assert.Equal("wide", illegal.value)
    End Sub

    <Fact>
    Public Sub UserEditsAreFoundOnceAndSerialized()
        Dim comp As New XComponent(elem("<Form id='f'><TextBox id='name'/><CheckBox id='c' Checked='false'/></Form>"))
        Using comp.control
            Dim box As XComponent = comp.find("name")
            Dim check As XComponent = comp.find("c")
            ' Before any scan, no change is reported.
            Assert.False(box.contentViewChanged())
            box.control.Text = "Bob"
            DirectCast(check.control, CheckBox).Checked = True

            Dim updates As New XUpdates()
            Assert.True(box.scanContent())
            ' The form's own content is unchanged; only its child box changed.
            Assert.False(comp.scanContent())
            Assert.True(box.contentViewChanged())
            ' The change is reported once and then cleared, so a second call gives False.
            Assert.False(box.contentViewChanged())
            updates.updateComponent(box)
            ' scanAttrs returns the attributes whose values changed; here the first is Checked.
            Dim attr As XQName = check.scanAttrs()(0)
            Assert.True(check.attrViewChanged(attr))
            updates.updateAttr(check, attr.Name, attr.Prefix, attr.Namespace)

            ' Items come out in the order the updates were added: the content update first, then
            ' the attribute update.
            Dim items As XmlElement() = updates.serializeUI(New XmlDocument(), True).items
            Assert.Equal("<update id=""name"" xmlns=""" & NS & """>Bob</update>", items(0).OuterXml)
            ' The Boolean is written with its ToString form, "True".
            Assert.Equal("<update id=""c"" attr=""Checked"" xmlns=""" & NS & """>True</update>", items(1).OuterXml)
            ' Serializing empties the queue, so a second call gives Nothing instead of an empty
            ' result.
            Assert.Null(updates.serializeUI(New XmlDocument(), True))
        End Using
    End Sub

    <Fact>
    Public Sub ServerUpdatesAddUpdateAndRemoveComponents()
        Dim session As New XUserSession()
        Dim exposed As New ArrayList()
        Dim unexposed As New ArrayList()
        ' Each call uses a new XUpdates against the same session, so all state carried between
        ' calls lives in session.componentRoot.
        Dim apply As Action(Of String) = Sub(items As String)
                                              Dim updates As New XUpdates()
                                              updates.deserializeUI(New UIUpdatesElem() With {.items = New XmlElement() {elem(items, NS)}})
                                              updates.apply(session, AddressOf exposed.Add, AddressOf unexposed.Add)
                                          End Sub

        ' An add without a parent creates a top-level component, makes it visible and passes it to
        ' the exposed callback.
        apply("<add><Form xmlns='" & XComponent.UI_MODEL_NS & "' id='f'><Label id='l'/></Form></add>")
        Dim form As XComponent = session.componentRoot.find("f")
        Assert.True(form.control.Visible)
        Assert.Same(form, exposed(0))
        apply("<add parent='f'><Button xmlns='" & XComponent.UI_MODEL_NS & "' id='b'>Go</Button></add>")
        Assert.Same(form.control, session.componentRoot.find("b").control.Parent)

        apply("<update id='l'>Hello</update>")
        Assert.Equal("Hello", session.componentRoot.find("l").control.Text)
        ' Attribute updates carry text that is parsed for the attribute, here "false" for Enabled.
        apply("<update id='b' attr='Enabled'>false</update>")
        Assert.False(session.componentRoot.find("b").control.Enabled)
        ' Updating an id that does not exist raises an exception naming that id.
        Assert.Equal("gone", Assert.Throws(Of XElementErrorException)(Sub() apply("<update id='gone'>x</update>")).element)

        ' Removing the form takes its nested controls with it, disposes its control and passes it
        ' to the unexposed callback.
        apply("<remove id='f'/>")
        Assert.Null(session.componentRoot.find("f"))
        Assert.True(form.control.IsDisposed)
        Assert.Same(form, unexposed(0))
    End Sub

End Class
