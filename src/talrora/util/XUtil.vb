Imports System.Globalization
Imports System.Threading

Namespace talrora.util
    Public Class XUtil
        ''' <summary>
        ''' Sets the calling thread's UI culture to the given language; Nothing or an empty name
        ''' leaves it as it is.
        ''' </summary>
        Public Shared Sub setCurrentUICulture(ByVal lang As String)
            If Not String.IsNullOrEmpty(lang) Then
                Thread.CurrentThread.CurrentUICulture = New CultureInfo(lang)
            End If
        End Sub
    End Class
End Namespace
