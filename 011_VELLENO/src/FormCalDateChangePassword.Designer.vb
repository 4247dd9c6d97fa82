<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormCalDateChangePassword
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TextBoxOldPassword = New System.Windows.Forms.TextBox()
        Me.OldPasswordLabel = New System.Windows.Forms.Label()
        Me.TextBoxNewPassword = New System.Windows.Forms.TextBox()
        Me.NewPassword = New System.Windows.Forms.Label()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.TextBoxReenterPassword = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout
        '
        'TextBoxOldPassword
        '
        Me.TextBoxOldPassword.Location = New System.Drawing.Point(32, 32)
        Me.TextBoxOldPassword.Name = "TextBoxOldPassword"
        Me.TextBoxOldPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextBoxOldPassword.Size = New System.Drawing.Size(220, 20)
        Me.TextBoxOldPassword.TabIndex = 0
        '
        'OldPasswordLabel
        '
        Me.OldPasswordLabel.Location = New System.Drawing.Point(30, 12)
        Me.OldPasswordLabel.Name = "OldPasswordLabel"
        Me.OldPasswordLabel.Size = New System.Drawing.Size(220, 23)
        Me.OldPasswordLabel.TabIndex = 4
        Me.OldPasswordLabel.Text = "Old Password"
        Me.OldPasswordLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TextBoxNewPassword
        '
        Me.TextBoxNewPassword.Location = New System.Drawing.Point(32, 81)
        Me.TextBoxNewPassword.Name = "TextBoxNewPassword"
        Me.TextBoxNewPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextBoxNewPassword.Size = New System.Drawing.Size(220, 20)
        Me.TextBoxNewPassword.TabIndex = 1
        '
        'NewPassword
        '
        Me.NewPassword.Location = New System.Drawing.Point(30, 61)
        Me.NewPassword.Name = "NewPassword"
        Me.NewPassword.Size = New System.Drawing.Size(220, 23)
        Me.NewPassword.TabIndex = 6
        Me.NewPassword.Text = "New Password"
        Me.NewPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ButtonOK
        '
        Me.ButtonOK.Location = New System.Drawing.Point(53, 171)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(75, 23)
        Me.ButtonOK.TabIndex = 3
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.UseVisualStyleBackColor = true
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(153, 171)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 4
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = true
        '
        'TextBoxReenterPassword
        '
        Me.TextBoxReenterPassword.Location = New System.Drawing.Point(32, 126)
        Me.TextBoxReenterPassword.Name = "TextBoxReenterPassword"
        Me.TextBoxReenterPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextBoxReenterPassword.Size = New System.Drawing.Size(220, 20)
        Me.TextBoxReenterPassword.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(30, 106)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(220, 23)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Reenter New Password"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FormCalDateChangePassword
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(304, 202)
        Me.ControlBox = false
        Me.Controls.Add(Me.TextBoxReenterPassword)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.TextBoxNewPassword)
        Me.Controls.Add(Me.NewPassword)
        Me.Controls.Add(Me.TextBoxOldPassword)
        Me.Controls.Add(Me.OldPasswordLabel)
        Me.Name = "FormCalDateChangePassword"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents TextBoxOldPassword As TextBox
    Friend WithEvents OldPasswordLabel As Label
    Friend WithEvents TextBoxNewPassword As TextBox
    Friend WithEvents NewPassword As Label
    Friend WithEvents ButtonOK As Button
    Friend WithEvents ButtonCancel As Button
    Friend WithEvents TextBoxReenterPassword As TextBox
    Friend WithEvents Label1 As Label
End Class
