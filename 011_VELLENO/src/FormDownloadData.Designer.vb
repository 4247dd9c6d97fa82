<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormDownloadData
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
        Me.components = New System.ComponentModel.Container()
        Me.ButtonClose = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.NumericUpDownEndRecord = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDownStartRecord = New System.Windows.Forms.NumericUpDown()
        Me.DateTimePickerEndTime = New System.Windows.Forms.DateTimePicker()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.RadioButtonDateRange = New System.Windows.Forms.RadioButton()
        Me.DateTimePickerStartDate = New System.Windows.Forms.DateTimePicker()
        Me.RadioButtonNumberRange = New System.Windows.Forms.RadioButton()
        Me.DateTimePickerStartTime = New System.Windows.Forms.DateTimePicker()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.RadioButtonAllRecords = New System.Windows.Forms.RadioButton()
        Me.DateTimePickerEndDate = New System.Windows.Forms.DateTimePicker()
        Me.ButtonStartDownload = New System.Windows.Forms.Button()
        Me.ErrorProvider1 = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.GroupBox2.SuspendLayout()
        CType(Me.NumericUpDownEndRecord, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownStartRecord, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonClose
        '
        Me.ButtonClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonClose.Location = New System.Drawing.Point(493, 180)
        Me.ButtonClose.Name = "ButtonClose"
        Me.ButtonClose.Size = New System.Drawing.Size(75, 45)
        Me.ButtonClose.TabIndex = 2
        Me.ButtonClose.Text = "Close"
        Me.ButtonClose.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.NumericUpDownEndRecord)
        Me.GroupBox2.Controls.Add(Me.NumericUpDownStartRecord)
        Me.GroupBox2.Controls.Add(Me.DateTimePickerEndTime)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.RadioButtonDateRange)
        Me.GroupBox2.Controls.Add(Me.DateTimePickerStartDate)
        Me.GroupBox2.Controls.Add(Me.RadioButtonNumberRange)
        Me.GroupBox2.Controls.Add(Me.DateTimePickerStartTime)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.RadioButtonAllRecords)
        Me.GroupBox2.Controls.Add(Me.DateTimePickerEndDate)
        Me.GroupBox2.Location = New System.Drawing.Point(67, 41)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(383, 251)
        Me.GroupBox2.TabIndex = 0
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Download Records"
        '
        'NumericUpDownEndRecord
        '
        Me.NumericUpDownEndRecord.Location = New System.Drawing.Point(246, 153)
        Me.NumericUpDownEndRecord.Maximum = New Decimal(New Integer() {40000, 0, 0, 0})
        Me.NumericUpDownEndRecord.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownEndRecord.Name = "NumericUpDownEndRecord"
        Me.NumericUpDownEndRecord.Size = New System.Drawing.Size(108, 20)
        Me.NumericUpDownEndRecord.TabIndex = 7
        Me.NumericUpDownEndRecord.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'NumericUpDownStartRecord
        '
        Me.NumericUpDownStartRecord.Location = New System.Drawing.Point(86, 153)
        Me.NumericUpDownStartRecord.Maximum = New Decimal(New Integer() {40000, 0, 0, 0})
        Me.NumericUpDownStartRecord.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownStartRecord.Name = "NumericUpDownStartRecord"
        Me.NumericUpDownStartRecord.Size = New System.Drawing.Size(108, 20)
        Me.NumericUpDownStartRecord.TabIndex = 6
        Me.NumericUpDownStartRecord.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'DateTimePickerEndTime
        '
        Me.DateTimePickerEndTime.CustomFormat = "  HH:mm:ss"
        Me.DateTimePickerEndTime.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerEndTime.Location = New System.Drawing.Point(246, 87)
        Me.DateTimePickerEndTime.Name = "DateTimePickerEndTime"
        Me.DateTimePickerEndTime.ShowUpDown = True
        Me.DateTimePickerEndTime.Size = New System.Drawing.Size(108, 20)
        Me.DateTimePickerEndTime.TabIndex = 4
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(214, 155)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(26, 13)
        Me.Label9.TabIndex = 3
        Me.Label9.Text = "End"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(214, 65)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(26, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "End"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(51, 155)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(29, 13)
        Me.Label7.TabIndex = 3
        Me.Label7.Text = "Start"
        '
        'RadioButtonDateRange
        '
        Me.RadioButtonDateRange.AutoSize = True
        Me.RadioButtonDateRange.Checked = True
        Me.RadioButtonDateRange.Location = New System.Drawing.Point(31, 34)
        Me.RadioButtonDateRange.Name = "RadioButtonDateRange"
        Me.RadioButtonDateRange.Size = New System.Drawing.Size(121, 17)
        Me.RadioButtonDateRange.TabIndex = 0
        Me.RadioButtonDateRange.TabStop = True
        Me.RadioButtonDateRange.Text = "Record Date Range"
        Me.RadioButtonDateRange.UseVisualStyleBackColor = True
        '
        'DateTimePickerStartDate
        '
        Me.DateTimePickerStartDate.CustomFormat = "  MM/dd/yyyy"
        Me.DateTimePickerStartDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerStartDate.Location = New System.Drawing.Point(86, 61)
        Me.DateTimePickerStartDate.Name = "DateTimePickerStartDate"
        Me.DateTimePickerStartDate.Size = New System.Drawing.Size(108, 20)
        Me.DateTimePickerStartDate.TabIndex = 1
        '
        'RadioButtonNumberRange
        '
        Me.RadioButtonNumberRange.AutoSize = True
        Me.RadioButtonNumberRange.Location = New System.Drawing.Point(31, 126)
        Me.RadioButtonNumberRange.Name = "RadioButtonNumberRange"
        Me.RadioButtonNumberRange.Size = New System.Drawing.Size(135, 17)
        Me.RadioButtonNumberRange.TabIndex = 5
        Me.RadioButtonNumberRange.Text = "Record Number Range"
        Me.RadioButtonNumberRange.UseVisualStyleBackColor = True
        '
        'DateTimePickerStartTime
        '
        Me.DateTimePickerStartTime.Checked = False
        Me.DateTimePickerStartTime.CustomFormat = "  HH:mm:ss"
        Me.DateTimePickerStartTime.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerStartTime.Location = New System.Drawing.Point(86, 87)
        Me.DateTimePickerStartTime.Name = "DateTimePickerStartTime"
        Me.DateTimePickerStartTime.ShowUpDown = True
        Me.DateTimePickerStartTime.Size = New System.Drawing.Size(108, 20)
        Me.DateTimePickerStartTime.TabIndex = 2
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(51, 64)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(29, 13)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "Start"
        '
        'RadioButtonAllRecords
        '
        Me.RadioButtonAllRecords.AutoSize = True
        Me.RadioButtonAllRecords.Location = New System.Drawing.Point(29, 204)
        Me.RadioButtonAllRecords.Name = "RadioButtonAllRecords"
        Me.RadioButtonAllRecords.Size = New System.Drawing.Size(79, 17)
        Me.RadioButtonAllRecords.TabIndex = 8
        Me.RadioButtonAllRecords.Text = "All Records"
        Me.RadioButtonAllRecords.UseVisualStyleBackColor = True
        '
        'DateTimePickerEndDate
        '
        Me.DateTimePickerEndDate.CustomFormat = "  MM/dd/yyyy"
        Me.DateTimePickerEndDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerEndDate.Location = New System.Drawing.Point(246, 61)
        Me.DateTimePickerEndDate.Name = "DateTimePickerEndDate"
        Me.DateTimePickerEndDate.Size = New System.Drawing.Size(108, 20)
        Me.DateTimePickerEndDate.TabIndex = 3
        '
        'ButtonStartDownload
        '
        Me.ButtonStartDownload.Location = New System.Drawing.Point(493, 112)
        Me.ButtonStartDownload.Name = "ButtonStartDownload"
        Me.ButtonStartDownload.Size = New System.Drawing.Size(75, 45)
        Me.ButtonStartDownload.TabIndex = 1
        Me.ButtonStartDownload.Text = "Start Download"
        Me.ButtonStartDownload.UseVisualStyleBackColor = True
        '
        'ErrorProvider1
        '
        Me.ErrorProvider1.ContainerControl = Me
        '
        'FormDownloadData
        '
        Me.AcceptButton = Me.ButtonStartDownload
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonClose
        Me.ClientSize = New System.Drawing.Size(606, 339)
        Me.Controls.Add(Me.ButtonStartDownload)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.ButtonClose)
        Me.Name = "FormDownloadData"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Data Download"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.NumericUpDownEndRecord, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownStartRecord, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonClose As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents NumericUpDownEndRecord As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDownStartRecord As System.Windows.Forms.NumericUpDown
    Friend WithEvents DateTimePickerEndTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents RadioButtonDateRange As System.Windows.Forms.RadioButton
    Friend WithEvents DateTimePickerStartDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents RadioButtonNumberRange As System.Windows.Forms.RadioButton
    Friend WithEvents DateTimePickerStartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents RadioButtonAllRecords As System.Windows.Forms.RadioButton
    Friend WithEvents DateTimePickerEndDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents ButtonStartDownload As System.Windows.Forms.Button
    Friend WithEvents ErrorProvider1 As System.Windows.Forms.ErrorProvider
End Class
