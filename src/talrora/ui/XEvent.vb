Imports System.ComponentModel
Imports System.Xml
Imports org.talrora.message

Namespace talrora.ui
    ''' <summary>
    ''' A control's event raised through a selector.
    ''' </summary>
    Public Class XEvent
        Public selector As SelectorElem
        ''' <summary>
        ''' The control class and the event, such as Button.Click.
        ''' </summary>
        Public qualifiedType As String
        Private args As EventArgs

        Public Sub New(ByVal selector As SelectorElem, ByVal comp As XComponent, ByVal args As EventArgs)
            Me.selector = selector
            qualifiedType = comp.control.GetType().Name & "." & selector.event
            Me.args = args
        End Sub

        ''' <summary>
        ''' The event arguments' properties of simple types, as attributes of a detail element.
        ''' </summary>
        Public Function serializeDetail(ByVal doc As XmlDocument) As XmlElement
            Dim detail As XmlElement = doc.CreateElement("detail", "http://www.bralano.org/2004/02/talrora")
            For Each pd As PropertyDescriptor In TypeDescriptor.GetProperties(args)
                If pd.PropertyType.IsPrimitive OrElse pd.PropertyType.IsEnum OrElse pd.PropertyType Is GetType(String) Then
                    detail.SetAttribute(pd.Name, pd.Converter.ConvertToInvariantString(pd.GetValue(args)))
                End If
            Next
            Return detail
        End Function

        Public Function newResult() As XEventResult
            Return New XEventResult(args)
        End Function
    End Class
End Namespace
