Imports System.Xml
Imports System.Xml.Serialization

Namespace talrora.message
    ''' <summary>
    ''' One startup parameter of an application.
    ''' </summary>
    <XmlType([Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class ParamElem
        <XmlAttribute()> _
        Public name As String
        <XmlAttribute()> _
        Public value As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String, ByVal value As String)
            Me.name = name
            Me.value = value
        End Sub
    End Class

    ''' <summary>
    ''' Asks the server to start an application with its parameters.
    ''' </summary>
    <XmlType([Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class StartupElem
        <XmlAttribute()> _
        Public application As String
        <XmlElement("param")> _
        Public params As ParamElem()
    End Class

    ''' <summary>
    ''' Asks the server for its pending changes, carrying the client's UI value changes.
    ''' </summary>
    <XmlType([Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class StatusElem
        Public uiUpdates As UIUpdatesElem
    End Class

    ''' <summary>
    ''' An event raised by a selector; detail holds what the event carried.
    ''' </summary>
    <XmlType([Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class EventElem
        Inherits StatusElem

        <XmlAttribute()> _
        Public type As String
        <XmlAttribute()> _
        Public selector As String
        <XmlAnyElement("detail", [Namespace]:="http://www.bralano.org/2004/02/talrora")> _
        Public detail As XmlElement
        <XmlElement("addRes")> _
        Public addRes As ResourceElem()
        <XmlElement("updateRes")> _
        Public updateRes As ResourceElem()
        <XmlElement("rmRes")> _
        Public rmRes As ResourceElem()
    End Class

    ''' <summary>
    ''' Ends the application's session on the server.
    ''' </summary>
    <XmlType([Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class ShutdownElem
    End Class

    ''' <summary>
    ''' The server's changes since the last call, and the status monitor commands it can give then.
    ''' </summary>
    <XmlType([Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class StatusResponse
        Public updateStatusMon As StatusMonElem
        Public stopStatusMon As StatusMonElem
        Public uiUpdates As UIUpdatesElem
        <XmlElement("addEvSelector")> _
        Public addEvSelectors As SelectorElem()
        <XmlElement("updateEvSelector")> _
        Public updateEvSelectors As SelectorElem()
        <XmlElement("rmEvSelector")> _
        Public rmEvSelectors As SelectorElem()
    End Class

    ''' <summary>
    ''' Adds resource changes, the start of the status monitor and the event's result.
    ''' </summary>
    <XmlType([Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class EventResponse
        Inherits StatusResponse

        Public startStatusMon As StatusMonElem
        <XmlElement("addRes")> _
        Public addRes As ResourceElem()
        <XmlElement("updateRes")> _
        Public updateRes As ResourceElem()
        <XmlElement("rmRes")> _
        Public rmRes As ResourceElem()
        <XmlAnyElement("result", [Namespace]:="http://www.bralano.org/2004/02/talrora")> _
        Public result As XmlElement
    End Class

    ''' <summary>
    ''' The application's first user interface, given as the changes from an empty one.
    ''' </summary>
    <XmlType([Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class StartupResponse
        Inherits EventResponse
    End Class

    ''' <summary>
    ''' Starts, updates or stops the status monitor; interval is in seconds.
    ''' </summary>
    <XmlType([Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class StatusMonElem
        <XmlAttribute()> _
        Public interval As Double
        <XmlAttribute()> _
        Public updateUI As Boolean
    End Class

    ''' <summary>
    ''' A named string resource of the application.
    ''' </summary>
    <XmlType([Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class ResourceElem
        <XmlAttribute()> _
        Public id As String
        <XmlText()> _
        Public value As String
    End Class

    ''' <summary>
    ''' The add, update and remove elements of a UI change list, in the order they apply.
    ''' </summary>
    <XmlType([Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class UIUpdatesElem
        <XmlAnyElement()> _
        Public items As XmlElement()
    End Class

    ''' <summary>
    ''' Binds a component's .NET event to the server, or to a script when script is set.
    ''' </summary>
    <XmlType([Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class SelectorElem
        <XmlAttribute()> _
        Public id As String
        <XmlAttribute()> _
        Public component As String
        <XmlAttribute("event")> _
        Public [event] As String
        <XmlAttribute()> _
        Public updateUI As Boolean
        <XmlAttribute()> _
        Public asynchronous As Boolean
        Public script As ScriptElem
    End Class

    ''' <summary>
    ''' The script a selector runs on the client, and its language.
    ''' </summary>
    <XmlType([Namespace]:="http://www.bralano.org/2004/02/talrora")> _
    Public Class ScriptElem
        <XmlAttribute()> _
        Public lang As String
        <XmlText()> _
        Public text As String

        ''' <summary>
        ''' Gives "JavaScript" for the JScript family of names and "VisualBasic" for the VB family,
        ''' in any case; any other name is returned as it is.
        ''' </summary>
        Public Shared Function normalizeLang(ByVal lang As String) As String
            Select Case LCase(Trim(lang))
                Case "javascript", "jscript", "js", "ecmascript"
                    Return "JavaScript"
                Case "visualbasic", "vb", "vbscript", "vbs"
                    Return "VisualBasic"
                Case Else
                    Return lang
            End Select
        End Function
    End Class
End Namespace
