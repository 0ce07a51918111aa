' Provides a minimal script site for the VB engine. It keeps the session, stores no compiled state
' and supplies no global or event-source objects. It ignores notifications and returns False for
' each compiler error.
Imports Microsoft.Vsa

Namespace talrora.client
Public Class XVBScriptSite
	Implements IVsaSite

	Private session As util.XUserSession = Nothing

	Public Sub New(ByVal sess As util.XUserSession)
		session = sess
	End Sub

	Public Sub GetCompiledState(ByRef pe() As Byte, ByRef debugInfo() As Byte) Implements Microsoft.Vsa.IVsaSite.GetCompiledState
	End Sub

	Public Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object Implements Microsoft.Vsa.IVsaSite.GetEventSourceInstance
		Return Nothing
	End Function

	''' <summary>
	''' Each global the engine asks for by name, such as an exposed component id, gets Nothing from
	''' this site.
	''' </summary>
	Public Function GetGlobalInstance(ByVal name As String) As Object Implements Microsoft.Vsa.IVsaSite.GetGlobalInstance
		Return Nothing
	End Function

	Public Sub Notify(ByVal notification As String, ByVal info As Object) Implements Microsoft.Vsa.IVsaSite.Notify
    End Sub

    Public Function OnCompilerError(ByVal [error] As Microsoft.Vsa.IVsaError) As Boolean Implements Microsoft.Vsa.IVsaSite.OnCompilerError
        Return False
    End Function
End Class
End Namespace
