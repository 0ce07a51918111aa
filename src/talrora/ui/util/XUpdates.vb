Imports System.Xml
Imports org.talrora.excep
Imports org.talrora.message
Imports org.talrora.util

Namespace talrora.ui.util
    ''' <summary>
    ''' A set of UI, resource and selector changes: the server's, deserialized from a response and
    ''' applied to the session, or the client's, recorded by the scan and serialized into a request.
    ''' A UI change list holds, in order: add (optional parent, default the root) with component
    ''' elements, update (id, optional attr; without attr the content) with the new value, and
    ''' remove (id).
    ''' </summary>
    Public Class XUpdates
        Private addRes As ResourceElem()
        Private updateRes As ResourceElem()
        Private rmRes As ResourceElem()
        Private uiItems As XmlElement()
        Public addSelectors As SelectorElem()
        Public updateSelectors As SelectorElem()
        Public rmSelectors As SelectorElem()
        ''' <summary>
        ''' The client's changes: a component and the changed attribute, or Nothing for its content.
        ''' </summary>
        Private changes As New ArrayList()

        Public Sub deserializeResources(ByVal add As ResourceElem(), ByVal update As ResourceElem(), ByVal rm As ResourceElem())
            addRes = add
            updateRes = update
            rmRes = rm
        End Sub

        Public Sub deserializeUI(ByVal ui As UIUpdatesElem)
            If ui IsNot Nothing Then
                uiItems = ui.items
            End If
        End Sub

        Public Sub deserializeSelectors(ByVal add As SelectorElem(), ByVal update As SelectorElem(), ByVal rm As SelectorElem())
            addSelectors = add
            updateSelectors = update
            rmSelectors = rm
        End Sub

        ''' <summary>
        ''' Hands the resource changes to a request; clear empties this set afterwards.
        ''' </summary>
        Public Sub serializeResources(ByVal doc As XmlDocument, ByRef add As ResourceElem(), ByRef update As ResourceElem(), ByRef rm As ResourceElem(), ByVal clear As Boolean)
            add = addRes
            update = updateRes
            rm = rmRes
            If clear Then
                deserializeResources(Nothing, Nothing, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' The recorded changes as update elements with the values now known; Nothing when there
        ''' are none. clear forgets them afterwards.
        ''' </summary>
        Public Function serializeUI(ByVal doc As XmlDocument, ByVal clear As Boolean) As UIUpdatesElem
            If changes.Count = 0 Then
                Return Nothing
            End If
            Dim items(changes.Count - 1) As XmlElement
            For i As Integer = 0 To changes.Count - 1
                Dim change As Object() = DirectCast(changes(i), Object())
                Dim comp As XComponent = DirectCast(change(0), XComponent)
                Dim attr As XQName = DirectCast(change(1), XQName)
                items(i) = doc.CreateElement("update", "http://www.bralano.org/2004/02/talrora")
                items(i).SetAttribute("id", comp.id)
                If attr Is Nothing Then
                    items(i).InnerText = comp.content
                Else
                    items(i).SetAttribute("attr", attr.Name)
                    items(i).InnerText = comp.getAttr(attr.Name)
                End If
            Next
            If clear Then
                changes.Clear()
            End If
            Return New UIUpdatesElem() With {.items = items}
        End Function

        Public Sub updateComponent(ByVal comp As XComponent)
            changes.Add(New Object() {comp, Nothing})
        End Sub

        Public Sub updateAttr(ByVal comp As XComponent, ByVal name As String, ByVal prefix As String, ByVal ns As String)
            changes.Add(New Object() {comp, New XQName(name, prefix, ns)})
        End Sub

        ''' <summary>
        ''' Applies the resource and UI changes to the session. exposeComp is given each component
        ''' added at the top of an add, unexposeComp each one removed.
        ''' </summary>
        Public Sub apply(ByVal session As XUserSession, ByVal exposeComp As Action(Of XComponent), ByVal unexposeComp As Action(Of XComponent))
            If addRes IsNot Nothing Then
                For Each res As ResourceElem In addRes
                    session.resources(res.id) = res.value
                Next
            End If
            If updateRes IsNot Nothing Then
                For Each res As ResourceElem In updateRes
                    checkResource(session, res.id)
                    session.resources(res.id) = res.value
                Next
            End If
            If rmRes IsNot Nothing Then
                For Each res As ResourceElem In rmRes
                    checkResource(session, res.id)
                    session.resources.Remove(res.id)
                Next
            End If
            If uiItems Is Nothing Then
                Return
            End If
            For Each item As XmlElement In uiItems
                Select Case item.LocalName
                    Case "add"
                        Dim parent As XComponent = session.componentRoot
                        If item.HasAttribute("parent") Then
                            parent = findComponent(session, item.GetAttribute("parent"))
                        End If
                        For Each n As XmlNode In item.ChildNodes
                            If TypeOf n Is XmlElement Then
                                Dim comp As New XComponent(DirectCast(n, XmlElement))
                                parent.add(comp)
                                exposeComp(comp)
                            End If
                        Next
                    Case "update"
                        Dim comp As XComponent = findComponent(session, item.GetAttribute("id"))
                        If item.HasAttribute("attr") Then
                            comp.setAttr(item.GetAttribute("attr"), item.InnerText)
                        Else
                            comp.content = item.InnerText
                        End If
                    Case "remove"
                        Dim comp As XComponent = findComponent(session, item.GetAttribute("id"))
                        unexposeComp(comp)
                        comp.parent.remove(comp)
                    Case Else
                        Throw New XUnsupportedUIException("Unsupported UI change: " & item.Name) With {.element = item.GetAttribute("id")}
                End Select
            Next
        End Sub

        Private Shared Function findComponent(ByVal session As XUserSession, ByVal id As String) As XComponent
            Dim comp As XComponent = session.componentRoot.find(id)
            If comp Is Nothing Then
                Throw New XElementErrorException("Unknown component: " & id) With {.element = id}
            End If
            Return comp
        End Function

        Private Shared Sub checkResource(ByVal session As XUserSession, ByVal id As String)
            If Not session.resources.Contains(id) Then
                Throw New XResourceErrorException("Unknown resource: " & id) With {.resource = id}
            End If
        End Sub
    End Class
End Namespace
