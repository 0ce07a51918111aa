' Acts as the host site given to a Microsoft.Vsa script engine and keeps the user session it is
' constructed with. Its callbacks supply nothing: no global or event-source objects and no
' compiled state, and notifications are ignored.
Imports system
Imports system.math
Imports Microsoft.Vsa

Namespace bralano.client

Public Class XVBScriptSite
    Implements IVsaSite
    Private session As org.bralano.util.XUserSession = Nothing

    Public Sub new(ByVal sess As org.bralano.util.XUserSession)
	session = sess
    End Sub

    Public Sub GetCompiledState(ByRef pe As Byte(), ByRef debugInfo As Byte()) Implements Microsoft.Vsa.IVsaSite.GetCompiledState
	
    End Sub

    Public Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object Implements Microsoft.Vsa.IVsaSite.GetEventSourceInstance
	Return Nothing
    End Function

    Public Function GetGlobalInstance(ByVal name As String) As Object Implements Microsoft.Vsa.IVsaSite.GetGlobalInstance
	Return Nothing
    End Function

    Public Sub Notify(ByVal notify As String, ByVal info As Object) Implements Microsoft.Vsa.IVsaSite.Notify
    End Sub

    ''' <summary>
    ''' Without a Return statement, this function yields Boolean's default value, False.
    ''' </summary>
    Public Function OnCompilerError(ByVal [error] As Microsoft.Vsa.IVsaError) As Boolean Implements Microsoft.Vsa.IVsaSite.OnCompilerError

    End Function
End Class

End Namespace
