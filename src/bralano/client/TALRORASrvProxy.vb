' Wraps the generated TALRORASrv web service client so that each HTTP request can ask the server
' for a preferred language. The constructor fixes the endpoint URL and the language, and the base
' client calls GetWebRequest for every request.
Imports System
Imports System.Net
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Security.Permissions

Namespace bralano.client

Public Class TALRORASrvProxy
    Inherits org.bralano.xupws.TALRORASrv
    Private lang As String = Nothing

    Public Sub New(ByVal url As String, Optional ByVal lang As String = Nothing)
        Me.Url = url
        Me.lang = lang
    End Sub

    Protected Overrides Function GetWebRequest(ByVal uri As Uri) As System.Net.WebRequest
        If lang Is Nothing Then
            Return MyBase.GetWebRequest(uri)
        Else
            Dim req As System.Net.HttpWebRequest = MyBase.GetWebRequest(uri)
            ' With lang "de" the header reads "de, en-US", so US English is the fallback.
            req.Headers.Add("Accept-Language", lang & ", en-US")
            Return req
        End If

    End Function
End Class

End Namespace
