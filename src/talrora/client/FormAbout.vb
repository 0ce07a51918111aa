' FormAbout declares no fields, constructors or handlers of its own here.
Namespace talrora.client
Public Class FormAbout

End Class
End Namespace
