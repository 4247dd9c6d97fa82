''' <summary>
''' Shows release notes by loading an embedded RTF resource into the rich text box on load; the
''' close button closes the form.
''' </summary>
Public Class FormVELLENOReleaseNotes

    'Display the release notes for the version

    Private Sub VELLENORelease_Notes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RichTextBox1.Rtf = My.Resources.VELLENO_Release_Notes
    End Sub

    Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonClose.Click
        Close()
    End Sub

End Class
