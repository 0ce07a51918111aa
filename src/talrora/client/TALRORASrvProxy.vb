' Wraps the generated web service client so that, when a language is given, each HTTP request asks
' for that language first and falls back to US English.
Imports System.Net

Namespace talrora.client
Public Class TALRORASrvProxy
	Inherits xupws.TALRORASrv
	Private lang As String = Nothing

	Public Sub New(ByVal url As String, Optional ByVal lang As String = Nothing)
		MyBase.New()
		MyBase.Url = url
		Me.lang = lang
    End Sub

    Protected Overrides Function GetWebRequest(ByVal requestUri As Uri) As WebRequest
        If lang Is Nothing Then
            Return MyBase.GetWebRequest(requestUri)
        Else
            Dim req As HttpWebRequest = DirectCast(MyBase.GetWebRequest(requestUri), HttpWebRequest)
            ' With lang "it", the header sent is "it, en-US"; without a language the request is
            ' left untouched.
            req.Headers.Add("Accept-Language", lang & ", en-US")
            Return req
        End If
    End Function
End Class
End Namespace
