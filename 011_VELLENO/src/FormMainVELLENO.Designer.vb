<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMainVELLENO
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
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.DataGridFile = New System.Windows.Forms.DataGridView()
        Me.DataGridRecord = New System.Windows.Forms.DataGridView()
        Me.ParticleSize = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Delta = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Sum = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PM = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LabelSampleVolume = New System.Windows.Forms.Label()
        Me.LabelTime = New System.Windows.Forms.Label()
        Me.LabelDate = New System.Windows.Forms.Label()
        Me.LabelLocation = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.LabelLaserOk = New System.Windows.Forms.Label()
        Me.LabelFlowOk = New System.Windows.Forms.Label()
        Me.LabelTemp = New System.Windows.Forms.Label()
        Me.LabelRh = New System.Windows.Forms.Label()
        Me.LabelBp = New System.Windows.Forms.Label()
        Me.LabelAnnotation = New System.Windows.Forms.Label()
        Me.LabelSampleTime = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ButtonSelectColumns = New System.Windows.Forms.Button()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.LabelFilename = New System.Windows.Forms.Label()
        Me.LabelModel = New System.Windows.Forms.Label()
        Me.LabelSerialNum = New System.Windows.Forms.Label()
        Me.LabelLastCal = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.LabelRecordCount = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.LabelChannelCnt = New System.Windows.Forms.Label()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.ButtonRealTimeGraph = New System.Windows.Forms.Button()
        Me.ButtonDownloadData = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabelConnect = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.ToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.BackgroundWorkerReadFile = New System.ComponentModel.BackgroundWorker()
        Me.TimerUsbTransmit = New System.Windows.Forms.Timer(Me.components)
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenDataFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveDataFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyDataToClipboardToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportDataToExcelToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InstrumentInterfaceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DownloadDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RealTimeGraphToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SensorCalibrationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CommunicationSetupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DateTimeClockCalibrationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoteDiagnosticToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UploadFirmwareToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ViewHelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReleaseNotesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UsbDevice = New UsbLibrary.UsbHidPort(Me.components)
        CType(Me.DataGridFile, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridRecord, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'DataGridFile
        '
        Me.DataGridFile.AllowUserToAddRows = False
        Me.DataGridFile.AllowUserToDeleteRows = False
        Me.DataGridFile.AllowUserToOrderColumns = True
        Me.DataGridFile.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridFile.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridFile.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridFile.Location = New System.Drawing.Point(25, 141)
        Me.DataGridFile.Name = "DataGridFile"
        Me.DataGridFile.ReadOnly = True
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridFile.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridFile.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridFile.Size = New System.Drawing.Size(699, 546)
        Me.DataGridFile.StandardTab = True
        Me.DataGridFile.TabIndex = 3
        Me.DataGridFile.TabStop = False
        '
        'DataGridRecord
        '
        Me.DataGridRecord.AllowUserToAddRows = False
        Me.DataGridRecord.AllowUserToDeleteRows = False
        Me.DataGridRecord.AllowUserToResizeColumns = False
        Me.DataGridRecord.AllowUserToResizeRows = False
        Me.DataGridRecord.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.ColumnHeader
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridRecord.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridRecord.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridRecord.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ParticleSize, Me.Delta, Me.Sum, Me.PM})
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridRecord.DefaultCellStyle = DataGridViewCellStyle5
        Me.DataGridRecord.Location = New System.Drawing.Point(31, 252)
        Me.DataGridRecord.Name = "DataGridRecord"
        Me.DataGridRecord.ReadOnly = True
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridRecord.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.DataGridRecord.RowHeadersVisible = False
        Me.DataGridRecord.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridRecord.ShowEditingIcon = False
        Me.DataGridRecord.Size = New System.Drawing.Size(351, 168)
        Me.DataGridRecord.StandardTab = True
        Me.DataGridRecord.TabIndex = 4
        Me.DataGridRecord.TabStop = False
        '
        'ParticleSize
        '
        Me.ParticleSize.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.ParticleSize.DefaultCellStyle = DataGridViewCellStyle7
        Me.ParticleSize.HeaderText = "Channel Size"
        Me.ParticleSize.Name = "ParticleSize"
        Me.ParticleSize.ReadOnly = True
        Me.ParticleSize.Width = 75
        '
        'Delta
        '
        Me.Delta.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Delta.HeaderText = "Differential Count"
        Me.Delta.Name = "Delta"
        Me.Delta.ReadOnly = True
        '
        'Sum
        '
        Me.Sum.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Sum.HeaderText = "Cumulative Count"
        Me.Sum.Name = "Sum"
        Me.Sum.ReadOnly = True
        '
        'PM
        '
        Me.PM.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.PM.HeaderText = "PM µg/m³"
        Me.PM.Name = "PM"
        Me.PM.ReadOnly = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "cvs files (*.csv)|*.csv|All files (*.*)|*.*"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 29.8995!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 70.1005!))
        Me.TableLayoutPanel1.Controls.Add(Me.Label10, 0, 10)
        Me.TableLayoutPanel1.Controls.Add(Me.Label4, 0, 9)
        Me.TableLayoutPanel1.Controls.Add(Me.Label9, 0, 8)
        Me.TableLayoutPanel1.Controls.Add(Me.Label8, 0, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.Label7, 0, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.Label6, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.Label5, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.Label3, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Label2, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelSampleVolume, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelTime, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelDate, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelLocation, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label11, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelLaserOk, 1, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelFlowOk, 1, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelTemp, 1, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelRh, 1, 8)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelBp, 1, 9)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelAnnotation, 1, 10)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelSampleTime, 1, 3)
        Me.TableLayoutPanel1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(31, 34)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 11
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(351, 188)
        Me.TableLayoutPanel1.TabIndex = 5
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(3, 170)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(74, 16)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Annotation:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(3, 153)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(29, 16)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "BP:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(3, 136)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(31, 16)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "RH:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(3, 119)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(47, 16)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = "Temp:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(3, 102)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(39, 16)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Flow:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(3, 85)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(45, 16)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Laser:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(3, 68)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 17)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Sample Volume:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 51)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(92, 16)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Sample Time:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 34)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(42, 16)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Time:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Date:"
        '
        'LabelSampleVolume
        '
        Me.LabelSampleVolume.AutoSize = True
        Me.LabelSampleVolume.Location = New System.Drawing.Point(107, 68)
        Me.LabelSampleVolume.Name = "LabelSampleVolume"
        Me.LabelSampleVolume.Size = New System.Drawing.Size(54, 16)
        Me.LabelSampleVolume.TabIndex = 0
        Me.LabelSampleVolume.Text = "Volume"
        '
        'LabelTime
        '
        Me.LabelTime.AutoSize = True
        Me.LabelTime.Location = New System.Drawing.Point(107, 34)
        Me.LabelTime.Name = "LabelTime"
        Me.LabelTime.Size = New System.Drawing.Size(39, 16)
        Me.LabelTime.TabIndex = 0
        Me.LabelTime.Text = "Time"
        '
        'LabelDate
        '
        Me.LabelDate.AutoSize = True
        Me.LabelDate.Location = New System.Drawing.Point(107, 17)
        Me.LabelDate.Name = "LabelDate"
        Me.LabelDate.Size = New System.Drawing.Size(37, 16)
        Me.LabelDate.TabIndex = 0
        Me.LabelDate.Text = "Date"
        '
        'LabelLocation
        '
        Me.LabelLocation.AutoSize = True
        Me.LabelLocation.Location = New System.Drawing.Point(107, 0)
        Me.LabelLocation.Name = "LabelLocation"
        Me.LabelLocation.Size = New System.Drawing.Size(59, 16)
        Me.LabelLocation.TabIndex = 0
        Me.LabelLocation.Text = "Location"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(3, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(62, 16)
        Me.Label11.TabIndex = 0
        Me.Label11.Text = "Location:"
        '
        'LabelLaserOk
        '
        Me.LabelLaserOk.AutoSize = True
        Me.LabelLaserOk.Location = New System.Drawing.Point(107, 85)
        Me.LabelLaserOk.Name = "LabelLaserOk"
        Me.LabelLaserOk.Size = New System.Drawing.Size(59, 16)
        Me.LabelLaserOk.TabIndex = 0
        Me.LabelLaserOk.Text = "LaserOk"
        '
        'LabelFlowOk
        '
        Me.LabelFlowOk.AutoSize = True
        Me.LabelFlowOk.Location = New System.Drawing.Point(107, 102)
        Me.LabelFlowOk.Name = "LabelFlowOk"
        Me.LabelFlowOk.Size = New System.Drawing.Size(53, 16)
        Me.LabelFlowOk.TabIndex = 0
        Me.LabelFlowOk.Text = "FlowOk"
        '
        'LabelTemp
        '
        Me.LabelTemp.AutoSize = True
        Me.LabelTemp.Location = New System.Drawing.Point(107, 119)
        Me.LabelTemp.Name = "LabelTemp"
        Me.LabelTemp.Size = New System.Drawing.Size(44, 16)
        Me.LabelTemp.TabIndex = 0
        Me.LabelTemp.Text = "Temp"
        '
        'LabelRh
        '
        Me.LabelRh.AutoSize = True
        Me.LabelRh.Location = New System.Drawing.Point(107, 136)
        Me.LabelRh.Name = "LabelRh"
        Me.LabelRh.Size = New System.Drawing.Size(28, 16)
        Me.LabelRh.TabIndex = 0
        Me.LabelRh.Text = "RH"
        '
        'LabelBp
        '
        Me.LabelBp.AutoSize = True
        Me.LabelBp.Location = New System.Drawing.Point(107, 153)
        Me.LabelBp.Name = "LabelBp"
        Me.LabelBp.Size = New System.Drawing.Size(26, 16)
        Me.LabelBp.TabIndex = 0
        Me.LabelBp.Text = "BP"
        '
        'LabelAnnotation
        '
        Me.LabelAnnotation.AutoSize = True
        Me.LabelAnnotation.Location = New System.Drawing.Point(107, 170)
        Me.LabelAnnotation.Name = "LabelAnnotation"
        Me.LabelAnnotation.Size = New System.Drawing.Size(218, 16)
        Me.LabelAnnotation.TabIndex = 0
        Me.LabelAnnotation.Text = "123456789012345678901234567890"
        '
        'LabelSampleTime
        '
        Me.LabelSampleTime.AutoSize = True
        Me.LabelSampleTime.Location = New System.Drawing.Point(107, 51)
        Me.LabelSampleTime.Name = "LabelSampleTime"
        Me.LabelSampleTime.Size = New System.Drawing.Size(55, 16)
        Me.LabelSampleTime.TabIndex = 0
        Me.LabelSampleTime.Text = "Sample"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.ButtonSelectColumns)
        Me.GroupBox1.Controls.Add(Me.TableLayoutPanel2)
        Me.GroupBox1.Controls.Add(Me.ButtonCancel)
        Me.GroupBox1.Controls.Add(Me.DataGridFile)
        Me.GroupBox1.Controls.Add(Me.ButtonRealTimeGraph)
        Me.GroupBox1.Controls.Add(Me.ButtonDownloadData)
        Me.GroupBox1.Location = New System.Drawing.Point(34, 33)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(742, 693)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Data File Content"
        '
        'ButtonSelectColumns
        '
        Me.ButtonSelectColumns.Location = New System.Drawing.Point(42, 61)
        Me.ButtonSelectColumns.Name = "ButtonSelectColumns"
        Me.ButtonSelectColumns.Size = New System.Drawing.Size(97, 26)
        Me.ButtonSelectColumns.TabIndex = 0
        Me.ButtonSelectColumns.TabStop = False
        Me.ButtonSelectColumns.Text = "Select Columns"
        Me.ButtonSelectColumns.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 22.19828!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 77.80173!))
        Me.TableLayoutPanel2.Controls.Add(Me.Label12, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.Label13, 0, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.Label14, 0, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.Label15, 0, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.LabelFilename, 1, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.LabelModel, 1, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.LabelSerialNum, 1, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.LabelLastCal, 1, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.Label16, 0, 5)
        Me.TableLayoutPanel2.Controls.Add(Me.LabelRecordCount, 1, 5)
        Me.TableLayoutPanel2.Controls.Add(Me.Label17, 0, 4)
        Me.TableLayoutPanel2.Controls.Add(Me.LabelChannelCnt, 1, 4)
        Me.TableLayoutPanel2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(162, 19)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 6
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(464, 115)
        Me.TableLayoutPanel2.TabIndex = 4
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(3, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(67, 16)
        Me.Label12.TabIndex = 0
        Me.Label12.Text = "Filename:"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(3, 19)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(49, 16)
        Me.Label13.TabIndex = 0
        Me.Label13.Text = "Model:"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(3, 38)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(56, 16)
        Me.Label14.TabIndex = 0
        Me.Label14.Text = "Serial #:"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(3, 57)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(59, 16)
        Me.Label15.TabIndex = 0
        Me.Label15.Text = "Last Cal:"
        '
        'LabelFilename
        '
        Me.LabelFilename.AutoSize = True
        Me.LabelFilename.Location = New System.Drawing.Point(106, 0)
        Me.LabelFilename.Name = "LabelFilename"
        Me.LabelFilename.Size = New System.Drawing.Size(142, 16)
        Me.LabelFilename.TabIndex = 0
        Me.LabelFilename.Text = "14_08_21-05-44-05.csv"
        '
        'LabelModel
        '
        Me.LabelModel.AutoSize = True
        Me.LabelModel.Location = New System.Drawing.Point(106, 19)
        Me.LabelModel.Name = "LabelModel"
        Me.LabelModel.Size = New System.Drawing.Size(46, 16)
        Me.LabelModel.TabIndex = 0
        Me.LabelModel.Text = "Model"
        '
        'LabelSerialNum
        '
        Me.LabelSerialNum.AutoSize = True
        Me.LabelSerialNum.Location = New System.Drawing.Point(106, 38)
        Me.LabelSerialNum.Name = "LabelSerialNum"
        Me.LabelSerialNum.Size = New System.Drawing.Size(53, 16)
        Me.LabelSerialNum.TabIndex = 0
        Me.LabelSerialNum.Text = "Serial #"
        '
        'LabelLastCal
        '
        Me.LabelLastCal.AutoSize = True
        Me.LabelLastCal.Location = New System.Drawing.Point(106, 57)
        Me.LabelLastCal.Name = "LabelLastCal"
        Me.LabelLastCal.Size = New System.Drawing.Size(56, 16)
        Me.LabelLastCal.TabIndex = 0
        Me.LabelLastCal.Text = "Last Cal"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(3, 95)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(93, 16)
        Me.Label16.TabIndex = 0
        Me.Label16.Text = "Record Count:"
        '
        'LabelRecordCount
        '
        Me.LabelRecordCount.AutoSize = True
        Me.LabelRecordCount.Location = New System.Drawing.Point(106, 95)
        Me.LabelRecordCount.Name = "LabelRecordCount"
        Me.LabelRecordCount.Size = New System.Drawing.Size(90, 16)
        Me.LabelRecordCount.TabIndex = 0
        Me.LabelRecordCount.Text = "Record Count"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(3, 76)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(97, 16)
        Me.Label17.TabIndex = 0
        Me.Label17.Text = "Channel Count:"
        '
        'LabelChannelCnt
        '
        Me.LabelChannelCnt.AutoSize = True
        Me.LabelChannelCnt.Location = New System.Drawing.Point(106, 76)
        Me.LabelChannelCnt.Name = "LabelChannelCnt"
        Me.LabelChannelCnt.Size = New System.Drawing.Size(94, 16)
        Me.LabelChannelCnt.TabIndex = 0
        Me.LabelChannelCnt.Text = "Channel Count"
        '
        'ButtonCancel
        '
        Me.ButtonCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ButtonCancel.Location = New System.Drawing.Point(642, 51)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(70, 45)
        Me.ButtonCancel.TabIndex = 0
        Me.ButtonCancel.TabStop = False
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = False
        Me.ButtonCancel.Visible = False
        '
        'ButtonRealTimeGraph
        '
        Me.ButtonRealTimeGraph.Location = New System.Drawing.Point(42, 93)
        Me.ButtonRealTimeGraph.Name = "ButtonRealTimeGraph"
        Me.ButtonRealTimeGraph.Size = New System.Drawing.Size(97, 26)
        Me.ButtonRealTimeGraph.TabIndex = 2
        Me.ButtonRealTimeGraph.TabStop = False
        Me.ButtonRealTimeGraph.Text = "Real-Time Graph"
        Me.ButtonRealTimeGraph.UseVisualStyleBackColor = True
        '
        'ButtonDownloadData
        '
        Me.ButtonDownloadData.Location = New System.Drawing.Point(42, 29)
        Me.ButtonDownloadData.Name = "ButtonDownloadData"
        Me.ButtonDownloadData.Size = New System.Drawing.Size(97, 26)
        Me.ButtonDownloadData.TabIndex = 1
        Me.ButtonDownloadData.TabStop = False
        Me.ButtonDownloadData.Text = "Download Data"
        Me.ButtonDownloadData.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.TableLayoutPanel1)
        Me.GroupBox2.Controls.Add(Me.DataGridRecord)
        Me.GroupBox2.Location = New System.Drawing.Point(805, 33)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(411, 445)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Selected Record"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabelConnect, Me.ToolStripProgressBar, Me.ToolStripStatusLabel})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 739)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(1244, 22)
        Me.StatusStrip1.TabIndex = 9
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabelConnect
        '
        Me.ToolStripStatusLabelConnect.BackColor = System.Drawing.Color.Red
        Me.ToolStripStatusLabelConnect.ForeColor = System.Drawing.Color.White
        Me.ToolStripStatusLabelConnect.Name = "ToolStripStatusLabelConnect"
        Me.ToolStripStatusLabelConnect.Size = New System.Drawing.Size(88, 17)
        Me.ToolStripStatusLabelConnect.Text = "No Connection"
        '
        'ToolStripProgressBar
        '
        Me.ToolStripProgressBar.Name = "ToolStripProgressBar"
        Me.ToolStripProgressBar.Size = New System.Drawing.Size(150, 16)
        Me.ToolStripProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ToolStripProgressBar.Visible = False
        '
        'ToolStripStatusLabel
        '
        Me.ToolStripStatusLabel.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStripStatusLabel.Name = "ToolStripStatusLabel"
        Me.ToolStripStatusLabel.Size = New System.Drawing.Size(148, 17)
        Me.ToolStripStatusLabel.Text = "ToolStripStatusLabel"
        Me.ToolStripStatusLabel.Visible = False
        '
        'BackgroundWorkerReadFile
        '
        Me.BackgroundWorkerReadFile.WorkerReportsProgress = True
        Me.BackgroundWorkerReadFile.WorkerSupportsCancellation = True
        '
        'TimerUsbTransmit
        '
        Me.TimerUsbTransmit.Enabled = True
        Me.TimerUsbTransmit.Interval = 10
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.EditToolStripMenuItem, Me.InstrumentInterfaceToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1244, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenDataFileToolStripMenuItem, Me.SaveDataFileToolStripMenuItem, Me.SettingsToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'OpenDataFileToolStripMenuItem
        '
        Me.OpenDataFileToolStripMenuItem.Name = "OpenDataFileToolStripMenuItem"
        Me.OpenDataFileToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.OpenDataFileToolStripMenuItem.Text = "Open Data File..."
        '
        'SaveDataFileToolStripMenuItem
        '
        Me.SaveDataFileToolStripMenuItem.Name = "SaveDataFileToolStripMenuItem"
        Me.SaveDataFileToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.SaveDataFileToolStripMenuItem.Text = "Save Data File..."
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.SettingsToolStripMenuItem.Text = "Settings..."
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyDataToClipboardToolStripMenuItem, Me.ExportDataToExcelToolStripMenuItem})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Size = New System.Drawing.Size(39, 20)
        Me.EditToolStripMenuItem.Text = "Edit"
        '
        'CopyDataToClipboardToolStripMenuItem
        '
        Me.CopyDataToClipboardToolStripMenuItem.Name = "CopyDataToClipboardToolStripMenuItem"
        Me.CopyDataToClipboardToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.CopyDataToClipboardToolStripMenuItem.Text = "Copy Data to Clipboard"
        '
        'ExportDataToExcelToolStripMenuItem
        '
        Me.ExportDataToExcelToolStripMenuItem.Name = "ExportDataToExcelToolStripMenuItem"
        Me.ExportDataToExcelToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.ExportDataToExcelToolStripMenuItem.Text = "Export Data to Excel"
        '
        'InstrumentInterfaceToolStripMenuItem
        '
        Me.InstrumentInterfaceToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DownloadDataToolStripMenuItem, Me.RealTimeGraphToolStripMenuItem, Me.SensorCalibrationToolStripMenuItem, Me.CommunicationSetupToolStripMenuItem, Me.DateTimeClockCalibrationToolStripMenuItem, Me.RemoteDiagnosticToolStripMenuItem, Me.UploadFirmwareToolStripMenuItem})
        Me.InstrumentInterfaceToolStripMenuItem.Name = "InstrumentInterfaceToolStripMenuItem"
        Me.InstrumentInterfaceToolStripMenuItem.Size = New System.Drawing.Size(77, 20)
        Me.InstrumentInterfaceToolStripMenuItem.Text = "Instrument"
        '
        'DownloadDataToolStripMenuItem
        '
        Me.DownloadDataToolStripMenuItem.Name = "DownloadDataToolStripMenuItem"
        Me.DownloadDataToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.DownloadDataToolStripMenuItem.Text = "Download Data"
        '
        'RealTimeGraphToolStripMenuItem
        '
        Me.RealTimeGraphToolStripMenuItem.Name = "RealTimeGraphToolStripMenuItem"
        Me.RealTimeGraphToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.RealTimeGraphToolStripMenuItem.Text = "Real-Time Graph"
        '
        'SensorCalibrationToolStripMenuItem
        '
        Me.SensorCalibrationToolStripMenuItem.Name = "SensorCalibrationToolStripMenuItem"
        Me.SensorCalibrationToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.SensorCalibrationToolStripMenuItem.Text = "Sensor Calibration"
        '
        'CommunicationSetupToolStripMenuItem
        '
        Me.CommunicationSetupToolStripMenuItem.Name = "CommunicationSetupToolStripMenuItem"
        Me.CommunicationSetupToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.CommunicationSetupToolStripMenuItem.Text = "Communication Setup"
        '
        'DateTimeClockCalibrationToolStripMenuItem
        '
        Me.DateTimeClockCalibrationToolStripMenuItem.Name = "DateTimeClockCalibrationToolStripMenuItem"
        Me.DateTimeClockCalibrationToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.DateTimeClockCalibrationToolStripMenuItem.Text = "Date/Time clock calibration"
        '
        'RemoteDiagnosticToolStripMenuItem
        '
        Me.RemoteDiagnosticToolStripMenuItem.Name = "RemoteDiagnosticToolStripMenuItem"
        Me.RemoteDiagnosticToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.RemoteDiagnosticToolStripMenuItem.Text = "Remote Diagnostic"
        '
        'UploadFirmwareToolStripMenuItem
        '
        Me.UploadFirmwareToolStripMenuItem.Name = "UploadFirmwareToolStripMenuItem"
        Me.UploadFirmwareToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.UploadFirmwareToolStripMenuItem.Text = "Upload Firmware"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ViewHelpToolStripMenuItem, Me.ReleaseNotesToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'ViewHelpToolStripMenuItem
        '
        Me.ViewHelpToolStripMenuItem.Name = "ViewHelpToolStripMenuItem"
        Me.ViewHelpToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.ViewHelpToolStripMenuItem.Text = "View Help"
        Me.ViewHelpToolStripMenuItem.Visible = False
        '
        'ReleaseNotesToolStripMenuItem
        '
        Me.ReleaseNotesToolStripMenuItem.Name = "ReleaseNotesToolStripMenuItem"
        Me.ReleaseNotesToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.ReleaseNotesToolStripMenuItem.Text = "Release Notes"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'UsbDevice
        '
        Me.UsbDevice.ProductId = 62877
        Me.UsbDevice.VendorId = 1240
        '
        'FormMainVELLENO
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1244, 761)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MinimumSize = New System.Drawing.Size(1135, 632)
        Me.Name = "FormMainVELLENO"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VELLENO"
        CType(Me.DataGridFile, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridRecord, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DataGridFile As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridRecord As System.Windows.Forms.DataGridView
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents LabelDate As System.Windows.Forms.Label
    Friend WithEvents LabelTime As System.Windows.Forms.Label
    Friend WithEvents LabelSampleTime As System.Windows.Forms.Label
    Friend WithEvents LabelSampleVolume As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents LabelLocation As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents LabelLaserOk As System.Windows.Forms.Label
    Friend WithEvents LabelFlowOk As System.Windows.Forms.Label
    Friend WithEvents LabelTemp As System.Windows.Forms.Label
    Friend WithEvents LabelRh As System.Windows.Forms.Label
    Friend WithEvents LabelBp As System.Windows.Forms.Label
    Friend WithEvents LabelAnnotation As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents LabelFilename As System.Windows.Forms.Label
    Friend WithEvents LabelModel As System.Windows.Forms.Label
    Friend WithEvents LabelSerialNum As System.Windows.Forms.Label
    Friend WithEvents LabelLastCal As System.Windows.Forms.Label
    Friend WithEvents LabelRecordCount As System.Windows.Forms.Label
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabelConnect As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents BackgroundWorkerReadFile As System.ComponentModel.BackgroundWorker
    Friend WithEvents ToolStripProgressBar As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents TimerUsbTransmit As System.Windows.Forms.Timer
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents LabelChannelCnt As System.Windows.Forms.Label
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents ToolStripStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ButtonSelectColumns As System.Windows.Forms.Button
    Friend WithEvents ParticleSize As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Delta As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Sum As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PM As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenDataFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveDataFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewHelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReleaseNotesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InstrumentInterfaceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DownloadDataToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RealTimeGraphToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemoteDiagnosticToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SensorCalibrationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UploadFirmwareToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyDataToClipboardToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportDataToExcelToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ButtonRealTimeGraph As System.Windows.Forms.Button
    Friend WithEvents ButtonDownloadData As System.Windows.Forms.Button
    Friend WithEvents UsbDevice As UsbLibrary.UsbHidPort
    Friend WithEvents CommunicationSetupToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DateTimeClockCalibrationToolStripMenuItem As ToolStripMenuItem
End Class
