<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form2
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBoxAmiHost = New System.Windows.Forms.TextBox()
        Me.TextBoxAmiService = New System.Windows.Forms.TextBox()
        Me.TextBoxOfficeCode = New System.Windows.Forms.TextBox()
        Me.ButtonSave = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "AMI_HOST"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 52)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "AMI_SERVICE"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(16, 84)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "OFFICE_CODE"
        '
        'TextBoxAmiHost
        '
        Me.TextBoxAmiHost.Location = New System.Drawing.Point(140, 17)
        Me.TextBoxAmiHost.Name = "TextBoxAmiHost"
        Me.TextBoxAmiHost.Size = New System.Drawing.Size(220, 22)
        Me.TextBoxAmiHost.TabIndex = 0
        '
        'TextBoxAmiService
        '
        Me.TextBoxAmiService.Location = New System.Drawing.Point(140, 49)
        Me.TextBoxAmiService.Name = "TextBoxAmiService"
        Me.TextBoxAmiService.Size = New System.Drawing.Size(220, 22)
        Me.TextBoxAmiService.TabIndex = 1
        '
        'TextBoxOfficeCode
        '
        Me.TextBoxOfficeCode.Location = New System.Drawing.Point(140, 81)
        Me.TextBoxOfficeCode.Name = "TextBoxOfficeCode"
        Me.TextBoxOfficeCode.Size = New System.Drawing.Size(100, 22)
        Me.TextBoxOfficeCode.TabIndex = 2
        '
        'ButtonSave
        '
        Me.ButtonSave.Location = New System.Drawing.Point(260, 116)
        Me.ButtonSave.Name = "ButtonSave"
        Me.ButtonSave.Size = New System.Drawing.Size(100, 32)
        Me.ButtonSave.TabIndex = 3
        Me.ButtonSave.Text = "Save"
        Me.ButtonSave.UseVisualStyleBackColor = True
        '
        'Form2
        '
        Me.AcceptButton = Me.ButtonSave
        Me.ClientSize = New System.Drawing.Size(380, 164)
        Me.Controls.Add(Me.ButtonSave)
        Me.Controls.Add(Me.TextBoxOfficeCode)
        Me.Controls.Add(Me.TextBoxAmiService)
        Me.Controls.Add(Me.TextBoxAmiHost)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "Form2"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Config Broker"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents TextBoxAmiHost As TextBox
    Friend WithEvents TextBoxAmiService As TextBox
    Friend WithEvents TextBoxOfficeCode As TextBox
    Friend WithEvents ButtonSave As Button
End Class
