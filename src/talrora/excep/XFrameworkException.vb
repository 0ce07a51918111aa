Imports System.Reflection
Imports System.Web.Services.Protocols
Imports System.Xml
Imports org.talrora.ui

Namespace talrora.excep
    ''' <summary>
    ''' An error of the TALRORA framework, on the client or reported by the server as a SOAP fault.
    ''' </summary>
    Public Class XFrameworkException
        Inherits XException

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub

        ''' <summary>
        ''' Rebuilds the exception a server fault stands for: the fault code's local name is the
        ''' class, in the TALRORA namespace. Returns Nothing for a fault of any other kind.
        ''' </summary>
        Public Shared Function createInstance(ByVal ex As SoapException) As XFrameworkException
            If ex.Code Is Nothing OrElse ex.Code.Namespace <> "http://www.bralano.org/2004/02/talrora" Then
                Return Nothing
            End If
            Return create(ex.Code.Name, ex.Message, ex.Detail)
        End Function

        ''' <summary>
        ''' The detail's child elements set the public fields of the same name; one named after an
        ''' exception class becomes the detailException of a UI error.
        ''' </summary>
        Private Shared Function create(ByVal name As String, ByVal message As String, ByVal detail As XmlNode) As XFrameworkException
            Dim t As Type = GetType(XFrameworkException).Assembly.GetType("org.talrora.excep." & name)
            If t Is Nothing OrElse Not GetType(XFrameworkException).IsAssignableFrom(t) Then
                Return Nothing
            End If
            Dim fex As XFrameworkException = DirectCast(Activator.CreateInstance(t, New Object() {message, Nothing}), XFrameworkException)
            If detail Is Nothing Then
                Return fex
            End If
            For Each child As XmlNode In detail.ChildNodes
                If TypeOf child Is XmlElement Then
                    Dim field As FieldInfo = t.GetField(child.LocalName)
                    If field Is Nothing Then
                        If TypeOf fex Is XUIErrorException Then
                            Dim msg As XmlAttribute = child.Attributes("message")
                            DirectCast(fex, XUIErrorException).detailException = create(child.LocalName, If(msg Is Nothing, Nothing, msg.Value), child)
                        End If
                    ElseIf field.FieldType Is GetType(XQName) Then
                        field.SetValue(fex, New XQName(child.InnerText))
                    Else
                        field.SetValue(fex, child.InnerText)
                    End If
                End If
            Next
            Return fex
        End Function
    End Class

    ''' <summary>
    ''' A configuration that cannot be read or is wrong.
    ''' </summary>
    Public Class XConfigErrorException
        Inherits XFrameworkException

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' A failure outside the framework, wrapped as its inner exception.
    ''' </summary>
    Public Class XExtErrorException
        Inherits XFrameworkException

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' The application needs a UI model the client did not announce.
    ''' </summary>
    Public Class XUnsupportedUIModelException
        Inherits XFrameworkException

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class XApplicationNotFoundException
        Inherits XFrameworkException

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class XClientIPChangedException
        Inherits XFrameworkException

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class XUnknownSessionIDException
        Inherits XFrameworkException

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class
End Namespace
