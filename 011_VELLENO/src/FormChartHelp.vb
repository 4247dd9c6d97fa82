''' <summary>
''' Displays the chart help RTF resource in a rich text box, closing when the button is clicked.
''' </summary>
Public Class FormChartHelp
    Private Sub ChartHelp_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RichTextBox1.Rtf = My.Resources.Graph_Help
    End Sub


    Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonClose.Click
        Close()
    End Sub
End Class
