Imports ClassLibrary

''' <summary>
''' Edits a real-time graph setup: titles, axes, units, link (USB or Modbus TCP address and port),
''' sample and hold times and the traces. OK writes the edits into the setup it was given and keeps
''' them as the default for new graphs.
''' </summary>
Public Class FormRTChartSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The caller's setup. It is written only by Copy on OK, so closing through Cancel never
    ''' reaches it.
    ''' </summary>
    Private setup As ChartSetup
    ''' <summary>
    ''' Working copy built by the ChartSetup constructor from cs. The controls are loaded from it,
    ''' and the OK handler writes them back into it before copying.
    ''' </summary>
    Private edit As ChartSetup

    Friend WithEvents TextBoxTitle As New TextBox
    Friend WithEvents TextBoxLeftAxis As New TextBox
    Friend WithEvents CheckBoxLeftLog As New CheckBox
    Friend WithEvents TextBoxRightAxis As New TextBox
    Friend WithEvents ComboBoxCntUnits As New ComboBox
    Friend WithEvents ComboBoxTempUnits As New ComboBox
    Friend WithEvents NumericUpDownSampleTime As New NumericUpDown
    Friend WithEvents NumericUpDownHoldTime As New NumericUpDown
    Friend WithEvents NumericUpDownXRange As New NumericUpDown
    Friend WithEvents RadioButtonUSB As New RadioButton
    Friend WithEvents RadioButtonTCP As New RadioButton
    Friend WithEvents TextBoxIPAddress As New TextBox
    Friend WithEvents NumericUpDownIPPort As New NumericUpDown
    Friend WithEvents DataGridViewTraces As New DataGridView
    Friend WithEvents ButtonOK As New Button
    Friend WithEvents ButtonCancel As New Button

    Public Sub New(ByVal cs As ChartSetup)
        setup = cs
        edit = New ChartSetup(cs)
        Text = "Graph Settings"
        ClientSize = New Size(560, 520)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent

        ' Top of the next row. AddRow takes it ByRef and adds 28, so rows fall at 10, 38, 66 (the
        ' checkbox), 94 and on down to IP Port at 318, leaving y at 346 for the grid.
        Dim y As Integer = 10
        AddRow("Title", TextBoxTitle, y)
        AddRow("Left Axis", TextBoxLeftAxis, y)
        CheckBoxLeftLog.Text = "Left axis logarithmic"
        ' The checkbox and the radio buttons have no caption label, so they are placed in the
        ' value column by hand and y is advanced here instead of in AddRow.
        CheckBoxLeftLog.SetBounds(140, y, 200, 22) : y += 28
        AddRow("Right Axis", TextBoxRightAxis, y)
        ComboBoxCntUnits.DropDownStyle = ComboBoxStyle.DropDownList
        ' DropDownList allows only the enum names listed here, which is what Enum.Parse in the OK
        ' handler reads back.
        ComboBoxCntUnits.Items.AddRange([Enum].GetNames(GetType(CountUnits)))
        AddRow("Count Units", ComboBoxCntUnits, y)
        ComboBoxTempUnits.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxTempUnits.Items.AddRange([Enum].GetNames(GetType(TemperatureUnits)))
        AddRow("Temperature", ComboBoxTempUnits, y)
        ' Maximums are set before the values are loaded below, because NumericUpDown.Value throws
        ' when given a number outside Minimum..Maximum, whose defaults are 0..100.
        NumericUpDownSampleTime.Maximum = 86400
        AddRow("Sample Time (s)", NumericUpDownSampleTime, y)
        NumericUpDownHoldTime.Maximum = 86400
        AddRow("Hold Time (s)", NumericUpDownHoldTime, y)
        NumericUpDownXRange.Maximum = 100000
        AddRow("X Axis Range", NumericUpDownXRange, y)
        ' Both radio buttons sit directly on the form, so checking one clears the other.
        RadioButtonUSB.Text = "USB"
        RadioButtonUSB.SetBounds(140, y, 80, 22)
        RadioButtonTCP.Text = "Modbus TCP"
        RadioButtonTCP.SetBounds(230, y, 120, 22) : y += 28
        AddRow("IP Address", TextBoxIPAddress, y)
        NumericUpDownIPPort.Maximum = 65535
        AddRow("IP Port", NumericUpDownIPPort, y)
        ' With y at 346 the grid is 94 pixels high and ends at 440, above the buttons at 480.
        DataGridViewTraces.SetBounds(10, y, 540, 440 - y)
        DataGridViewTraces.AllowUserToAddRows = False
        DataGridViewTraces.AllowUserToDeleteRows = False
        ButtonOK.Text = "OK"
        ButtonOK.SetBounds(380, 480, 80, 28)
        ButtonCancel.Text = "Cancel"
        ButtonCancel.SetBounds(470, 480, 80, 28)
        ' Cancel closes the dialog through its DialogResult alone. OK has none, so its Click
        ' handler runs and sets the result itself.
        ButtonCancel.DialogResult = DialogResult.Cancel
        AcceptButton = ButtonOK
        CancelButton = ButtonCancel
        Controls.AddRange(New Control() {CheckBoxLeftLog, RadioButtonUSB, RadioButtonTCP, DataGridViewTraces, ButtonOK, ButtonCancel})

        TextBoxTitle.Text = edit.ChartTitle
        TextBoxLeftAxis.Text = edit.LeftAxisTitle
        CheckBoxLeftLog.Checked = edit.LeftAxisIsLog
        TextBoxRightAxis.Text = edit.RightAxisTitle
        ComboBoxCntUnits.SelectedItem = edit.CntUnits.ToString
        ComboBoxTempUnits.SelectedItem = edit.TempUnits.ToString
        NumericUpDownSampleTime.Value = edit.SampleTime
        NumericUpDownHoldTime.Value = edit.HoldTime
        NumericUpDownXRange.Value = edit.XAxisRange
        ' Any other ComLink value leaves both buttons unchecked, and OK then stores Usb.
        RadioButtonUSB.Checked = (edit.ComLink = ComLink.Usb)
        RadioButtonTCP.Checked = (edit.ComLink = ComLink.Tcp)
        TextBoxIPAddress.Text = edit.IPAddress
        NumericUpDownIPPort.Value = edit.IPPort
        ' Binding generates the grid columns from the trace table; the Load handler relies on them
        ' existing.
        DataGridViewTraces.DataSource = edit.TraceSettings
    End Sub

    ''' <summary>
    ''' Puts a caption at x 10 and the control at x 140 on the same row, then moves y down one
    ''' 28-pixel row for the caller.
    ''' </summary>
    Private Sub AddRow(ByVal caption As String, ByVal ctl As Control, ByRef y As Integer)
        Dim lbl As New Label
        lbl.Text = caption
        lbl.SetBounds(10, y + 3, 125, 20)
        ctl.SetBounds(140, y, 200, 22)
        Controls.Add(lbl)
        Controls.Add(ctl)
        y += 28
    End Sub

    Private Sub FormRTChartSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The name column identifies the row: TraceSettings rows are read by TraceNames index.
        If DataGridViewTraces.Columns.Contains("TName") Then DataGridViewTraces.Columns("TName").ReadOnly = True
        ' The colour column is locked the same way, and the Contains checks keep a trace table
        ' lacking either column from throwing.
        If DataGridViewTraces.Columns.Contains("TColor") Then DataGridViewTraces.Columns("TColor").ReadOnly = True
    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        ' Commits a grid cell still being edited into the bound table, so a change typed just
        ' before pressing OK, or Enter through AcceptButton, is kept.
        DataGridViewTraces.EndEdit()
        edit.ChartTitle = TextBoxTitle.Text
        edit.LeftAxisTitle = TextBoxLeftAxis.Text
        edit.LeftAxisIsLog = CheckBoxLeftLog.Checked
        edit.RightAxisTitle = TextBoxRightAxis.Text
        ' The selected item is an enum name, so Parse recovers the value.
        edit.CntUnits = [Enum].Parse(GetType(CountUnits), ComboBoxCntUnits.SelectedItem)
        edit.TempUnits = [Enum].Parse(GetType(TemperatureUnits), ComboBoxTempUnits.SelectedItem)
        edit.SampleTime = NumericUpDownSampleTime.Value
        edit.HoldTime = NumericUpDownHoldTime.Value
        edit.XAxisRange = NumericUpDownXRange.Value
        edit.ComLink = If(RadioButtonTCP.Checked, ComLink.Tcp, ComLink.Usb)
        edit.IPAddress = TextBoxIPAddress.Text.Trim
        edit.IPPort = NumericUpDownIPPort.Value
        ' Copy moves the edited values into the caller's object, so every holder of that reference
        ' sees them.
        setup.Copy(edit)
        ' A separate ChartSetup built from setup is saved as the default for new graphs.
        My.Settings.RTChartSetup = New ChartSetup(setup)
        ' The result is set before Close so the dialog reports OK to its caller.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
