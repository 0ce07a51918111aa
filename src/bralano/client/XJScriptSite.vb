Imports Microsoft.Vsa
Imports org.bralano.util

namespace bralano.client

  ''' <summary>
  ''' The thread-safe JScript engine to be used inside the client
  ''' Objects that are called by the engine should be thread safe (since
  ''' there's no "synchronized blocks" you have to do your own locking within
  ''' your method)
  ''' </summary>
  public class XJScriptSite
    implements IVsaSite

    ''' <summary>reference to active session</summary>
    private session as XUserSession = nothing

    Public Sub New (sess as XUserSession)
      session = sess
    End Sub

    ''' <summary>
    ''' Compiled state is not kept; both by-ref arrays are returned as passed in.
    ''' </summary>
    Public Sub GetCompiledState(ByRef pe() As Byte, ByRef debugInfo() As Byte) Implements IVsaSite.GetCompiledState
    End Sub

    Public Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object Implements IVsaSite.GetEventSourceInstance
      return nothing
    End Function

    ''' <summary>
    ''' Only the global name "session" resolves, to the session given to the constructor; every
    ''' other name yields Nothing.
    ''' </summary>
    Public Function GetGlobalInstance(ByVal name As String) As Object Implements IVsaSite.GetGlobalInstance
      select case name
        case "session"
          return session
        case else
          return nothing
      end select
    End Function

    Public Sub Notify(ByVal notify As String, ByVal info As Object) Implements IVsaSite.Notify
    End Sub

    ''' <summary>
    ''' With no return statement this yields False.
    ''' </summary>
    Public Function OnCompilerError(ByVal [error] As IVsaError) As Boolean Implements IVsaSite.OnCompilerError

    End Function

  End class

end namespace
