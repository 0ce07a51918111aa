Imports System.Collections.Specialized
Imports System.Web
Imports org.talrora.message

Namespace talrora.util
    ''' <summary>
    ''' A link to an application: talrora://HOST[:PORT]/PATH?app=APP[&amp;NAME=VALUE...], or the
    ''' same with xups:. The server is reached at http://HOST[:PORT]/PATH.
    ''' </summary>
    Public Class TALRORAUri
        Public serverUri As String
        Public applicationName As String
        ''' <summary>
        ''' The query pairs other than app, in their order; Nothing when there are none.
        ''' </summary>
        Public applicationParams As ParamElem()

        Public Sub New(ByVal uri As String)
            Dim u As New Uri(uri)
            If u.Scheme <> "talrora" AndAlso u.Scheme <> "xups" Then
                Throw New UriFormatException("Not a talrora: or xups: link: " & uri)
            End If
            serverUri = "http://" & u.Authority & u.AbsolutePath
            Dim query As NameValueCollection = HttpUtility.ParseQueryString(u.Query)
            applicationName = query("app")
            If String.IsNullOrEmpty(applicationName) Then
                Throw New UriFormatException("The link names no application (app=...): " & uri)
            End If
            Dim list As New ArrayList()
            For Each key As String In query.AllKeys
                If key <> "app" Then
                    list.Add(New ParamElem(key, query(key)))
                End If
            Next
            If list.Count > 0 Then
                applicationParams = DirectCast(list.ToArray(GetType(ParamElem)), ParamElem())
            End If
        End Sub
    End Class
End Namespace
