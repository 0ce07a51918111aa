Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace talrora.message
    ''' <summary>
    ''' Request header of startup that tells the server which client is calling.
    ''' </summary>
    <XmlRoot("clientInfo", [Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class ClientInfo
        Inherits SoapHeader
    End Class

    ''' <summary>
    ''' Request header of startup listing the UI model namespaces the client can render.
    ''' </summary>
    <XmlRoot("uiModelNamespaces", [Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class UIModelNamespaces
        Inherits SoapHeader

        <XmlElement("ns")> _
        Public ns As String()
    End Class

    ''' <summary>
    ''' Returned by startup and sent back with every later call of the same application.
    ''' </summary>
    <XmlRoot("session", [Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class Session
        Inherits SoapHeader

        <XmlAttribute()> _
        Public id As String
        <XmlAttribute()> _
        Public application As String
    End Class

    ''' <summary>
    ''' Response header of startup describing the server.
    ''' </summary>
    <XmlRoot("serverInfo", [Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class ServerInfo
        Inherits SoapHeader
    End Class
End Namespace
