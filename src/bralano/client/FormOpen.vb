' Turns a server URL, an application name and optional comma-separated name=value parameters into
' an XClientApp, registers it with the TelvaVia given to the constructor, and starts it. The click
' handler needs that constructor, because it calls addApplication on the stored client. Closing is
' cancelled and the form only hidden, so it can be shown again.
Imports org.bralano.message

Imports System.ComponentModel
Imports System.Collections.Specialized


Namespace bralano.client
Public Class FormOpen

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private client As TelvaVia = Nothing

    Public Sub New(ByVal client As TelvaVia)
        MyClass.New()
        Me.client = client
        Icon = My.Resources.talroraIcon
    End Sub

    Private Sub ButtonOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOpen.Click
        ' For an Integer, Nothing is 0, so this is a zero-length test.
        If (serverCombo.Text Is Nothing OrElse serverCombo.Text.Length = Nothing) Then
            MessageBox.Show(XClientResx.getString("form-open-empty-server-url"), "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        If (appCombo.Text Is Nothing OrElse appCombo.Text.Length = Nothing) Then
            MessageBox.Show(XClientResx.getString("form-open-empty-app-name"), "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        Me.Hide()
        Dim params() As ParamElem = Nothing
        If (Not paramsText.Text Is Nothing) Then
            Dim paramsstr As String = paramsText.Text.Trim
            If (paramsstr.Length > 0) Then
                ' Items without exactly one '=' are skipped, and so are blank keys: "a=1,b,c=2=3"
                ' keeps only a=1.
                Dim tokena As String() = paramsstr.Split(","c)
                If (Not tokena Is Nothing AndAlso tokena.Length > 0) Then
                    Dim nvc As NameValueCollection = Nothing
                    For Each str As String In tokena
                        Dim tokenb As String() = str.Split("="c)
                        If (Not tokenb Is Nothing AndAlso tokenb.Length = 2) Then
                            Dim lhs As String = tokenb(0).Trim
                            Dim rhs As String = tokenb(1).Trim
                            If (lhs.Length > 0) Then
                                If (nvc Is Nothing) Then
                                    nvc = New NameValueCollection
                                End If
                                ' Setting Item replaces any earlier value, so a repeated key keeps
                                ' the last one: "x=1,x=2" gives x=2.
                                nvc.Item(lhs) = rhs
                            End If
                        End If
                    Next
                    ' nvc stays Nothing when no pair is valid, so params is passed as Nothing
                    ' rather than as an empty array.
                    If (Not nvc Is Nothing) Then
                        params = New ParamElem(nvc.Count - 1) {}
                        For c As Integer = 0 To nvc.Count - 1
                            Dim key As String = nvc.GetKey(c)
                            Dim val As String = nvc.Item(c)
                            params(c) = New ParamElem(key, val)
                        Next
                    End If
                End If
            End If
        End If
        ' This local name hides the field, and Me.client on the next line is still the TelvaVia.
        Dim client As New XClientApp(serverCombo.Text, appCombo.Text, params)
        Me.client.addApplication(client)
        client.startApp()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Me.Hide()
    End Sub

    Private Sub FormOpen_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        Me.Hide() ' disable actual close.
        ' Cancelling the close keeps the form and its entered values for reuse.
        e.Cancel = True
    End Sub
End Class
End Namespace
