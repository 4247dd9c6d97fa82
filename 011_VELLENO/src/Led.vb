''' <summary>
''' A round indicator control. Paint fills an ellipse across the client area with a private brush
''' that starts red. Setting Color changes the brush and repaints at once, and disposing the control
''' disposes the brush.
''' </summary>
Public Class Led

    Private Brush As New SolidBrush(System.Drawing.Color.Red)

    Public Property Color() As Color
        Get
            Color = Brush.Color
        End Get
        Set(value As Color)
            Brush.Color = value
            Me.Refresh()
        End Set
    End Property

    Private Sub led_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim r As RectangleF = Me.ClientRectangle
        e.Graphics.FillEllipse(Brush, r.Location.X, r.Location.Y, r.Width, r.Height)
    End Sub

    Private Sub led_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Brush.Dispose()
    End Sub

End Class
