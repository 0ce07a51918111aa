Imports System.ComponentModel
Imports System.Xml

Namespace talrora.ui
    ''' <summary>
    ''' The server's result of an event, given back to the event's arguments.
    ''' </summary>
    Public Class XEventResult
        Private args As EventArgs

        Public Sub New(ByVal args As EventArgs)
            Me.args = args
        End Sub

        ''' <summary>
        ''' Each attribute of the result that names a writable property of the event arguments
        ''' (Cancel, Handled...) sets it; the others are not for the control.
        ''' </summary>
        Public Sub deserialize(ByVal result As XmlElement)
            For Each a As XmlAttribute In result.Attributes
                Dim pd As PropertyDescriptor = TypeDescriptor.GetProperties(args)(a.Name)
                If pd IsNot Nothing AndAlso Not pd.IsReadOnly Then
                    pd.SetValue(args, pd.Converter.ConvertFromInvariantString(a.Value))
                End If
            Next
        End Sub
    End Class
End Namespace
