' Opens an application from a single link. The link is parsed by TALRORAUri into a server URI,
' application name and parameters. The application is then registered with the TelvaVia client and
' started. Closing only hides the form, so it can be shown again.
Namespace talrora.client
Public Class FormOpenURL
    Inherits Form

    Private client As TelvaVia = Nothing

    Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    Sub New(ByVal client As TelvaVia)
        Me.New()
        Me.client = client
    End Sub

    Private Sub ButtonOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOpen.Click
        ' An empty link shows a message and leaves the form open.
        If urlCombo.Text Is Nothing OrElse urlCombo.Text.Length = 0 Then
            MessageBox.Show(XClientResx.getString("form-openurl-empty-url"))
            Exit Sub
        End If

        Me.Hide()

        Dim app As XClientApp = Nothing

        Dim myTALRORAUri As org.talrora.util.TALRORAUri = Nothing
        ' A link that TALRORAUri rejects shows its message and returns, with the form already hidden.
        Try
            myTALRORAUri = New org.talrora.util.TALRORAUri(urlCombo.Text)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Exit Sub
        End Try

        ' All three constructor arguments come from the parsed link, not from separate fields.
        app = New XClientApp(myTALRORAUri.serverUri, myTALRORAUri.applicationName, myTALRORAUri.applicationParams)

        Me.client.addApplication(app)

        app.startApp()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Cancelling the close keeps the same instance available.
    ''' </summary>
    Private Sub FormOpenURL_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.Hide()
        e.Cancel = True
    End Sub

End Class
End Namespace
