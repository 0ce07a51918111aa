' Maps a shortcut file's root "application" element and its "url" attribute for XML
' deserialization.
Imports System.Xml.Serialization

Namespace talrora.client
<XmlRoot("application")> _
Public Class TALRORAShortcut
	<XmlAttribute()> _
	Public url As String
End Class
End Namespace
