' A dialog that takes a URL from a combo box, parses it into a server address, an application name
' and parameters, and builds an application from them. The application goes to
' client.addApplication and is then started. Closing the window only hides it, so the same
' instance can be shown again.
Option Strict On
Option Explicit On 


Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Web.Services.Protocols

Namespace bralano.client

Public Class FormOpenURL
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Only this constructor sets client, and ButtonOpen_Click needs it.
    ''' </summary>
    Public Sub New(ByVal client As TelvaVia)
        Me.New()
        Me.client = client
        Me.Icon = My.Resources.talroraIcon
    End Sub


    Private Sub ButtonOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOpen.Click

        ' Nothing and empty text are both rejected, and the dialog stays open.
        If urlCombo.Text Is Nothing OrElse urlCombo.Text.Length = 0 Then
            MessageBox.Show(XClientResx.getString("form-openurl-empty-url"), "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If


        ' The form is hidden before parsing, so a parse error is reported after the dialog has
        ' already gone.
        Me.Hide()

        Dim talroraUri As org.bralano.util.TALRORAUri = Nothing
        Try
            talroraUri = New org.bralano.util.TALRORAUri(urlCombo.Text)

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        Dim app As New XClientApp(talroraUri.serverUri, talroraUri.applicationName, talroraUri.applicationParams)
        Me.client.addApplication(app)
        app.startApp()

    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Me.Hide()
    End Sub

    Private Sub FormOpenURL_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Me.Hide()
        e.Cancel = True
    End Sub

    Private client As TelvaVia = Nothing
End Class


End Namespace
