Namespace talrora.excep
    ''' <summary>
    ''' Base of every TALRORA exception.
    ''' </summary>
    Public Class XException
        Inherits ApplicationException

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class
End Namespace
