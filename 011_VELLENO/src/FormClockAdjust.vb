''' <summary>
''' Instrument clock: sets the RTCC to a chosen time (PwrData.MsgSetRtcc) and edits the clock
''' calibration register, whose bit 7 is CheckBoxCalSub and bits 6:0 NumericUpDownCalValue (PwrCal).
''' </summary>
Public Class FormClockAdjust
    Inherits System.Windows.Forms.Form

    Friend WithEvents DateTimePickerDate As New DateTimePicker
    Friend WithEvents DateTimePickerTime As New DateTimePicker
    Friend WithEvents ButtonUsePcTime As New Button
    Friend WithEvents ButtonSetClock As New Button
    Friend WithEvents CheckBoxCalSub As New CheckBox
    Friend WithEvents NumericUpDownCalValue As New NumericUpDown
    Friend WithEvents ButtonSetCal As New Button
    Friend WithEvents ButtonClose As New Button
    Friend WithEvents LabelStatus As New Label

    Public Sub New()
        Text = "Date/Time Clock Calibration"
        ClientSize = New Size(360, 190)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        DateTimePickerDate.Format = DateTimePickerFormat.Short
        DateTimePickerDate.SetBounds(12, 12, 110, 22)
        DateTimePickerTime.Format = DateTimePickerFormat.Time
        DateTimePickerTime.ShowUpDown = True
        DateTimePickerTime.SetBounds(130, 12, 100, 22)
        ButtonUsePcTime.Text = "PC Time"
        ButtonUsePcTime.SetBounds(240, 10, 105, 26)
        ButtonSetClock.Text = "Set Clock"
        ButtonSetClock.SetBounds(240, 44, 105, 26)
        CheckBoxCalSub.Text = "Subtract"
        CheckBoxCalSub.SetBounds(12, 94, 100, 22)
        ' 127 is the largest amount that bits 6:0 can hold, so adding 128 for Subtract in
        ' ButtonSetCal_Click still fits in one byte.
        NumericUpDownCalValue.Maximum = 127
        NumericUpDownCalValue.SetBounds(130, 94, 100, 22)
        ButtonSetCal.Text = "Set Calibration"
        ButtonSetCal.SetBounds(240, 92, 105, 26)
        ButtonClose.Text = "Close"
        ButtonClose.SetBounds(240, 150, 105, 28)
        ButtonClose.DialogResult = DialogResult.Cancel
        LabelStatus.SetBounds(12, 156, 220, 20)
        CancelButton = ButtonClose
        Controls.AddRange(New Control() {DateTimePickerDate, DateTimePickerTime, ButtonUsePcTime, ButtonSetClock, CheckBoxCalSub, NumericUpDownCalValue, ButtonSetCal, ButtonClose, LabelStatus})
    End Sub

    ''' <summary>
    ''' The calibration register reply (PwrCal.FromMessageData) fills the calibration controls.
    ''' </summary>
    Private Sub FormClockAdjust_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The pickers are set to the PC clock before the calibration register is requested from
        ' the UCID_HHPWR node.
        ButtonUsePcTime_Click(Nothing, Nothing)
        FormUploadFirmware.SendCommandWait(NetUsb.MESSAGES.DCMD_PWRCAL_GET, NetUsb.NET_NODES.UCID_HHPWR, 10, 500)
    End Sub

    Private Sub ButtonUsePcTime_Click(sender As Object, e As EventArgs) Handles ButtonUsePcTime.Click
        DateTimePickerDate.Value = Now
        DateTimePickerTime.Value = Now
    End Sub

    ''' <summary>
    ''' The time chosen in the two pickers, which the clock message carries.
    ''' </summary>
    Public Function ChosenTime() As Date
        ' Each picker edits only one part of the value, and the time-format picker still holds a
        ' full date, which is dropped here.
        Return DateTimePickerDate.Value.Date + DateTimePickerTime.Value.TimeOfDay
    End Function

    Private Sub ButtonSetClock_Click(sender As Object, e As EventArgs) Handles ButtonSetClock.Click
        ' The chosen time is stored in NetUsb.rtccSetTime before DCMD_RTCC_SET is sent, because
        ' that field is what the clock message carries.
        NetUsb.rtccSetTime = ChosenTime()
        LabelStatus.Text = If(FormUploadFirmware.SendCommandWait(NetUsb.MESSAGES.DCMD_RTCC_SET, NetUsb.NET_NODES.UCID_HHPWR, 10, 500), "Clock Set", "No Response from Instrument")
    End Sub

    Private Sub ButtonSetCal_Click(sender As Object, e As EventArgs) Handles ButtonSetCal.Click
        ' Subtract adds bit 7 to the amount. For example, 5 with Subtract checked gives 5 + 128 =
        ' 133 (0x85), and unchecked gives 0x05. The byte is stored through PwrCal before
        ' DCMD_PWRCAL_SET is sent.
        PwrCal.SetCalRegValue(CByte(NumericUpDownCalValue.Value + If(CheckBoxCalSub.Checked, 128, 0)))
        ' The status line reports the Boolean result of the send-and-wait.
        LabelStatus.Text = If(FormUploadFirmware.SendCommandWait(NetUsb.MESSAGES.DCMD_PWRCAL_SET, NetUsb.NET_NODES.UCID_HHPWR, 10, 500), "Clock Calibration Set", "No Response from Instrument")
    End Sub
End Class
