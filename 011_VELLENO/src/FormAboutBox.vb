''' <summary>
''' Program name, version and copyright, read from the assembly.
''' </summary>
Public Class FormAboutBox
    Inherits System.Windows.Forms.Form

    Friend WithEvents LabelProductName As New Label
    Friend WithEvents LabelVersion As New Label
    Friend WithEvents LabelCopyright As New Label
    Friend WithEvents ButtonOK As New Button

    ''' <summary>
    ''' The whole dialog is laid out in code. Because ButtonOK carries a DialogResult of OK,
    ''' clicking it closes the window when it is shown modally, so no click handler is needed. Being
    ''' the AcceptButton, it also answers Enter.
    ''' </summary>
    Public Sub New()
        Text = "About"
        ClientSize = New Size(320, 140)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        LabelProductName.SetBounds(12, 12, 296, 20)
        LabelVersion.SetBounds(12, 38, 296, 20)
        LabelCopyright.SetBounds(12, 64, 296, 20)
        ButtonOK.SetBounds(228, 100, 80, 28)
        ButtonOK.Text = "OK"
        ButtonOK.DialogResult = DialogResult.OK
        AcceptButton = ButtonOK
        Controls.AddRange(New Control() {LabelProductName, LabelVersion, LabelCopyright, ButtonOK})
    End Sub

    Private Sub FormAboutBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LabelProductName.Text = My.Application.Info.ProductName
        LabelVersion.Text = "Version " & My.Application.Info.Version.ToString
        LabelCopyright.Text = My.Application.Info.Copyright
    End Sub
End Class
