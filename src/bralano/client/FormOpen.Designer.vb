Namespace bralano.client
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormOpen
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ButtonOpen As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents appCombo As System.Windows.Forms.ComboBox
    Friend WithEvents serverCombo As System.Windows.Forms.ComboBox
    Friend WithEvents paramsText As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.serverCombo = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.appCombo = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.paramsText = New System.Windows.Forms.TextBox()
        Me.ButtonOpen = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 22)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "&Server URL"
        '
        'serverCombo
        '
        Me.serverCombo.FormattingEnabled = True
        Me.serverCombo.Items.AddRange(New Object() {"http://localhost/talrora/srv/xupws/TALRORASrv.asmx", "http://localhost:8080/talrora/srv/xupws/TALRORASrv.asmx"})
        Me.serverCombo.Location = New System.Drawing.Point(96, 16)
        Me.serverCombo.Name = "serverCombo"
        Me.serverCombo.Size = New System.Drawing.Size(248, 21)
        Me.serverCombo.TabIndex = 1
        Me.serverCombo.Text = "http://localhost/talrora/srv/xupws/TALRORASrv.asmx"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(66, 22)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "&Application"
        '
        'appCombo
        '
        Me.appCombo.FormattingEnabled = True
        Me.appCombo.Items.AddRange(New Object() {"xcat/bin/xcat:xcat.XCatSrv", "csharpapp1/bin/csharpapp1:HelloWorldApp", "testapp1/bin/testapp1:testapp1.DiagApp", "testapp1/bin/testapp1:testapp1.DropdownListApp", "testapp1/bin/testapp1:testapp1.HtmlApp", "testapp1/bin/testapp1:testapp1.LinkApp", "testapp1/bin/testapp1:testapp1.ListBoxApp", "testapp1/bin/testapp1:testapp1.PromptApp", "testapp1/bin/testapp1:testapp1.ResourceApp", "testapp1/bin/testapp1:testapp1.SpecApp", "testapp1/bin/testapp1:testapp1.StatusApp", "testapp1/bin/testapp1:testapp1.TemplateApp", "testapp1/bin/testapp1:testapp1.ThreadApp", "testapp1/bin/testapp1:testapp1.TreeApp", "testapp1/bin/testapp1:testapp1.UploadApp"})
        Me.appCombo.Location = New System.Drawing.Point(96, 48)
        Me.appCombo.Name = "appCombo"
        Me.appCombo.Size = New System.Drawing.Size(248, 21)
        Me.appCombo.TabIndex = 3
        Me.appCombo.Text = "csharpapp1/bin/csharpapp1:HelloWorldApp"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 82)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(66, 22)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "&Parameters"
        '
        'paramsText
        '
        Me.paramsText.Location = New System.Drawing.Point(96, 80)
        Me.paramsText.Name = "paramsText"
        Me.paramsText.Size = New System.Drawing.Size(248, 20)
        Me.paramsText.TabIndex = 5
        '
        'ButtonOpen
        '
        Me.ButtonOpen.Location = New System.Drawing.Point(56, 134)
        Me.ButtonOpen.Name = "ButtonOpen"
        Me.ButtonOpen.Size = New System.Drawing.Size(96, 24)
        Me.ButtonOpen.TabIndex = 6
        Me.ButtonOpen.Text = "&Open"
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(184, 134)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(96, 24)
        Me.ButtonCancel.TabIndex = 7
        Me.ButtonCancel.Text = "&Cancel"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(96, 106)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(248, 22)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Example: param1=value1, param2=value2"
        '
        'FormOpen
        '
        Me.AcceptButton = Me.ButtonOpen
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(352, 161)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOpen)
        Me.Controls.Add(Me.paramsText)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.appCombo)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.serverCombo)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormOpen"
        Me.Text = "Open application"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
