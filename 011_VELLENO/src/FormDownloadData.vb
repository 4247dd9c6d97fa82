''' <summary>
''' Dialog offering a record-number range and a date/time range: editing either range's controls
''' selects its radio button. Start sends one NetUsb command to the UCID_HHCOM node and closes the
''' form.
''' </summary>
Public Class FormDownloadData
    Private Sub FormDownloadData_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)

        ' The date is concatenated with a time string and converted back to Date, so the start
        ' time begins at midnight.
        DateTimePickerStartTime.Value = DateTimePickerStartTime.Value.Date & " 0:0:0"
        ' End time ends one second before midnight, covering the whole day.
        DateTimePickerEndTime.Value = DateTimePickerEndTime.Value.Date & " 23:59:59"
    End Sub

    Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonClose.Click
        Me.Close()
    End Sub

    Private Sub ButtonStartDownload_Click(sender As Object, e As EventArgs) Handles ButtonStartDownload.Click
        NetUsb.SendCommand(NetUsb.MESSAGES.ACMD_COM_SERVICE_ENABLE, NetUsb.NET_NODES.UCID_HHCOM, 10, 500)

        Me.Close()
    End Sub

    Private Sub NumericUpDownRecord_ValueChanged(sender As Object, e As EventArgs) Handles NumericUpDownStartRecord.ValueChanged,
        NumericUpDownEndRecord.ValueChanged
        ' The most recently edited range type becomes the selected option.
        RadioButtonNumberRange.Checked = True
    End Sub

    Private Sub DateTimePickerDate_ValueChanged(sender As Object, e As EventArgs) Handles DateTimePickerStartDate.ValueChanged,
    DateTimePickerStartTime.ValueChanged,
    DateTimePickerEndDate.ValueChanged,
    DateTimePickerEndTime.ValueChanged

        RadioButtonDateRange.Checked = True
    End Sub
End Class
