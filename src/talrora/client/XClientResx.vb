' Looks up localized strings from the client resources; XClientApp uses them for its error message
' prefixes.
Imports System
Imports System.Resources
Imports System.Diagnostics

Imports System.Windows.Forms

Imports org.talrora.excep
Imports org.talrora.util

Namespace talrora.client
	''' <summary>
	''' TALRORA client module resource file manager.
	''' </summary>
	Public Class XClientResx
		Inherits XResx

#Region "Internal resources loader"
        Private Shared resMgr As ResourceManager = initMgr("client")

        ''' <summary>
        ''' A missing label, or any failure while reading it, is logged and raised as
        ''' XConfigErrorException, so a caller never gets Nothing.
        ''' </summary>
        Public Shared Function getString(ByVal label As String) As String
            Try
                Dim value As String = resMgr.GetString(label)
                If value Is Nothing Then
                    ' GetString gives Nothing for a label missing from the resources.
                    Throw New MissingManifestResourceException(label)
                End If
                Return value
            Catch ex As Exception
                XSysLog.writeLn(TraceLevel.Error, "Failed to retrieve resource: " & label)
                Throw New XConfigErrorException("Failed to retrieve resource.", ex)
            End Try
        End Function
#End Region
	End Class
End Namespace
