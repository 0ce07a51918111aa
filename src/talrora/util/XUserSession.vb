Imports org.talrora.ui
Imports org.talrora.ui.util

Namespace talrora.util
    ''' <summary>
    ''' One running application's state on the client.
    ''' </summary>
    Public Class XUserSession
        ''' <summary>
        ''' Holds the top-level components; it has no control of its own.
        ''' </summary>
        Public componentRoot As New XComponent("_app")
        ''' <summary>
        ''' The UI value changes found on the client and not yet sent to the server.
        ''' </summary>
        Public xUpdates As New XUpdates()
        ''' <summary>
        ''' The application's resources by id.
        ''' </summary>
        Public resources As New Hashtable()
    End Class
End Namespace
