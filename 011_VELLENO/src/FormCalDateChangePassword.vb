Public Class FormCalDateChangePassword

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks run in order: old password, then a length of at least 4, then a match with the
    ''' reentered one. Only when all three pass is the stored password replaced.
    ''' </summary>
    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Dim str As String
        If (Me.TextBoxOldPassword.Text = My.Settings.CalSetPassword) Then
            ' if old password entered is correct
            If Me.TextBoxNewPassword.TextLength >= 4 Then
                ' new password must be at least 4 characters long
                If (Me.TextBoxNewPassword.Text = Me.TextBoxReenterPassword.Text) Then
                    ' if new password and reentered password match then continue
                    My.Settings.CalSetPassword = Me.TextBoxNewPassword.Text
                    ' The OK result tells the caller of ShowDialog that the password changed;
                    ' Cancel tells it nothing changed.
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                    Me.Close()
                Else
                    ' new password and reentered password does not match, reset to reenter password
                    Me.TextBoxNewPassword.Text = Nothing
                    ' On any failure all three boxes are cleared and focus returns to the old
                    ' password, so the whole entry is typed again.
                    Me.TextBoxOldPassword.Text = Nothing
                    Me.TextBoxReenterPassword.Text = Nothing
                    Me.TextBoxOldPassword.Focus()
                    str = "New Password does not match reentered password"
                    MessageBox.Show(str)
                End If
            Else
                ' new password less then four characters long, reset to reenter password
                    Me.TextBoxNewPassword.Text = Nothing
                    Me.TextBoxOldPassword.Text = Nothing
                    Me.TextBoxReenterPassword.Text = Nothing
                    Me.TextBoxOldPassword.Focus()
                    str = "New Password must be at 4 characters long"
                    MessageBox.Show(str)
            End If
        Else
            ' old password entered does not match, reset to reenter password
            Me.TextBoxNewPassword.Text = Nothing
            Me.TextBoxOldPassword.Text = Nothing
            Me.TextBoxReenterPassword.Text = Nothing
            Me.TextBoxOldPassword.Focus()
            str = "Old Password does Not Match"
            MessageBox.Show(str)
        End If
    End Sub

End Class
