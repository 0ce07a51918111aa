Imports org.talrora.ui

Namespace talrora.excep
    ''' <summary>
    ''' An error in the user interface an application describes. A server fault carries the
    ''' specific cause in detailException.
    ''' </summary>
    Public Class XUIErrorException
        Inherits XFrameworkException

        Public detailException As XFrameworkException

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' An element or attribute that the UI model has no control or property for.
    ''' </summary>
    Public Class XUnsupportedUIException
        Inherits XUIErrorException

        Public element As String
        Public attr As XQName

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' Content or an attribute value that does not convert to the property's type.
    ''' </summary>
    Public Class XIllegalUIValueException
        Inherits XUIErrorException

        Public element As String
        Public attr As XQName
        Public value As String

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class XAttrErrorException
        Inherits XUIErrorException

        Public element As String
        Public attr As XQName

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' A component id that names no component.
    ''' </summary>
    Public Class XElementErrorException
        Inherits XUIErrorException

        Public element As String

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class XSelectorErrorException
        Inherits XUIErrorException

        Public selector As String

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class XResourceErrorException
        Inherits XUIErrorException

        Public resource As String

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class XEventErrorException
        Inherits XUIErrorException

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' An event name the component's control does not raise.
    ''' </summary>
    Public Class XUnsupportedEventException
        Inherits XEventErrorException

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class
End Namespace
