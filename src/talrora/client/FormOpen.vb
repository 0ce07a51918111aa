' Collects a server address, an application name and optional comma-separated name=value
' parameters, then builds an XClientApp from them, registers it with the TelvaVia client and
' starts it. The form hides itself rather than closing, so one instance can be shown again.
Namespace talrora.client
Public Class FormOpen
    Inherits Form

    ''' <summary>
    ''' Set only by the constructor that takes a client, and used in ButtonOpen_Click to register
    ''' each new application.
    ''' </summary>
    Private client As TelvaVia = Nothing

    Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Chains to New() so the controls exist before the client is stored.
    ''' </summary>
    Sub New(ByVal client As TelvaVia)
        Me.New()
        Me.client = client
    End Sub

    ''' <summary>
    ''' An empty server or application field shows a message and returns with the form still
    ''' visible, so the user can correct it.
    ''' </summary>
    Private Sub ButtonOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOpen.Click
        If serverCombo.Text Is Nothing OrElse serverCombo.Text.Length = 0 Then
            MessageBox.Show(XClientResx.getString("form-open-empty-server-url"))
            Exit Sub
        End If
        If appCombo.Text Is Nothing OrElse appCombo.Text.Length = 0 Then
            MessageBox.Show(XClientResx.getString("form-open-empty-app-name"))
            Exit Sub
        End If

        Me.Hide()

        Dim app As XClientApp = Nothing

        ' Stays Nothing when the parameter box is blank or no entry is valid, so XClientApp then
        ' receives Nothing rather than an empty array.
        Dim talroraParamElems() As org.talrora.message.ParamElem = Nothing
        If paramsText.Text IsNot Nothing Then
            Dim params As String = paramsText.Text.Trim
            If params.Length > 0 Then
                ' Example: "a = 1, bad, =3,x=1=2" yields only a=1, because "bad" and "x=1=2" do
                ' not split into exactly two parts and " =3" has an empty name.
                Dim paramEntries() As String = params.Split(New Char() {","c})
                If paramEntries IsNot Nothing AndAlso paramEntries.Length > 0 Then
                    Dim paramCol As Collections.Specialized.NameValueCollection = Nothing
                    For Each paramEntry As String In paramEntries
                        Dim paramValues() As String = paramEntry.Split(New Char() {"="c})
                        If paramValues IsNot Nothing AndAlso paramValues.Length = 2 Then
                            Dim pName As String = paramValues(0).Trim
                            Dim pValue As String = paramValues(1).Trim
                            If pName.Length > 0 Then
                                If paramCol Is Nothing Then
                                    paramCol = New Collections.Specialized.NameValueCollection
                                End If
                                ' The Item setter replaces the value of a name already present, so
                                ' with duplicates the last value wins. Names match
                                ' case-insensitively, so "a=1,A=2" leaves a single entry.
                                paramCol.Item(pName) = pValue
                            End If
                        End If
                    Next
                    If paramCol IsNot Nothing Then
                        ' Upper bound Count - 1 gives exactly one slot per distinct name, filled
                        ' in the collection's insertion order.
                        ReDim talroraParamElems(paramCol.Count - 1)
                        Dim i As Int32
                        For i = 0 To paramCol.Count - 1
                            Dim pName As String = paramCol.GetKey(i)
                            Dim pValue As String = paramCol.Item(i)
                            talroraParamElems(i) = New org.talrora.message.ParamElem(pName, pValue)
                        Next
                    End If
                End If
            End If
        End If

        app = New XClientApp(serverCombo.Text, appCombo.Text, talroraParamElems)

        ' The application is registered with the client before it is started.
        Me.client.addApplication(app)

        app.startApp()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Cancelling the close keeps the instance alive for reuse.
    ''' </summary>
    Private Sub FormOpen_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.Hide()
        e.Cancel = True
    End Sub

End Class
End Namespace
