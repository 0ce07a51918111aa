Namespace talrora.ui
    ''' <summary>
    ''' A qualified attribute name.
    ''' </summary>
    Public Class XQName
        ''' <summary>
        ''' The property name XComponent looks up on the control and keys its known values by;
        ''' XUpdates sends it as an update's attr.
        ''' </summary>
        Public Name As String
        Public Prefix As String
        Public [Namespace] As String

        ''' <summary>
        ''' Prefix and namespace default to empty. XComponent and XUpdates read only Name, so these
        ''' two never change which property is matched.
        ''' </summary>
        Public Sub New(ByVal name As String, Optional ByVal prefix As String = "", Optional ByVal ns As String = "")
            Me.Name = name
            Me.Prefix = prefix
            Me.Namespace = ns
        End Sub
    End Class
End Namespace
