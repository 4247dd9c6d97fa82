' Dialog that edits the text and font styling of a ZedGraph chart annotation. The constructor
' either takes an existing annotation or builds a new one at the given point and coordinate frame.
' It then loads the annotation's text, font, colour, border and fill into the controls. OK copies
' the control values back onto that same annotation object and closes with OK. Cancel and Remove
' only set the dialog result (Cancel or Abort) and leave the caller to act on it.
Imports ZedGraph

Public Class FormRTChartAnnotation

    Private _AnnoObj As ClassLibrary.AnnotationObj
    Public Property AnnoObj() As ClassLibrary.AnnotationObj
        Get
            Return _AnnoObj
        End Get
        Set(ByVal value As ClassLibrary.AnnotationObj)
            _AnnoObj = value
        End Set
    End Property

    ''' <summary>
    ''' AnnotationObj may be Nothing to create a new annotation; pointPair and CoordFrame are used
    ''' only in that case.
    ''' </summary>
    Sub New(ByVal AnnotationObj As ClassLibrary.AnnotationObj, ByVal pointPair As PointPair, ByVal CoordFrame As CoordType)

        InitializeComponent()

        _AnnoObj = AnnotationObj

        If _AnnoObj Is Nothing Then
            _AnnoObj = New ClassLibrary.AnnotationObj(pointPair, CoordFrame)
            ' A new annotation starts with no border and no fill, so the two check boxes set at
            ' the end of the constructor open unchecked.
            _AnnoObj.TextObj.FontSpec.Border.IsVisible = False
            _AnnoObj.TextObj.FontSpec.Fill.IsVisible = False
            ' Remove is hidden for a new annotation, since there is nothing on the chart yet to
            ' remove.
            ButtonRemove.Visible = False
            rtb.Text = Nothing
        End If

        ' This replaces the Nothing set above, so the box always shows whatever text the
        ' annotation currently holds.
        rtb.Text = _AnnoObj.TextObj.Text
        Dim fontFam As New FontFamily(_AnnoObj.TextObj.FontSpec.Family)
        Dim fontStype As FontStyle = FontStyle.Regular
        If _AnnoObj.TextObj.FontSpec.IsBold Then
            fontStype = fontStype Or FontStyle.Bold
        End If
        If _AnnoObj.TextObj.FontSpec.IsItalic Then
            fontStype = fontStype Or FontStyle.Italic
        End If
        If _AnnoObj.TextObj.FontSpec.IsUnderline Then
            fontStype = fontStype Or FontStyle.Underline
        End If

        ' ZedGraph keeps bold, italic and underline as separate flags, so they are combined into
        ' one FontStyle to build the Font shown in the rich text box.
        Dim f As New Font(fontFam, _AnnoObj.TextObj.FontSpec.Size, fontStype)

        rtb.Font = f
        rtb.ForeColor = _AnnoObj.TextObj.FontSpec.FontColor
        CheckBoxBorder.Checked = _AnnoObj.TextObj.FontSpec.Border.IsVisible
        CheckBoxFill.Checked = _AnnoObj.TextObj.FontSpec.Fill.IsVisible
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        _AnnoObj.TextObj.Text = rtb.Text
        _AnnoObj.TextObj.FontSpec.Family = rtb.Font.FontFamily.Name
        _AnnoObj.TextObj.FontSpec.Size = rtb.Font.Size
        _AnnoObj.TextObj.FontSpec.IsBold = rtb.Font.Bold
        _AnnoObj.TextObj.FontSpec.IsItalic = rtb.Font.Italic
        _AnnoObj.TextObj.FontSpec.IsUnderline = rtb.Font.Underline
        _AnnoObj.FontColor = rtb.ForeColor
        _AnnoObj.TextObj.FontSpec.Border.IsVisible = CheckBoxBorder.Checked
        _AnnoObj.TextObj.FontSpec.Fill.IsVisible = CheckBoxFill.Checked
        ' By this point the edited values are already stored on AnnoObj, where the caller can read
        ' them through the property.
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub ButtonRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRemove.Click
        ' Abort is the signal for removal; this form deletes nothing itself.
        DialogResult = Windows.Forms.DialogResult.Abort
        Close()
    End Sub

    Private Sub ButtonFont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFont.Click
        ' Seeding the dialog with the current font and colour makes it open on the current
        ' styling; the box changes only if the user confirms with OK.
        FontDialog1.Color = rtb.ForeColor
        FontDialog1.Font = rtb.Font

        If FontDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            rtb.Font = FontDialog1.Font
            rtb.ForeColor = FontDialog1.Color
        End If
    End Sub

    Private Sub FormRTChartAnnotation_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
