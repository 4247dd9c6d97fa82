<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormCalibration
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
        Me.ButtonExit = New System.Windows.Forms.Button()
        Me.ButtonSetTempCal = New System.Windows.Forms.Button()
        Me.NumericUpDownTempRef1 = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.CheckBoxTVOC = New System.Windows.Forms.CheckBox()
        Me.CheckBoxCO2 = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRH = New System.Windows.Forms.CheckBox()
        Me.CheckBoxTemp = New System.Windows.Forms.CheckBox()
        Me.GroupBoxTempPoints = New System.Windows.Forms.GroupBox()
        Me.RadioButtonTemp2Point = New System.Windows.Forms.RadioButton()
        Me.RadioButtonTempRestore = New System.Windows.Forms.RadioButton()
        Me.RadioButtonTemp1Point = New System.Windows.Forms.RadioButton()
        Me.GroupBoxTempP1 = New System.Windows.Forms.GroupBox()
        Me.NumericUpDownTempMeas1 = New System.Windows.Forms.NumericUpDown()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBoxTempP2 = New System.Windows.Forms.GroupBox()
        Me.NumericUpDownTempMeas2 = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDownTempRef2 = New System.Windows.Forms.NumericUpDown()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.GroupBoxTemp = New System.Windows.Forms.GroupBox()
        Me.GroupBoxTempUnits = New System.Windows.Forms.GroupBox()
        Me.RadioButtonF = New System.Windows.Forms.RadioButton()
        Me.RadioButtonC = New System.Windows.Forms.RadioButton()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.GroupBoxRH = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBoxRHPoints = New System.Windows.Forms.GroupBox()
        Me.RadioButtonRH2Point = New System.Windows.Forms.RadioButton()
        Me.RadioButtonRHRestore = New System.Windows.Forms.RadioButton()
        Me.RadioButtonRH1Point = New System.Windows.Forms.RadioButton()
        Me.GroupBoxRHP2 = New System.Windows.Forms.GroupBox()
        Me.NumericUpDownRHMeas2 = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDownRHRef2 = New System.Windows.Forms.NumericUpDown()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.GroupBoxRHP1 = New System.Windows.Forms.GroupBox()
        Me.NumericUpDownRHMeas1 = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDownRHRef1 = New System.Windows.Forms.NumericUpDown()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.ButtonSetRHCal = New System.Windows.Forms.Button()
        Me.GroupBoxCO2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBoxCO2Points = New System.Windows.Forms.GroupBox()
        Me.RadioButtonCO22Point = New System.Windows.Forms.RadioButton()
        Me.RadioButtonCO2Restore = New System.Windows.Forms.RadioButton()
        Me.RadioButtonCO21Point = New System.Windows.Forms.RadioButton()
        Me.GroupBoxCO2P2 = New System.Windows.Forms.GroupBox()
        Me.NumericUpDownCO2Meas2 = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDownCO2Ref2 = New System.Windows.Forms.NumericUpDown()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.GroupBoxCO2P1 = New System.Windows.Forms.GroupBox()
        Me.NumericUpDownCO2Meas1 = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDownCO2Ref1 = New System.Windows.Forms.NumericUpDown()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.ButtonSetCO2Cal = New System.Windows.Forms.Button()
        Me.GroupBoxTvoc = New System.Windows.Forms.GroupBox()
        Me.GroupBoxTvocUnits = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.RadioButtonTvoc2Point = New System.Windows.Forms.RadioButton()
        Me.RadioButtonTvocRestore = New System.Windows.Forms.RadioButton()
        Me.RadioButtonTvoc1Point = New System.Windows.Forms.RadioButton()
        Me.GroupBoxTvocP1 = New System.Windows.Forms.GroupBox()
        Me.NumericUpDownVOCMeas1 = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDownVOCRef1 = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.ButtonSetTvocCal = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.TimerCheckUSBConnect = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTipSensorCal = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.NumericUpDownTempRef1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBoxTempPoints.SuspendLayout()
        Me.GroupBoxTempP1.SuspendLayout()
        CType(Me.NumericUpDownTempMeas1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxTempP2.SuspendLayout()
        CType(Me.NumericUpDownTempMeas2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownTempRef2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxTemp.SuspendLayout()
        Me.GroupBoxTempUnits.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.GroupBoxRH.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBoxRHPoints.SuspendLayout()
        Me.GroupBoxRHP2.SuspendLayout()
        CType(Me.NumericUpDownRHMeas2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownRHRef2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxRHP1.SuspendLayout()
        CType(Me.NumericUpDownRHMeas1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownRHRef1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxCO2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBoxCO2Points.SuspendLayout()
        Me.GroupBoxCO2P2.SuspendLayout()
        CType(Me.NumericUpDownCO2Meas2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownCO2Ref2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxCO2P1.SuspendLayout()
        CType(Me.NumericUpDownCO2Meas1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownCO2Ref1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxTvoc.SuspendLayout()
        Me.GroupBoxTvocUnits.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBoxTvocP1.SuspendLayout()
        CType(Me.NumericUpDownVOCMeas1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownVOCRef1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonExit
        '
        Me.ButtonExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonExit.Location = New System.Drawing.Point(45, 507)
        Me.ButtonExit.Name = "ButtonExit"
        Me.ButtonExit.Size = New System.Drawing.Size(114, 33)
        Me.ButtonExit.TabIndex = 0
        Me.ButtonExit.Text = "Exit"
        Me.ToolTipSensorCal.SetToolTip(Me.ButtonExit, "Exit this calibration session.")
        Me.ButtonExit.UseVisualStyleBackColor = True
        '
        'ButtonSetTempCal
        '
        Me.ButtonSetTempCal.AutoSize = True
        Me.ButtonSetTempCal.Location = New System.Drawing.Point(77, 520)
        Me.ButtonSetTempCal.Name = "ButtonSetTempCal"
        Me.ButtonSetTempCal.Size = New System.Drawing.Size(134, 30)
        Me.ButtonSetTempCal.TabIndex = 2
        Me.ButtonSetTempCal.Text = "Save Calibration"
        Me.ToolTipSensorCal.SetToolTip(Me.ButtonSetTempCal, "Save new calibration values to the connected instrument")
        Me.ButtonSetTempCal.UseVisualStyleBackColor = True
        Me.ButtonSetTempCal.Visible = False
        '
        'NumericUpDownTempRef1
        '
        Me.NumericUpDownTempRef1.DecimalPlaces = 1
        Me.NumericUpDownTempRef1.Location = New System.Drawing.Point(128, 24)
        Me.NumericUpDownTempRef1.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownTempRef1.Name = "NumericUpDownTempRef1"
        Me.NumericUpDownTempRef1.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownTempRef1.TabIndex = 0
        Me.NumericUpDownTempRef1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CheckBoxTVOC)
        Me.GroupBox1.Controls.Add(Me.CheckBoxCO2)
        Me.GroupBox1.Controls.Add(Me.CheckBoxRH)
        Me.GroupBox1.Controls.Add(Me.CheckBoxTemp)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(12, 26)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(168, 152)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Sensors to Calibrate"
        '
        'CheckBoxTVOC
        '
        Me.CheckBoxTVOC.AutoSize = True
        Me.CheckBoxTVOC.Location = New System.Drawing.Point(24, 118)
        Me.CheckBoxTVOC.Name = "CheckBoxTVOC"
        Me.CheckBoxTVOC.Size = New System.Drawing.Size(71, 24)
        Me.CheckBoxTVOC.TabIndex = 3
        Me.CheckBoxTVOC.Text = "TVOC"
        Me.CheckBoxTVOC.UseVisualStyleBackColor = True
        Me.CheckBoxTVOC.Visible = False
        '
        'CheckBoxCO2
        '
        Me.CheckBoxCO2.AutoSize = True
        Me.CheckBoxCO2.Location = New System.Drawing.Point(24, 88)
        Me.CheckBoxCO2.Name = "CheckBoxCO2"
        Me.CheckBoxCO2.Size = New System.Drawing.Size(60, 24)
        Me.CheckBoxCO2.TabIndex = 2
        Me.CheckBoxCO2.Text = "CO2"
        Me.CheckBoxCO2.UseVisualStyleBackColor = True
        Me.CheckBoxCO2.Visible = False
        '
        'CheckBoxRH
        '
        Me.CheckBoxRH.AutoSize = True
        Me.CheckBoxRH.Location = New System.Drawing.Point(24, 58)
        Me.CheckBoxRH.Name = "CheckBoxRH"
        Me.CheckBoxRH.Size = New System.Drawing.Size(52, 24)
        Me.CheckBoxRH.TabIndex = 1
        Me.CheckBoxRH.Text = "RH"
        Me.CheckBoxRH.UseVisualStyleBackColor = True
        Me.CheckBoxRH.Visible = False
        '
        'CheckBoxTemp
        '
        Me.CheckBoxTemp.AutoSize = True
        Me.CheckBoxTemp.Location = New System.Drawing.Point(24, 28)
        Me.CheckBoxTemp.Name = "CheckBoxTemp"
        Me.CheckBoxTemp.Size = New System.Drawing.Size(119, 24)
        Me.CheckBoxTemp.TabIndex = 0
        Me.CheckBoxTemp.Text = "Temperature"
        Me.CheckBoxTemp.UseVisualStyleBackColor = True
        Me.CheckBoxTemp.Visible = False
        '
        'GroupBoxTempPoints
        '
        Me.GroupBoxTempPoints.Controls.Add(Me.RadioButtonTemp2Point)
        Me.GroupBoxTempPoints.Controls.Add(Me.RadioButtonTempRestore)
        Me.GroupBoxTempPoints.Controls.Add(Me.RadioButtonTemp1Point)
        Me.GroupBoxTempPoints.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxTempPoints.Location = New System.Drawing.Point(46, 31)
        Me.GroupBoxTempPoints.Name = "GroupBoxTempPoints"
        Me.GroupBoxTempPoints.Size = New System.Drawing.Size(175, 141)
        Me.GroupBoxTempPoints.TabIndex = 0
        Me.GroupBoxTempPoints.TabStop = False
        Me.GroupBoxTempPoints.Text = "Select"
        '
        'RadioButtonTemp2Point
        '
        Me.RadioButtonTemp2Point.AutoSize = True
        Me.RadioButtonTemp2Point.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonTemp2Point.Location = New System.Drawing.Point(26, 86)
        Me.RadioButtonTemp2Point.Name = "RadioButtonTemp2Point"
        Me.RadioButtonTemp2Point.Size = New System.Drawing.Size(96, 24)
        Me.RadioButtonTemp2Point.TabIndex = 1
        Me.RadioButtonTemp2Point.Text = "Two Point"
        Me.RadioButtonTemp2Point.UseVisualStyleBackColor = True
        '
        'RadioButtonTempRestore
        '
        Me.RadioButtonTempRestore.AutoSize = True
        Me.RadioButtonTempRestore.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonTempRestore.Location = New System.Drawing.Point(26, 26)
        Me.RadioButtonTempRestore.Name = "RadioButtonTempRestore"
        Me.RadioButtonTempRestore.Size = New System.Drawing.Size(141, 24)
        Me.RadioButtonTempRestore.TabIndex = 0
        Me.RadioButtonTempRestore.Text = "Factory Restore"
        Me.RadioButtonTempRestore.UseVisualStyleBackColor = True
        '
        'RadioButtonTemp1Point
        '
        Me.RadioButtonTemp1Point.AutoSize = True
        Me.RadioButtonTemp1Point.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonTemp1Point.Location = New System.Drawing.Point(26, 56)
        Me.RadioButtonTemp1Point.Name = "RadioButtonTemp1Point"
        Me.RadioButtonTemp1Point.Size = New System.Drawing.Size(111, 24)
        Me.RadioButtonTemp1Point.TabIndex = 0
        Me.RadioButtonTemp1Point.Text = "Single Point"
        Me.RadioButtonTemp1Point.UseVisualStyleBackColor = True
        '
        'GroupBoxTempP1
        '
        Me.GroupBoxTempP1.Controls.Add(Me.NumericUpDownTempMeas1)
        Me.GroupBoxTempP1.Controls.Add(Me.NumericUpDownTempRef1)
        Me.GroupBoxTempP1.Controls.Add(Me.Label9)
        Me.GroupBoxTempP1.Controls.Add(Me.Label1)
        Me.GroupBoxTempP1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxTempP1.Location = New System.Drawing.Point(20, 252)
        Me.GroupBoxTempP1.Name = "GroupBoxTempP1"
        Me.GroupBoxTempP1.Size = New System.Drawing.Size(220, 115)
        Me.GroupBoxTempP1.TabIndex = 1
        Me.GroupBoxTempP1.TabStop = False
        Me.GroupBoxTempP1.Text = "Point 1"
        Me.GroupBoxTempP1.Visible = False
        '
        'NumericUpDownTempMeas1
        '
        Me.NumericUpDownTempMeas1.DecimalPlaces = 1
        Me.NumericUpDownTempMeas1.Location = New System.Drawing.Point(128, 64)
        Me.NumericUpDownTempMeas1.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownTempMeas1.Name = "NumericUpDownTempMeas1"
        Me.NumericUpDownTempMeas1.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownTempMeas1.TabIndex = 1
        Me.NumericUpDownTempMeas1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(15, 66)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(107, 20)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Measurement"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(84, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Reference"
        '
        'GroupBoxTempP2
        '
        Me.GroupBoxTempP2.Controls.Add(Me.NumericUpDownTempMeas2)
        Me.GroupBoxTempP2.Controls.Add(Me.NumericUpDownTempRef2)
        Me.GroupBoxTempP2.Controls.Add(Me.Label10)
        Me.GroupBoxTempP2.Controls.Add(Me.Label11)
        Me.GroupBoxTempP2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxTempP2.Location = New System.Drawing.Point(23, 382)
        Me.GroupBoxTempP2.Name = "GroupBoxTempP2"
        Me.GroupBoxTempP2.Size = New System.Drawing.Size(220, 115)
        Me.GroupBoxTempP2.TabIndex = 2
        Me.GroupBoxTempP2.TabStop = False
        Me.GroupBoxTempP2.Text = "Point 2"
        Me.GroupBoxTempP2.Visible = False
        '
        'NumericUpDownTempMeas2
        '
        Me.NumericUpDownTempMeas2.DecimalPlaces = 1
        Me.NumericUpDownTempMeas2.Location = New System.Drawing.Point(128, 64)
        Me.NumericUpDownTempMeas2.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownTempMeas2.Name = "NumericUpDownTempMeas2"
        Me.NumericUpDownTempMeas2.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownTempMeas2.TabIndex = 1
        Me.NumericUpDownTempMeas2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'NumericUpDownTempRef2
        '
        Me.NumericUpDownTempRef2.DecimalPlaces = 1
        Me.NumericUpDownTempRef2.Location = New System.Drawing.Point(128, 24)
        Me.NumericUpDownTempRef2.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownTempRef2.Name = "NumericUpDownTempRef2"
        Me.NumericUpDownTempRef2.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownTempRef2.TabIndex = 0
        Me.NumericUpDownTempRef2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(15, 66)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(107, 20)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Measurement"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(15, 26)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(84, 20)
        Me.Label11.TabIndex = 0
        Me.Label11.Text = "Reference"
        '
        'GroupBoxTemp
        '
        Me.GroupBoxTemp.Controls.Add(Me.GroupBoxTempPoints)
        Me.GroupBoxTemp.Controls.Add(Me.GroupBoxTempP2)
        Me.GroupBoxTemp.Controls.Add(Me.GroupBoxTempP1)
        Me.GroupBoxTemp.Controls.Add(Me.GroupBoxTempUnits)
        Me.GroupBoxTemp.Controls.Add(Me.ButtonSetTempCal)
        Me.GroupBoxTemp.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxTemp.Location = New System.Drawing.Point(3, 3)
        Me.GroupBoxTemp.Name = "GroupBoxTemp"
        Me.GroupBoxTemp.Size = New System.Drawing.Size(262, 582)
        Me.GroupBoxTemp.TabIndex = 0
        Me.GroupBoxTemp.TabStop = False
        Me.GroupBoxTemp.Text = "Temperature"
        '
        'GroupBoxTempUnits
        '
        Me.GroupBoxTempUnits.Controls.Add(Me.RadioButtonF)
        Me.GroupBoxTempUnits.Controls.Add(Me.RadioButtonC)
        Me.GroupBoxTempUnits.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxTempUnits.Location = New System.Drawing.Point(46, 183)
        Me.GroupBoxTempUnits.Name = "GroupBoxTempUnits"
        Me.GroupBoxTempUnits.Size = New System.Drawing.Size(175, 57)
        Me.GroupBoxTempUnits.TabIndex = 2
        Me.GroupBoxTempUnits.TabStop = False
        Me.GroupBoxTempUnits.Text = "Units"
        Me.GroupBoxTempUnits.Visible = False
        '
        'RadioButtonF
        '
        Me.RadioButtonF.AutoSize = True
        Me.RadioButtonF.Location = New System.Drawing.Point(103, 24)
        Me.RadioButtonF.Name = "RadioButtonF"
        Me.RadioButtonF.Size = New System.Drawing.Size(42, 24)
        Me.RadioButtonF.TabIndex = 1
        Me.RadioButtonF.Text = "°F"
        Me.RadioButtonF.UseVisualStyleBackColor = True
        '
        'RadioButtonC
        '
        Me.RadioButtonC.AutoSize = True
        Me.RadioButtonC.Checked = True
        Me.RadioButtonC.Location = New System.Drawing.Point(26, 24)
        Me.RadioButtonC.Name = "RadioButtonC"
        Me.RadioButtonC.Size = New System.Drawing.Size(43, 24)
        Me.RadioButtonC.TabIndex = 0
        Me.RadioButtonC.TabStop = True
        Me.RadioButtonC.Text = "°C"
        Me.RadioButtonC.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBoxTemp)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBoxRH)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBoxCO2)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBoxTvoc)
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(200, 26)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(1085, 616)
        Me.FlowLayoutPanel1.TabIndex = 9
        '
        'GroupBoxRH
        '
        Me.GroupBoxRH.Controls.Add(Me.GroupBox2)
        Me.GroupBoxRH.Controls.Add(Me.GroupBoxRHPoints)
        Me.GroupBoxRH.Controls.Add(Me.GroupBoxRHP2)
        Me.GroupBoxRH.Controls.Add(Me.GroupBoxRHP1)
        Me.GroupBoxRH.Controls.Add(Me.ButtonSetRHCal)
        Me.GroupBoxRH.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxRH.Location = New System.Drawing.Point(271, 3)
        Me.GroupBoxRH.Name = "GroupBoxRH"
        Me.GroupBoxRH.Size = New System.Drawing.Size(262, 582)
        Me.GroupBoxRH.TabIndex = 1
        Me.GroupBoxRH.TabStop = False
        Me.GroupBoxRH.Text = "RH"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Location = New System.Drawing.Point(46, 183)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(175, 57)
        Me.GroupBox2.TabIndex = 3
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Units"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(32, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(105, 24)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "%"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBoxRHPoints
        '
        Me.GroupBoxRHPoints.Controls.Add(Me.RadioButtonRH2Point)
        Me.GroupBoxRHPoints.Controls.Add(Me.RadioButtonRHRestore)
        Me.GroupBoxRHPoints.Controls.Add(Me.RadioButtonRH1Point)
        Me.GroupBoxRHPoints.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxRHPoints.Location = New System.Drawing.Point(46, 31)
        Me.GroupBoxRHPoints.Name = "GroupBoxRHPoints"
        Me.GroupBoxRHPoints.Size = New System.Drawing.Size(175, 141)
        Me.GroupBoxRHPoints.TabIndex = 0
        Me.GroupBoxRHPoints.TabStop = False
        Me.GroupBoxRHPoints.Text = "Select"
        '
        'RadioButtonRH2Point
        '
        Me.RadioButtonRH2Point.AutoSize = True
        Me.RadioButtonRH2Point.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonRH2Point.Location = New System.Drawing.Point(26, 86)
        Me.RadioButtonRH2Point.Name = "RadioButtonRH2Point"
        Me.RadioButtonRH2Point.Size = New System.Drawing.Size(96, 24)
        Me.RadioButtonRH2Point.TabIndex = 1
        Me.RadioButtonRH2Point.Text = "Two Point"
        Me.RadioButtonRH2Point.UseVisualStyleBackColor = True
        '
        'RadioButtonRHRestore
        '
        Me.RadioButtonRHRestore.AutoSize = True
        Me.RadioButtonRHRestore.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonRHRestore.Location = New System.Drawing.Point(26, 26)
        Me.RadioButtonRHRestore.Name = "RadioButtonRHRestore"
        Me.RadioButtonRHRestore.Size = New System.Drawing.Size(141, 24)
        Me.RadioButtonRHRestore.TabIndex = 0
        Me.RadioButtonRHRestore.Text = "Factory Restore"
        Me.RadioButtonRHRestore.UseVisualStyleBackColor = True
        '
        'RadioButtonRH1Point
        '
        Me.RadioButtonRH1Point.AutoSize = True
        Me.RadioButtonRH1Point.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonRH1Point.Location = New System.Drawing.Point(26, 56)
        Me.RadioButtonRH1Point.Name = "RadioButtonRH1Point"
        Me.RadioButtonRH1Point.Size = New System.Drawing.Size(111, 24)
        Me.RadioButtonRH1Point.TabIndex = 0
        Me.RadioButtonRH1Point.Text = "Single Point"
        Me.RadioButtonRH1Point.UseVisualStyleBackColor = True
        '
        'GroupBoxRHP2
        '
        Me.GroupBoxRHP2.Controls.Add(Me.NumericUpDownRHMeas2)
        Me.GroupBoxRHP2.Controls.Add(Me.NumericUpDownRHRef2)
        Me.GroupBoxRHP2.Controls.Add(Me.Label12)
        Me.GroupBoxRHP2.Controls.Add(Me.Label13)
        Me.GroupBoxRHP2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxRHP2.Location = New System.Drawing.Point(22, 382)
        Me.GroupBoxRHP2.Name = "GroupBoxRHP2"
        Me.GroupBoxRHP2.Size = New System.Drawing.Size(220, 115)
        Me.GroupBoxRHP2.TabIndex = 2
        Me.GroupBoxRHP2.TabStop = False
        Me.GroupBoxRHP2.Text = "Point 2"
        Me.GroupBoxRHP2.Visible = False
        '
        'NumericUpDownRHMeas2
        '
        Me.NumericUpDownRHMeas2.DecimalPlaces = 1
        Me.NumericUpDownRHMeas2.Location = New System.Drawing.Point(128, 64)
        Me.NumericUpDownRHMeas2.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownRHMeas2.Name = "NumericUpDownRHMeas2"
        Me.NumericUpDownRHMeas2.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownRHMeas2.TabIndex = 1
        Me.NumericUpDownRHMeas2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'NumericUpDownRHRef2
        '
        Me.NumericUpDownRHRef2.DecimalPlaces = 1
        Me.NumericUpDownRHRef2.Location = New System.Drawing.Point(128, 24)
        Me.NumericUpDownRHRef2.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownRHRef2.Name = "NumericUpDownRHRef2"
        Me.NumericUpDownRHRef2.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownRHRef2.TabIndex = 0
        Me.NumericUpDownRHRef2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(15, 66)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(107, 20)
        Me.Label12.TabIndex = 0
        Me.Label12.Text = "Measurement"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(15, 26)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(84, 20)
        Me.Label13.TabIndex = 0
        Me.Label13.Text = "Reference"
        '
        'GroupBoxRHP1
        '
        Me.GroupBoxRHP1.Controls.Add(Me.NumericUpDownRHMeas1)
        Me.GroupBoxRHP1.Controls.Add(Me.NumericUpDownRHRef1)
        Me.GroupBoxRHP1.Controls.Add(Me.Label14)
        Me.GroupBoxRHP1.Controls.Add(Me.Label15)
        Me.GroupBoxRHP1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxRHP1.Location = New System.Drawing.Point(19, 252)
        Me.GroupBoxRHP1.Name = "GroupBoxRHP1"
        Me.GroupBoxRHP1.Size = New System.Drawing.Size(220, 115)
        Me.GroupBoxRHP1.TabIndex = 1
        Me.GroupBoxRHP1.TabStop = False
        Me.GroupBoxRHP1.Text = "Point 1"
        Me.GroupBoxRHP1.Visible = False
        '
        'NumericUpDownRHMeas1
        '
        Me.NumericUpDownRHMeas1.DecimalPlaces = 1
        Me.NumericUpDownRHMeas1.Location = New System.Drawing.Point(128, 64)
        Me.NumericUpDownRHMeas1.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownRHMeas1.Name = "NumericUpDownRHMeas1"
        Me.NumericUpDownRHMeas1.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownRHMeas1.TabIndex = 1
        Me.NumericUpDownRHMeas1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'NumericUpDownRHRef1
        '
        Me.NumericUpDownRHRef1.DecimalPlaces = 1
        Me.NumericUpDownRHRef1.Location = New System.Drawing.Point(128, 24)
        Me.NumericUpDownRHRef1.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownRHRef1.Name = "NumericUpDownRHRef1"
        Me.NumericUpDownRHRef1.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownRHRef1.TabIndex = 0
        Me.NumericUpDownRHRef1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(15, 66)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(107, 20)
        Me.Label14.TabIndex = 0
        Me.Label14.Text = "Measurement"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(15, 26)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(84, 20)
        Me.Label15.TabIndex = 0
        Me.Label15.Text = "Reference"
        '
        'ButtonSetRHCal
        '
        Me.ButtonSetRHCal.AutoSize = True
        Me.ButtonSetRHCal.Location = New System.Drawing.Point(70, 520)
        Me.ButtonSetRHCal.Name = "ButtonSetRHCal"
        Me.ButtonSetRHCal.Size = New System.Drawing.Size(134, 30)
        Me.ButtonSetRHCal.TabIndex = 2
        Me.ButtonSetRHCal.Text = "Save Calibration"
        Me.ToolTipSensorCal.SetToolTip(Me.ButtonSetRHCal, "Save new calibration values to the connected instrument")
        Me.ButtonSetRHCal.UseVisualStyleBackColor = True
        Me.ButtonSetRHCal.Visible = False
        '
        'GroupBoxCO2
        '
        Me.GroupBoxCO2.Controls.Add(Me.GroupBox3)
        Me.GroupBoxCO2.Controls.Add(Me.GroupBoxCO2Points)
        Me.GroupBoxCO2.Controls.Add(Me.GroupBoxCO2P2)
        Me.GroupBoxCO2.Controls.Add(Me.GroupBoxCO2P1)
        Me.GroupBoxCO2.Controls.Add(Me.ButtonSetCO2Cal)
        Me.GroupBoxCO2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxCO2.Location = New System.Drawing.Point(539, 3)
        Me.GroupBoxCO2.Name = "GroupBoxCO2"
        Me.GroupBoxCO2.Size = New System.Drawing.Size(262, 582)
        Me.GroupBoxCO2.TabIndex = 2
        Me.GroupBoxCO2.TabStop = False
        Me.GroupBoxCO2.Text = "CO2"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Location = New System.Drawing.Point(46, 183)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(175, 57)
        Me.GroupBox3.TabIndex = 3
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Units"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(32, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(105, 24)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "ppm"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBoxCO2Points
        '
        Me.GroupBoxCO2Points.Controls.Add(Me.RadioButtonCO22Point)
        Me.GroupBoxCO2Points.Controls.Add(Me.RadioButtonCO2Restore)
        Me.GroupBoxCO2Points.Controls.Add(Me.RadioButtonCO21Point)
        Me.GroupBoxCO2Points.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxCO2Points.Location = New System.Drawing.Point(46, 31)
        Me.GroupBoxCO2Points.Name = "GroupBoxCO2Points"
        Me.GroupBoxCO2Points.Size = New System.Drawing.Size(175, 141)
        Me.GroupBoxCO2Points.TabIndex = 0
        Me.GroupBoxCO2Points.TabStop = False
        Me.GroupBoxCO2Points.Text = "Select"
        '
        'RadioButtonCO22Point
        '
        Me.RadioButtonCO22Point.AutoSize = True
        Me.RadioButtonCO22Point.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonCO22Point.Location = New System.Drawing.Point(26, 86)
        Me.RadioButtonCO22Point.Name = "RadioButtonCO22Point"
        Me.RadioButtonCO22Point.Size = New System.Drawing.Size(146, 44)
        Me.RadioButtonCO22Point.TabIndex = 1
        Me.RadioButtonCO22Point.Text = "Two Point" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(Recommended)"
        Me.RadioButtonCO22Point.UseVisualStyleBackColor = True
        '
        'RadioButtonCO2Restore
        '
        Me.RadioButtonCO2Restore.AutoSize = True
        Me.RadioButtonCO2Restore.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonCO2Restore.Location = New System.Drawing.Point(26, 26)
        Me.RadioButtonCO2Restore.Name = "RadioButtonCO2Restore"
        Me.RadioButtonCO2Restore.Size = New System.Drawing.Size(141, 24)
        Me.RadioButtonCO2Restore.TabIndex = 0
        Me.RadioButtonCO2Restore.Text = "Factory Restore"
        Me.RadioButtonCO2Restore.UseVisualStyleBackColor = True
        '
        'RadioButtonCO21Point
        '
        Me.RadioButtonCO21Point.AutoSize = True
        Me.RadioButtonCO21Point.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonCO21Point.Location = New System.Drawing.Point(26, 56)
        Me.RadioButtonCO21Point.Name = "RadioButtonCO21Point"
        Me.RadioButtonCO21Point.Size = New System.Drawing.Size(111, 24)
        Me.RadioButtonCO21Point.TabIndex = 0
        Me.RadioButtonCO21Point.Text = "Single Point"
        Me.RadioButtonCO21Point.UseVisualStyleBackColor = True
        '
        'GroupBoxCO2P2
        '
        Me.GroupBoxCO2P2.Controls.Add(Me.NumericUpDownCO2Meas2)
        Me.GroupBoxCO2P2.Controls.Add(Me.NumericUpDownCO2Ref2)
        Me.GroupBoxCO2P2.Controls.Add(Me.Label16)
        Me.GroupBoxCO2P2.Controls.Add(Me.Label17)
        Me.GroupBoxCO2P2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxCO2P2.Location = New System.Drawing.Point(26, 382)
        Me.GroupBoxCO2P2.Name = "GroupBoxCO2P2"
        Me.GroupBoxCO2P2.Size = New System.Drawing.Size(220, 115)
        Me.GroupBoxCO2P2.TabIndex = 2
        Me.GroupBoxCO2P2.TabStop = False
        Me.GroupBoxCO2P2.Text = "Point 2"
        Me.GroupBoxCO2P2.Visible = False
        '
        'NumericUpDownCO2Meas2
        '
        Me.NumericUpDownCO2Meas2.Location = New System.Drawing.Point(128, 64)
        Me.NumericUpDownCO2Meas2.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownCO2Meas2.Name = "NumericUpDownCO2Meas2"
        Me.NumericUpDownCO2Meas2.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownCO2Meas2.TabIndex = 1
        Me.NumericUpDownCO2Meas2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'NumericUpDownCO2Ref2
        '
        Me.NumericUpDownCO2Ref2.Location = New System.Drawing.Point(128, 24)
        Me.NumericUpDownCO2Ref2.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownCO2Ref2.Name = "NumericUpDownCO2Ref2"
        Me.NumericUpDownCO2Ref2.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownCO2Ref2.TabIndex = 0
        Me.NumericUpDownCO2Ref2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(15, 66)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(107, 20)
        Me.Label16.TabIndex = 0
        Me.Label16.Text = "Measurement"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(15, 26)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(84, 20)
        Me.Label17.TabIndex = 0
        Me.Label17.Text = "Reference"
        '
        'GroupBoxCO2P1
        '
        Me.GroupBoxCO2P1.Controls.Add(Me.NumericUpDownCO2Meas1)
        Me.GroupBoxCO2P1.Controls.Add(Me.NumericUpDownCO2Ref1)
        Me.GroupBoxCO2P1.Controls.Add(Me.Label18)
        Me.GroupBoxCO2P1.Controls.Add(Me.Label19)
        Me.GroupBoxCO2P1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxCO2P1.Location = New System.Drawing.Point(23, 252)
        Me.GroupBoxCO2P1.Name = "GroupBoxCO2P1"
        Me.GroupBoxCO2P1.Size = New System.Drawing.Size(220, 115)
        Me.GroupBoxCO2P1.TabIndex = 1
        Me.GroupBoxCO2P1.TabStop = False
        Me.GroupBoxCO2P1.Text = "Point 1"
        Me.GroupBoxCO2P1.Visible = False
        '
        'NumericUpDownCO2Meas1
        '
        Me.NumericUpDownCO2Meas1.Location = New System.Drawing.Point(128, 64)
        Me.NumericUpDownCO2Meas1.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownCO2Meas1.Name = "NumericUpDownCO2Meas1"
        Me.NumericUpDownCO2Meas1.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownCO2Meas1.TabIndex = 1
        Me.NumericUpDownCO2Meas1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'NumericUpDownCO2Ref1
        '
        Me.NumericUpDownCO2Ref1.Location = New System.Drawing.Point(128, 24)
        Me.NumericUpDownCO2Ref1.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownCO2Ref1.Name = "NumericUpDownCO2Ref1"
        Me.NumericUpDownCO2Ref1.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownCO2Ref1.TabIndex = 0
        Me.NumericUpDownCO2Ref1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(15, 66)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(107, 20)
        Me.Label18.TabIndex = 0
        Me.Label18.Text = "Measurement"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(15, 26)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(84, 20)
        Me.Label19.TabIndex = 0
        Me.Label19.Text = "Reference"
        '
        'ButtonSetCO2Cal
        '
        Me.ButtonSetCO2Cal.AutoSize = True
        Me.ButtonSetCO2Cal.Location = New System.Drawing.Point(71, 520)
        Me.ButtonSetCO2Cal.Name = "ButtonSetCO2Cal"
        Me.ButtonSetCO2Cal.Size = New System.Drawing.Size(134, 30)
        Me.ButtonSetCO2Cal.TabIndex = 2
        Me.ButtonSetCO2Cal.Text = "Save Calibration"
        Me.ToolTipSensorCal.SetToolTip(Me.ButtonSetCO2Cal, "Save new calibration values to the connected instrument")
        Me.ButtonSetCO2Cal.UseVisualStyleBackColor = True
        Me.ButtonSetCO2Cal.Visible = False
        '
        'GroupBoxTvoc
        '
        Me.GroupBoxTvoc.Controls.Add(Me.GroupBoxTvocUnits)
        Me.GroupBoxTvoc.Controls.Add(Me.GroupBox6)
        Me.GroupBoxTvoc.Controls.Add(Me.GroupBoxTvocP1)
        Me.GroupBoxTvoc.Controls.Add(Me.ButtonSetTvocCal)
        Me.GroupBoxTvoc.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxTvoc.Location = New System.Drawing.Point(807, 3)
        Me.GroupBoxTvoc.Name = "GroupBoxTvoc"
        Me.GroupBoxTvoc.Size = New System.Drawing.Size(262, 582)
        Me.GroupBoxTvoc.TabIndex = 3
        Me.GroupBoxTvoc.TabStop = False
        Me.GroupBoxTvoc.Text = "TVOC"
        '
        'GroupBoxTvocUnits
        '
        Me.GroupBoxTvocUnits.Controls.Add(Me.Label4)
        Me.GroupBoxTvocUnits.Location = New System.Drawing.Point(46, 183)
        Me.GroupBoxTvocUnits.Name = "GroupBoxTvocUnits"
        Me.GroupBoxTvocUnits.Size = New System.Drawing.Size(175, 57)
        Me.GroupBoxTvocUnits.TabIndex = 3
        Me.GroupBoxTvocUnits.TabStop = False
        Me.GroupBoxTvocUnits.Text = "Units"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(32, 24)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(105, 24)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "ppb"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.RadioButtonTvoc2Point)
        Me.GroupBox6.Controls.Add(Me.RadioButtonTvocRestore)
        Me.GroupBox6.Controls.Add(Me.RadioButtonTvoc1Point)
        Me.GroupBox6.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox6.Location = New System.Drawing.Point(46, 31)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(175, 141)
        Me.GroupBox6.TabIndex = 0
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Select"
        '
        'RadioButtonTvoc2Point
        '
        Me.RadioButtonTvoc2Point.AutoSize = True
        Me.RadioButtonTvoc2Point.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonTvoc2Point.Location = New System.Drawing.Point(26, 86)
        Me.RadioButtonTvoc2Point.Name = "RadioButtonTvoc2Point"
        Me.RadioButtonTvoc2Point.Size = New System.Drawing.Size(146, 44)
        Me.RadioButtonTvoc2Point.TabIndex = 1
        Me.RadioButtonTvoc2Point.Text = "Two Point" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(Recommended)"
        Me.RadioButtonTvoc2Point.UseVisualStyleBackColor = True
        '
        'RadioButtonTvocRestore
        '
        Me.RadioButtonTvocRestore.AutoSize = True
        Me.RadioButtonTvocRestore.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonTvocRestore.Location = New System.Drawing.Point(26, 26)
        Me.RadioButtonTvocRestore.Name = "RadioButtonTvocRestore"
        Me.RadioButtonTvocRestore.Size = New System.Drawing.Size(141, 24)
        Me.RadioButtonTvocRestore.TabIndex = 0
        Me.RadioButtonTvocRestore.Text = "Factory Restore"
        Me.RadioButtonTvocRestore.UseVisualStyleBackColor = True
        '
        'RadioButtonTvoc1Point
        '
        Me.RadioButtonTvoc1Point.AutoSize = True
        Me.RadioButtonTvoc1Point.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonTvoc1Point.Location = New System.Drawing.Point(26, 56)
        Me.RadioButtonTvoc1Point.Name = "RadioButtonTvoc1Point"
        Me.RadioButtonTvoc1Point.Size = New System.Drawing.Size(111, 24)
        Me.RadioButtonTvoc1Point.TabIndex = 0
        Me.RadioButtonTvoc1Point.Text = "Single Point"
        Me.RadioButtonTvoc1Point.UseVisualStyleBackColor = True
        '
        'GroupBoxTvocP1
        '
        Me.GroupBoxTvocP1.Controls.Add(Me.NumericUpDownVOCMeas1)
        Me.GroupBoxTvocP1.Controls.Add(Me.NumericUpDownVOCRef1)
        Me.GroupBoxTvocP1.Controls.Add(Me.Label7)
        Me.GroupBoxTvocP1.Controls.Add(Me.Label8)
        Me.GroupBoxTvocP1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxTvocP1.Location = New System.Drawing.Point(23, 252)
        Me.GroupBoxTvocP1.Name = "GroupBoxTvocP1"
        Me.GroupBoxTvocP1.Size = New System.Drawing.Size(220, 115)
        Me.GroupBoxTvocP1.TabIndex = 1
        Me.GroupBoxTvocP1.TabStop = False
        Me.GroupBoxTvocP1.Text = "Point 1"
        Me.GroupBoxTvocP1.Visible = False
        '
        'NumericUpDownVOCMeas1
        '
        Me.NumericUpDownVOCMeas1.Location = New System.Drawing.Point(128, 64)
        Me.NumericUpDownVOCMeas1.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownVOCMeas1.Name = "NumericUpDownVOCMeas1"
        Me.NumericUpDownVOCMeas1.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownVOCMeas1.TabIndex = 1
        Me.NumericUpDownVOCMeas1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'NumericUpDownVOCRef1
        '
        Me.NumericUpDownVOCRef1.Location = New System.Drawing.Point(128, 24)
        Me.NumericUpDownVOCRef1.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownVOCRef1.Name = "NumericUpDownVOCRef1"
        Me.NumericUpDownVOCRef1.Size = New System.Drawing.Size(73, 26)
        Me.NumericUpDownVOCRef1.TabIndex = 0
        Me.NumericUpDownVOCRef1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(15, 66)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(107, 20)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Measurement"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(15, 26)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(84, 20)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = "Reference"
        '
        'ButtonSetTvocCal
        '
        Me.ButtonSetTvocCal.AutoSize = True
        Me.ButtonSetTvocCal.Location = New System.Drawing.Point(71, 520)
        Me.ButtonSetTvocCal.Name = "ButtonSetTvocCal"
        Me.ButtonSetTvocCal.Size = New System.Drawing.Size(134, 30)
        Me.ButtonSetTvocCal.TabIndex = 2
        Me.ButtonSetTvocCal.Text = "Save Calibration"
        Me.ToolTipSensorCal.SetToolTip(Me.ButtonSetTvocCal, "Save new calibration values to the connected instrument")
        Me.ButtonSetTvocCal.UseVisualStyleBackColor = True
        Me.ButtonSetTvocCal.Visible = False
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonCancel.Location = New System.Drawing.Point(45, 451)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(114, 33)
        Me.ButtonCancel.TabIndex = 10
        Me.ButtonCancel.Text = "Cancel"
        Me.ToolTipSensorCal.SetToolTip(Me.ButtonCancel, "Cancel Calibration." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "All sensor calibration values will be restored to the" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "v" &
        "alues they had before this session was started." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'TimerCheckUSBConnect
        '
        Me.TimerCheckUSBConnect.Enabled = True
        Me.TimerCheckUSBConnect.Interval = 500
        '
        'FormCalibration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1304, 661)
        Me.Controls.Add(Me.ButtonExit)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Controls.Add(Me.GroupBox1)
        Me.MinimumSize = New System.Drawing.Size(1300, 650)
        Me.Name = "FormCalibration"
        Me.ShowInTaskbar = False
        Me.Text = "Sensor Calibration"
        CType(Me.NumericUpDownTempRef1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBoxTempPoints.ResumeLayout(False)
        Me.GroupBoxTempPoints.PerformLayout()
        Me.GroupBoxTempP1.ResumeLayout(False)
        Me.GroupBoxTempP1.PerformLayout()
        CType(Me.NumericUpDownTempMeas1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxTempP2.ResumeLayout(False)
        Me.GroupBoxTempP2.PerformLayout()
        CType(Me.NumericUpDownTempMeas2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownTempRef2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxTemp.ResumeLayout(False)
        Me.GroupBoxTemp.PerformLayout()
        Me.GroupBoxTempUnits.ResumeLayout(False)
        Me.GroupBoxTempUnits.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.GroupBoxRH.ResumeLayout(False)
        Me.GroupBoxRH.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBoxRHPoints.ResumeLayout(False)
        Me.GroupBoxRHPoints.PerformLayout()
        Me.GroupBoxRHP2.ResumeLayout(False)
        Me.GroupBoxRHP2.PerformLayout()
        CType(Me.NumericUpDownRHMeas2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownRHRef2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxRHP1.ResumeLayout(False)
        Me.GroupBoxRHP1.PerformLayout()
        CType(Me.NumericUpDownRHMeas1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownRHRef1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxCO2.ResumeLayout(False)
        Me.GroupBoxCO2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBoxCO2Points.ResumeLayout(False)
        Me.GroupBoxCO2Points.PerformLayout()
        Me.GroupBoxCO2P2.ResumeLayout(False)
        Me.GroupBoxCO2P2.PerformLayout()
        CType(Me.NumericUpDownCO2Meas2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownCO2Ref2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxCO2P1.ResumeLayout(False)
        Me.GroupBoxCO2P1.PerformLayout()
        CType(Me.NumericUpDownCO2Meas1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownCO2Ref1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxTvoc.ResumeLayout(False)
        Me.GroupBoxTvoc.PerformLayout()
        Me.GroupBoxTvocUnits.ResumeLayout(False)
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.GroupBoxTvocP1.ResumeLayout(False)
        Me.GroupBoxTvocP1.PerformLayout()
        CType(Me.NumericUpDownVOCMeas1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownVOCRef1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonExit As System.Windows.Forms.Button
    Friend WithEvents NumericUpDownTempRef1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents ButtonSetTempCal As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxTempPoints As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonTemp2Point As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonTemp1Point As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxTempP1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownTempMeas1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents GroupBoxTempP2 As System.Windows.Forms.GroupBox
    Friend WithEvents NumericUpDownTempMeas2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDownTempRef2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxCO2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRH As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxTemp As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxTemp As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonF As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonC As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxTempUnits As System.Windows.Forms.GroupBox
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents GroupBoxRH As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxRHPoints As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonRH2Point As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonRH1Point As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxRHP2 As System.Windows.Forms.GroupBox
    Friend WithEvents NumericUpDownRHMeas2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDownRHRef2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents GroupBoxRHP1 As System.Windows.Forms.GroupBox
    Friend WithEvents NumericUpDownRHMeas1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDownRHRef1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents ButtonSetRHCal As System.Windows.Forms.Button
    Friend WithEvents GroupBoxCO2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxCO2Points As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonCO22Point As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonCO21Point As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxCO2P1 As System.Windows.Forms.GroupBox
    Friend WithEvents NumericUpDownCO2Meas1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDownCO2Ref1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents ButtonSetCO2Cal As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents RadioButtonTempRestore As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonRHRestore As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonCO2Restore As System.Windows.Forms.RadioButton
    Friend WithEvents CheckBoxTVOC As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxTvoc As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxTvocUnits As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonTvoc2Point As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonTvocRestore As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonTvoc1Point As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxTvocP1 As System.Windows.Forms.GroupBox
    Friend WithEvents NumericUpDownVOCMeas1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDownVOCRef1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents ButtonSetTvocCal As System.Windows.Forms.Button
    Friend WithEvents GroupBoxCO2P2 As System.Windows.Forms.GroupBox
    Friend WithEvents NumericUpDownCO2Meas2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDownCO2Ref2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents TimerCheckUSBConnect As System.Windows.Forms.Timer
    Friend WithEvents ToolTipSensorCal As System.Windows.Forms.ToolTip
End Class
