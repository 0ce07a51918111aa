Namespace bralano.client
Public Class FormAbout

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' The icon comes from project resources at load, not from the designer.
    ''' </summary>
    Private Sub FormAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Icon = My.Resources.talroraIcon
    End Sub
End Class
End Namespace
