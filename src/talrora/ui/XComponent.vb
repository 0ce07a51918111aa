Imports System.ComponentModel
Imports System.Xml
Imports org.talrora.excep

Namespace talrora.ui
    ''' <summary>
    ''' A component of the UI model, rendered as a Windows Forms control. The element's local name
    ''' is the control class, id names the component, other attributes set the control's properties
    ''' through their type converters, text content is the control's Text and child elements are
    ''' child controls. The values last known to the server are kept, so that the user's changes
    ''' can be found.
    ''' </summary>
    Public Class XComponent
        Public Const UI_MODEL_NS As String = "http://www.bralano.org/2004/02/talrora/winforms"

        Public id As String
        Public control As Control
        Public parent As XComponent
        Public children As New ArrayList()

        Private contentModel As String
        Private attrModel As New Hashtable()

        ''' <summary>
        ''' A component without a control, such as the session's root.
        ''' </summary>
        Public Sub New(ByVal id As String)
            Me.id = id
        End Sub

        Public Sub New(ByVal elem As XmlElement)
            id = elem.GetAttribute("id")
            Dim t As Type = Nothing
            If elem.NamespaceURI = UI_MODEL_NS Then
                t = GetType(Control).Assembly.GetType("System.Windows.Forms." & elem.LocalName)
            End If
            If t Is Nothing OrElse t.IsAbstract OrElse Not GetType(Control).IsAssignableFrom(t) Then
                Throw New XUnsupportedUIException("Unsupported element: " & elem.Name) With {.element = id}
            End If
            control = DirectCast(Activator.CreateInstance(t), Control)
            control.Name = id
            For Each a As XmlAttribute In elem.Attributes
                If a.Name <> "id" AndAlso a.NamespaceURI <> "http://www.w3.org/2000/xmlns/" Then
                    setAttr(a.Name, a.Value)
                End If
            Next
            Dim text As String = ""
            For Each n As XmlNode In elem.ChildNodes
                If TypeOf n Is XmlElement Then
                    add(New XComponent(DirectCast(n, XmlElement)))
                ElseIf TypeOf n Is XmlText OrElse TypeOf n Is XmlCDataSection Then
                    text &= n.Value
                End If
            Next
            If text.Length > 0 Then
                content = text
            Else
                contentModel = control.Text
            End If
        End Sub

        ''' <summary>
        ''' The component's text as the server knows it; setting it shows it in the control.
        ''' </summary>
        Public Property content() As String
            Get
                Return contentModel
            End Get
            Set(ByVal value As String)
                control.Text = value
                contentModel = value
            End Set
        End Property

        ''' <summary>
        ''' Sets a property of the control from its string form.
        ''' </summary>
        Public Sub setAttr(ByVal name As String, ByVal value As String)
            Dim pd As PropertyDescriptor = TypeDescriptor.GetProperties(control)(name)
            If pd Is Nothing OrElse pd.IsReadOnly Then
                Throw New XUnsupportedUIException("Unsupported attribute: " & name) With {.element = id, .attr = New XQName(name)}
            End If
            Try
                pd.SetValue(control, pd.Converter.ConvertFromInvariantString(value))
            Catch ex As Exception
                Throw New XIllegalUIValueException("Illegal value: " & value, ex) With {.element = id, .attr = New XQName(name), .value = value}
            End Try
            attrModel(name) = pd.Converter.ConvertToInvariantString(pd.GetValue(control))
        End Sub

        Public Function getAttr(ByVal name As String) As String
            Return DirectCast(attrModel(name), String)
        End Function

        ''' <summary>
        ''' A top-level component is shown as a window; any other goes into its parent's control.
        ''' </summary>
        Public Sub add(ByVal child As XComponent)
            children.Add(child)
            child.parent = Me
            If control Is Nothing Then
                child.control.Show()
            Else
                control.Controls.Add(child.control)
            End If
        End Sub

        Public Sub remove(ByVal child As XComponent)
            children.Remove(child)
            child.control.Dispose()
        End Sub

        ''' <summary>
        ''' This component or the one below it with the given id; Nothing when there is none.
        ''' </summary>
        Public Function find(ByVal compId As String) As XComponent
            If id = compId Then
                Return Me
            End If
            For Each child As XComponent In children
                Dim found As XComponent = child.find(compId)
                If found IsNot Nothing Then
                    Return found
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Only a control without child components has text content to scan.
        ''' </summary>
        Public Function scanContent() As Boolean
            Return control IsNot Nothing AndAlso children.Count = 0
        End Function

        ''' <summary>
        ''' True when the user changed the text; the change is then taken as known.
        ''' </summary>
        Public Function contentViewChanged() As Boolean
            If control.Text = contentModel Then
                Return False
            End If
            contentModel = control.Text
            Return True
        End Function

        ''' <summary>
        ''' The attributes the server set; Nothing when it set none.
        ''' </summary>
        Public Function scanAttrs() As XQName()
            If attrModel.Count = 0 Then
                Return Nothing
            End If
            Dim names As New ArrayList()
            For Each name As String In attrModel.Keys
                names.Add(New XQName(name))
            Next
            Return DirectCast(names.ToArray(GetType(XQName)), XQName())
        End Function

        ''' <summary>
        ''' True when the user changed the property; the change is then taken as known.
        ''' </summary>
        Public Function attrViewChanged(ByVal qname As XQName) As Boolean
            Dim pd As PropertyDescriptor = TypeDescriptor.GetProperties(control)(qname.Name)
            Dim value As String = pd.Converter.ConvertToInvariantString(pd.GetValue(control))
            If value = getAttr(qname.Name) Then
                Return False
            End If
            attrModel(qname.Name) = value
            Return True
        End Function
    End Class
End Namespace
