Namespace talrora.client
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormOpenURL
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ButtonOpen As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents urlCombo As System.Windows.Forms.ComboBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.urlCombo = New System.Windows.Forms.ComboBox
        Me.ButtonOpen = New System.Windows.Forms.Button
        Me.ButtonCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(4, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(42, 22)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "&URL"
        '
        'urlCombo
        '
        Me.urlCombo.Items.AddRange(New Object() {"talrora://localhost:8080/talrora/srv/xupws/TALRORASrv.asmx?app=xcat/bin/xcat:xcat.XCatSrv", "talrora://localhost:8080/talrora/srv/xupws/TALRORASrv.asmx?app=csharpapp1/bin/csharpapp1:HelloWorldApp", "talrora://localhost:8080/talrora/srv/xupws/TALRORASrv.asmx?app=testapp1/bin/testapp1:testapp1.DiagApp", "talrora://localhost:8080/talrora/srv/xupws/TALRORASrv.asmx?app=testapp1/bin/testapp1:testapp1.PromptApp", "talrora://localhost:8080/talrora/srv/xupws/TALRORASrv.asmx?app=testapp1/bin/testapp1:testapp1.ResourceApp", "talrora://localhost:8080/talrora/srv/xupws/TALRORASrv.asmx?app=testapp1/bin/testapp1:testapp1.SpecApp", "talrora://localhost:8080/talrora/srv/xupws/TALRORASrv.asmx?app=testapp1/bin/testapp1:testapp1.TemplateApp&p1=v1&p2=v2", "talrora://localhost:8080/talrora/srv/xupws/TALRORASrv.asmx?app=testapp1/bin/testapp1:testapp1.TreeApp"})
        Me.urlCombo.Location = New System.Drawing.Point(40, 16)
        Me.urlCombo.Name = "urlCombo"
        Me.urlCombo.Size = New System.Drawing.Size(334, 21)
        Me.urlCombo.TabIndex = 1
        Me.urlCombo.Text = "talrora://localhost:8080/talrora/srv/xupws/TALRORASrv.asmx?app=csharpapp1/bin/csharpapp1:He" & _
            "lloWorldApp"
        '
        'ButtonOpen
        '
        Me.ButtonOpen.Location = New System.Drawing.Point(72, 50)
        Me.ButtonOpen.Name = "ButtonOpen"
        Me.ButtonOpen.Size = New System.Drawing.Size(96, 24)
        Me.ButtonOpen.TabIndex = 6
        Me.ButtonOpen.Text = "&Open"
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(201, 50)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(96, 24)
        Me.ButtonCancel.TabIndex = 7
        Me.ButtonCancel.Text = "&Cancel"
        '
        'FormOpenURL
        '
        Me.AcceptButton = Me.ButtonOpen
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(378, 79)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOpen)
        Me.Controls.Add(Me.urlCombo)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormOpenURL"
        Me.Text = "Open URL"
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
