<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormSettings))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.MaskEdBoxIP = New System.Windows.Forms.MaskedTextBox()
        Me.RadioButtonIP = New System.Windows.Forms.RadioButton()
        Me.RadioButtonUSB = New System.Windows.Forms.RadioButton()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.CheckBoxLoadRecent = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.RadioButtonTemperatureInC = New System.Windows.Forms.RadioButton()
        Me.RadioButtonTemperatureInF = New System.Windows.Forms.RadioButton()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.MaskEdBoxIP)
        Me.GroupBox1.Controls.Add(Me.RadioButtonIP)
        Me.GroupBox1.Controls.Add(Me.RadioButtonUSB)
        Me.GroupBox1.Location = New System.Drawing.Point(41, 176)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(193, 134)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Connect Using"
        Me.GroupBox1.Visible = False
        '
        'MaskEdBoxIP
        '
        Me.MaskEdBoxIP.InsertKeyMode = System.Windows.Forms.InsertKeyMode.Overwrite
        Me.MaskEdBoxIP.Location = New System.Drawing.Point(54, 81)
        Me.MaskEdBoxIP.Mask = "###.###.###.###"
        Me.MaskEdBoxIP.Name = "MaskEdBoxIP"
        Me.MaskEdBoxIP.Size = New System.Drawing.Size(100, 20)
        Me.MaskEdBoxIP.TabIndex = 2
        '
        'RadioButtonIP
        '
        Me.RadioButtonIP.AutoSize = True
        Me.RadioButtonIP.Enabled = False
        Me.RadioButtonIP.Location = New System.Drawing.Point(36, 58)
        Me.RadioButtonIP.Name = "RadioButtonIP"
        Me.RadioButtonIP.Size = New System.Drawing.Size(76, 17)
        Me.RadioButtonIP.TabIndex = 1
        Me.RadioButtonIP.TabStop = True
        Me.RadioButtonIP.Text = "IP Address"
        Me.RadioButtonIP.UseVisualStyleBackColor = True
        '
        'RadioButtonUSB
        '
        Me.RadioButtonUSB.AutoSize = True
        Me.RadioButtonUSB.Location = New System.Drawing.Point(36, 29)
        Me.RadioButtonUSB.Name = "RadioButtonUSB"
        Me.RadioButtonUSB.Size = New System.Drawing.Size(47, 17)
        Me.RadioButtonUSB.TabIndex = 0
        Me.RadioButtonUSB.TabStop = True
        Me.RadioButtonUSB.Text = "USB"
        Me.RadioButtonUSB.UseVisualStyleBackColor = True
        '
        'ButtonOK
        '
        Me.ButtonOK.Location = New System.Drawing.Point(266, 104)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(75, 23)
        Me.ButtonOK.TabIndex = 0
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(266, 144)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 3
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'CheckBoxLoadRecent
        '
        Me.CheckBoxLoadRecent.AutoSize = True
        Me.CheckBoxLoadRecent.Location = New System.Drawing.Point(255, 45)
        Me.CheckBoxLoadRecent.Name = "CheckBoxLoadRecent"
        Me.CheckBoxLoadRecent.Size = New System.Drawing.Size(96, 30)
        Me.CheckBoxLoadRecent.TabIndex = 2
        Me.CheckBoxLoadRecent.Text = "Load Recent" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "File On Startup"
        Me.CheckBoxLoadRecent.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.RadioButtonTemperatureInC)
        Me.GroupBox2.Controls.Add(Me.RadioButtonTemperatureInF)
        Me.GroupBox2.Location = New System.Drawing.Point(40, 23)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(166, 147)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Temperature Units"
        '
        'RadioButtonTemperatureInC
        '
        Me.RadioButtonTemperatureInC.AutoSize = True
        Me.RadioButtonTemperatureInC.Location = New System.Drawing.Point(46, 40)
        Me.RadioButtonTemperatureInC.Name = "RadioButtonTemperatureInC"
        Me.RadioButtonTemperatureInC.Size = New System.Drawing.Size(58, 17)
        Me.RadioButtonTemperatureInC.TabIndex = 13
        Me.RadioButtonTemperatureInC.Text = "Celsius"
        Me.RadioButtonTemperatureInC.UseVisualStyleBackColor = True
        '
        'RadioButtonTemperatureInF
        '
        Me.RadioButtonTemperatureInF.AutoSize = True
        Me.RadioButtonTemperatureInF.Location = New System.Drawing.Point(46, 71)
        Me.RadioButtonTemperatureInF.Name = "RadioButtonTemperatureInF"
        Me.RadioButtonTemperatureInF.Size = New System.Drawing.Size(75, 17)
        Me.RadioButtonTemperatureInF.TabIndex = 14
        Me.RadioButtonTemperatureInF.Text = "Fahrenheit"
        Me.RadioButtonTemperatureInF.UseVisualStyleBackColor = True
        '
        'FormSettings
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(380, 198)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.CheckBoxLoadRecent)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormSettings"
        Me.ShowIcon = False
        Me.Text = "Settings"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents MaskEdBoxIP As System.Windows.Forms.MaskedTextBox
    Friend WithEvents RadioButtonIP As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonUSB As System.Windows.Forms.RadioButton
    Friend WithEvents CheckBoxLoadRecent As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonTemperatureInC As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonTemperatureInF As System.Windows.Forms.RadioButton
End Class
