Imports System.Resources

Namespace talrora.util
    ''' <summary>
    ''' The framework's resource strings; modules derive from it for their own resource sets.
    ''' </summary>
    Public Class XResx
        Private Shared ownMgr As ResourceManager = initMgr("talrora")

        ''' <summary>
        ''' The resource set embedded in this assembly as NAME.resources.
        ''' </summary>
        Protected Shared Function initMgr(ByVal name As String) As ResourceManager
            Return New ResourceManager(name, GetType(XResx).Assembly)
        End Function

        Public Shared Function getString(ByVal label As String) As String
            Return ownMgr.GetString(label)
        End Function
    End Class
End Namespace
