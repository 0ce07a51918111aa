Namespace talrora.xupws

    ''' <summary>
    ''' Completion handlers for the asynchronous calls of the SOAP service proxy. Shutdown returns
    ''' no result, so it uses plain AsyncCompletedEventArgs.
    ''' </summary>
    Public Delegate Sub shutdownCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

End Namespace
