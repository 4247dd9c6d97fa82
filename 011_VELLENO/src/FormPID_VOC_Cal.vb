''' <summary>
''' Two-point calibration of the PID TVOC sensor (DevType Sai). With clean air, then span gas of
''' the entered concentration, on the sensor, each Read takes the live values (DevValue); Set
''' writes the zero and span voltages and the span ppb into the sensor statistics and sends them.
''' </summary>
Public Class FormPID_VOC_Cal
    Inherits System.Windows.Forms.Form

    Friend WithEvents ButtonReadZero As New Button
    Friend WithEvents ButtonReadSpan As New Button
    Friend WithEvents LabelZero As New Label
    Friend WithEvents LabelSpan As New Label
    Friend WithEvents NumericUpDownSpanPpb As New NumericUpDown
    Friend WithEvents ButtonSet As New Button
    Friend WithEvents ButtonClose As New Button
    Friend WithEvents LabelStatus As New Label
    Friend zeroValue As DevValue.DevValueStruct
    Friend spanValue As DevValue.DevValueStruct
    ''' <summary>
    ''' Each flag turns True on its first successful read and is never cleared, so re-reading a
    ''' point replaces it without disabling Set.
    ''' </summary>
    Private haveZero, haveSpan As Boolean

    Public Sub New()
        Text = "TVOC Two Point Calibration"
        ClientSize = New Size(380, 180)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ButtonReadZero.Text = "Read Clean Air"
        ButtonReadZero.SetBounds(12, 12, 120, 28)
        LabelZero.SetBounds(140, 18, 230, 20)
        Dim lbl As New Label
        lbl.Text = "Span Gas (ppb)"
        lbl.SetBounds(12, 56, 120, 20)
        ' The box accepts 0 to 100000 ppb. The 10000 is only a starting value, to be changed to
        ' match the span gas in use.
        NumericUpDownSpanPpb.Maximum = 100000
        NumericUpDownSpanPpb.Value = 10000
        NumericUpDownSpanPpb.SetBounds(140, 52, 100, 22)
        ButtonReadSpan.Text = "Read Span Gas"
        ButtonReadSpan.SetBounds(12, 84, 120, 28)
        LabelSpan.SetBounds(140, 90, 230, 20)
        ButtonSet.Text = "Set Calibration"
        ButtonSet.SetBounds(160, 140, 120, 28)
        ButtonSet.Enabled = False
        ButtonClose.Text = "Close"
        ButtonClose.SetBounds(290, 140, 80, 28)
        ButtonClose.DialogResult = DialogResult.Cancel
        LabelStatus.SetBounds(12, 146, 140, 20)
        CancelButton = ButtonClose
        Controls.AddRange(New Control() {ButtonReadZero, LabelZero, lbl, NumericUpDownSpanPpb, ButtonReadSpan, LabelSpan, ButtonSet, ButtonClose, LabelStatus})
    End Sub

    ''' <summary>
    ''' This is the same request the CO2 window makes, DCMD_DEVVALUE_GET to UCID_EXT. On failure the
    ''' status line shows "Sensor Not Detected" and the caller skips its update.
    ''' </summary>
    Private Function ReadValues() As Boolean
        If FormUploadFirmware.SendCommandWait(MESSAGES.DCMD_DEVVALUE_GET, NET_NODES.UCID_EXT, 10, 500) Then Return True
        LabelStatus.Text = "Sensor Not Detected"
        Return False
    End Function

    Private Sub ButtonReadZero_Click(sender As Object, e As EventArgs) Handles ButtonReadZero.Click
        If Not ReadValues() Then Exit Sub
        ' Only VocActV from the clean-air reading is used later, as the zero voltage.
        zeroValue = DevValue._DevValue
        haveZero = True
        ' Only the PID voltage is shown, because no temperature is stored for TVOC, unlike the CO2
        ' zero.
        LabelZero.Text = String.Format("{0:F4} V", zeroValue.VocActV)
        ButtonSet.Enabled = haveZero And haveSpan
    End Sub

    Private Sub ButtonReadSpan_Click(sender As Object, e As EventArgs) Handles ButtonReadSpan.Click
        If Not ReadValues() Then Exit Sub
        spanValue = DevValue._DevValue
        haveSpan = True
        LabelSpan.Text = String.Format("{0:F4} V", spanValue.VocActV)
        ButtonSet.Enabled = haveZero And haveSpan
    End Sub

    ''' <summary>
    ''' Puts the two readings into the sensor statistics that DCMD_DEVSTATS_SET sends.
    ''' </summary>
    Public Sub ApplyCalibration()
        ' The zero voltage, the span voltage and the span ppb give the two calibration points, for
        ' example 0.0500 V at 0 ppb and 1.0500 V at 10000 ppb. VocCalSpanPpb takes the box's
        ' Decimal value as it stands when Set is pressed. The concentration can therefore be
        ' entered before or after the span read.
        DevStats._DevStats.VocCalZeroV = zeroValue.VocActV
        DevStats._DevStats.VocCalSpanV = spanValue.VocActV
        DevStats._DevStats.VocCalSpanPpb = NumericUpDownSpanPpb.Value
    End Sub

    Private Sub ButtonSet_Click(sender As Object, e As EventArgs) Handles ButtonSet.Click
        ApplyCalibration()
        ' The statistics are sent to UCID_EXT, the node the readings came from. The status line
        ' reports success, or "Sensor Not Detected" when no answer comes.
        If FormUploadFirmware.SendCommandWait(MESSAGES.DCMD_DEVSTATS_SET, NET_NODES.UCID_EXT, 10, 500) Then
            LabelStatus.Text = "TVOC Calibration Set"
        Else
            LabelStatus.Text = "Sensor Not Detected"
        End If
    End Sub
End Class
