Imports System.Diagnostics

Namespace talrora.util
    ''' <summary>
    ''' The client's log, written through System.Diagnostics.Trace with the level as category.
    ''' </summary>
    Public Class XSysLog
        Public Shared Sub writeLn(ByVal level As TraceLevel, ByVal text As String, Optional ByVal ex As Exception = Nothing)
            If ex IsNot Nothing Then
                text = text & " " & ex.ToString()
            End If
            Trace.WriteLine(text, level.ToString())
        End Sub
    End Class
End Namespace
