''' <summary>
''' Two-point calibration of the NDIR CO2 sensor (DevType Sai). With zero gas, then span gas, on
''' the sensor, each Read takes the live values (DevValue); Set writes the zero and span voltages
''' and the zero temperature into the sensor statistics and sends them.
''' </summary>
Public Class FormNDIR_CO2_Cal
    Inherits System.Windows.Forms.Form

    Friend WithEvents ButtonReadZero As New Button
    Friend WithEvents ButtonReadSpan As New Button
    Friend WithEvents LabelZero As New Label
    Friend WithEvents LabelSpan As New Label
    Friend WithEvents ButtonSet As New Button
    Friend WithEvents ButtonClose As New Button
    Friend WithEvents LabelStatus As New Label
    ''' <summary>
    ''' These hold the replies from the latest successful zero and span reads, and haveZero and
    ''' haveSpan record which of the two has been taken.
    ''' </summary>
    Friend zeroValue As DevValue.DevValueStruct
    Friend spanValue As DevValue.DevValueStruct
    Private haveZero, haveSpan As Boolean

    Public Sub New()
        Text = "CO2 Two Point Calibration"
        ClientSize = New Size(380, 150)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ButtonReadZero.Text = "Read Zero Gas"
        ButtonReadZero.SetBounds(12, 12, 120, 28)
        LabelZero.SetBounds(140, 18, 230, 20)
        ButtonReadSpan.Text = "Read Span Gas"
        ButtonReadSpan.SetBounds(12, 50, 120, 28)
        LabelSpan.SetBounds(140, 56, 230, 20)
        ButtonSet.Text = "Set Calibration"
        ButtonSet.SetBounds(160, 110, 120, 28)
        ' Set stays disabled until both points have been read in this window.
        ButtonSet.Enabled = False
        ButtonClose.Text = "Close"
        ButtonClose.SetBounds(290, 110, 80, 28)
        ButtonClose.DialogResult = DialogResult.Cancel
        LabelStatus.SetBounds(12, 116, 140, 20)
        CancelButton = ButtonClose
        Controls.AddRange(New Control() {ButtonReadZero, LabelZero, ButtonReadSpan, LabelSpan, ButtonSet, ButtonClose, LabelStatus})
    End Sub

    ''' <summary>
    ''' Asks UCID_EXT for its live values. On True, DevValue._DevValue holds the reply that the
    ''' callers take. On False, the status line reports the failure and the caller keeps its earlier
    ''' reading.
    ''' </summary>
    Private Function ReadValues() As Boolean
        If FormUploadFirmware.SendCommandWait(MESSAGES.DCMD_DEVVALUE_GET, NET_NODES.UCID_EXT, 10, 500) Then Return True
        LabelStatus.Text = "Sensor Not Detected"
        Return False
    End Function

    Private Sub ButtonReadZero_Click(sender As Object, e As EventArgs) Handles ButtonReadZero.Click
        If Not ReadValues() Then Exit Sub
        zeroValue = DevValue._DevValue
        haveZero = True
        ' The zero reading also shows its temperature, because ApplyCalibration stores it. For
        ' example, 0.41234 V at 24.46 °C displays as "0.4123 V at 24.5 °C".
        LabelZero.Text = String.Format("{0:F4} V at {1:F1} °C", zeroValue.Co2ActPP, zeroValue.Co2TempC)
        ButtonSet.Enabled = haveZero And haveSpan
    End Sub

    Private Sub ButtonReadSpan_Click(sender As Object, e As EventArgs) Handles ButtonReadSpan.Click
        If Not ReadValues() Then Exit Sub
        spanValue = DevValue._DevValue
        haveSpan = True
        LabelSpan.Text = String.Format("{0:F4} V", spanValue.Co2ActPP)
        ButtonSet.Enabled = haveZero And haveSpan
    End Sub

    ''' <summary>
    ''' Puts the two readings into the sensor statistics that DCMD_DEVSTATS_SET sends.
    ''' </summary>
    Public Sub ApplyCalibration()
        ' Only the zero reading supplies the temperature, so the temperature of the span reading
        ' goes unused. Each re-read replaces its own point, so Set always writes the latest pair.
        DevStats._DevStats.Co2CalZero = zeroValue.Co2ActPP
        DevStats._DevStats.Co2CalTmp = zeroValue.Co2TempC
        DevStats._DevStats.Co2CalSpan = spanValue.Co2ActPP
    End Sub

    Private Sub ButtonSet_Click(sender As Object, e As EventArgs) Handles ButtonSet.Click
        ApplyCalibration()
        ' The statistics go to the same UCID_EXT node the readings came from, and the status line
        ' reports whether it answered.
        If FormUploadFirmware.SendCommandWait(MESSAGES.DCMD_DEVSTATS_SET, NET_NODES.UCID_EXT, 10, 500) Then
            LabelStatus.Text = "CO2 Calibration Set"
        Else
            LabelStatus.Text = "Sensor Not Detected"
        End If
    End Sub
End Class
