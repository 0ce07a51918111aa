' Hosts a script engine and exposes the client session to scripts as the global named session. It
' supplies no event sources and no compiled state.
Imports System


Imports Microsoft.Vsa

Namespace talrora.client
    Public Class XJScriptSite
        Implements IVsaSite

        Private session As org.talrora.util.XUserSession = Nothing

        '-- Implementation --------------------------------------------------
        Public Sub New(ByVal sess As org.talrora.util.XUserSession)
            session = sess
        End Sub

        Public Sub GetCompiledState(ByRef pe() As Byte, ByRef debugInfo() As Byte) _
          Implements IVsaSite.GetCompiledState
            'unnecessary for in-memory code compilation and execution
        End Sub

        Public Function GetEventSourceInstance(ByVal itemName As String, _
          ByVal eventSourceName As String) As Object Implements IVsaSite.GetEventSourceInstance
            Return Nothing
        End Function

        ''' <summary>
        ''' Only the name session resolves; every other global name gives Nothing.
        ''' </summary>
        Public Function GetGlobalInstance(ByVal name As String) As Object Implements IVsaSite.GetGlobalInstance
            Select Case name
                Case "session"
                    Return session

                Case Else
                    Return Nothing
            End Select
        End Function

        Public Sub Notify(ByVal notify As String, ByVal info As Object) Implements IVsaSite.Notify
        End Sub

        ''' <summary>
        ''' Errors are neither shown nor logged here; the engine gets False back for each one.
        ''' </summary>
        Public Function OnCompilerError(ByVal [error] As IVsaError) As Boolean _
          Implements IVsaSite.OnCompilerError
            Return False
        End Function
    End Class
End Namespace
