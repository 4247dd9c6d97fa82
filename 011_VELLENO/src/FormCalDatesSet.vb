''' <summary>
''' Sets the calibration and calibration due dates, behind the password kept in
''' My.Settings.CalSetPassword; FormCalDateChangePassword changes that password.
''' </summary>
Public Class FormCalDatesSet
    Inherits System.Windows.Forms.Form

    Friend WithEvents DateTimePickerCalDate As New DateTimePicker
    Friend WithEvents DateTimePickerCalDue As New DateTimePicker
    Friend WithEvents TextBoxPassword As New TextBox
    Friend WithEvents LabelStatus As New Label
    Friend WithEvents ButtonOK As New Button
    Friend WithEvents ButtonCancel As New Button
    Friend WithEvents ButtonChangePassword As New Button

    Public Sub New()
        Text = "Set Calibration Dates"
        ClientSize = New Size(330, 200)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ' The captions run down the left in 32-pixel steps, with tops at 15, 47 and 79. That puts
        ' each one 3 pixels below the tops of its field (12, 44 and 76), so every caption sits
        ' level with its own field.
        Dim labels() As String = {"Calibration Date", "Calibration Due", "Password"}
        For i As Integer = 0 To 2
            Dim lbl As New Label
            lbl.Text = labels(i)
            lbl.SetBounds(12, 15 + i * 32, 110, 20)
            Controls.Add(lbl)
        Next
        DateTimePickerCalDate.Format = DateTimePickerFormat.Short
        DateTimePickerCalDate.SetBounds(130, 12, 180, 22)
        DateTimePickerCalDue.Format = DateTimePickerFormat.Short
        DateTimePickerCalDue.SetBounds(130, 44, 180, 22)
        ' The due date starts one year after today, while CalDate keeps the picker's own starting
        ' value.
        DateTimePickerCalDue.Value = Today.AddYears(1)
        TextBoxPassword.UseSystemPasswordChar = True
        TextBoxPassword.SetBounds(130, 76, 180, 22)
        LabelStatus.ForeColor = Color.Red
        LabelStatus.SetBounds(12, 108, 300, 20)
        ButtonChangePassword.Text = "Change Password"
        ButtonChangePassword.SetBounds(12, 160, 120, 28)
        ButtonOK.Text = "OK"
        ButtonOK.SetBounds(150, 160, 75, 28)
        ButtonCancel.Text = "Cancel"
        ButtonCancel.SetBounds(235, 160, 75, 28)
        ButtonCancel.DialogResult = DialogResult.Cancel
        AcceptButton = ButtonOK
        CancelButton = ButtonCancel
        Controls.AddRange(New Control() {DateTimePickerCalDate, DateTimePickerCalDue, TextBoxPassword, LabelStatus, ButtonChangePassword, ButtonOK, ButtonCancel})
    End Sub

    ''' <summary>
    ''' This property and CalDue both drop the time of day that the pickers carry, so callers get
    ''' midnight of the chosen day.
    ''' </summary>
    Public ReadOnly Property CalDate As Date
        Get
            Return DateTimePickerCalDate.Value.Date
        End Get
    End Property

    Public ReadOnly Property CalDue As Date
        Get
            Return DateTimePickerCalDue.Value.Date
        End Get
    End Property

    ''' <summary>
    ''' ButtonOK has no DialogResult of its own, so the dialog stays open until the typed text
    ''' equals the stored password. Pressing Enter runs this same check, because ButtonOK is the
    ''' AcceptButton.
    ''' </summary>
    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        If TextBoxPassword.Text = My.Settings.CalSetPassword Then
            DialogResult = DialogResult.OK
            Close()
        Else
            ' On a mismatch the box is emptied and refocused so the next attempt starts blank, and
            ' the red status label says why.
            TextBoxPassword.Text = Nothing
            LabelStatus.Text = "Password does Not Match"
            TextBoxPassword.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Using disposes the password dialog when it closes. The status line changes only when that
    ''' dialog returns OK.
    ''' </summary>
    Private Sub ButtonChangePassword_Click(sender As Object, e As EventArgs) Handles ButtonChangePassword.Click
        Using frm As New FormCalDateChangePassword
            If frm.ShowDialog(Me) = DialogResult.OK Then LabelStatus.Text = "Password Changed"
        End Using
    End Sub
End Class
