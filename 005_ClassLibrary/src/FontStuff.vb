''' <summary>
''' Lets colors and chart text annotations be kept in serialized settings. ColorData holds a
''' Drawing.Color, hidden from XML, and exposes it as a string through ColorProp. AnnotationObj
''' wraps a ZedGraph TextObj, also hidden from XML, and forwards its text, font, border, fill and
''' position to plain properties. The font color is held twice, in the TextObj and in a ColorData,
''' and both color setters keep the two in step.
''' </summary>
<Serializable()>
Public Class ColorData
    Implements ICloneable
    <System.Xml.Serialization.XmlIgnore()>
    Public _Color As Drawing.Color

    ''' <summary>
    ''' MemberwiseClone is enough here because the only field is a Color structure, and the clone
    ''' gets its own value of it.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return (MemberwiseClone())
    End Function

    ''' <summary>
    ''' Uses the Color TypeConverter. A named color becomes its name, such as "Aqua", and the setter
    ''' parses the same text back. Text the converter cannot read raises its exception and leaves
    ''' _Color unchanged.
    ''' </summary>
    Property ColorProp As String
        Get
            Dim tc As System.ComponentModel.TypeConverter = System.ComponentModel.TypeDescriptor.GetConverter(GetType(Drawing.Color))
            Return (tc.ConvertToString(_color))
        End Get
        Set(value As String)
            Dim tc As System.ComponentModel.TypeConverter = System.ComponentModel.TypeDescriptor.GetConverter(GetType(Drawing.Color))
            _color = CType(tc.ConvertFrom(value), Drawing.Color)
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return (_color.Name)
    End Function

    Sub New()
        _Color = Drawing.Color.Aqua
    End Sub

    Sub New(ByVal c As Drawing.Color)
        _Color = c
    End Sub
End Class

<Serializable()>
Public Class AnnotationObj
    <System.Xml.Serialization.XmlIgnore()>
    Public TextObj As ZedGraph.TextObj
    Private _Guid As Guid
    Private _IsUnderline As Boolean
    Private _FontColor As ColorData
    Private _Location As ZedGraph.PointPair

    ''' <summary>
    ''' Leaves _FontColor and _Location as Nothing, so FColor must be assigned before FontColor is
    ''' read or set.
    ''' </summary>
    Sub New()
        TextObj = New ZedGraph.TextObj
    End Sub

    ''' <summary>
    ''' The text starts empty at the point's X and Y. The font color is seeded from the TextObj's
    ''' own default, so FontColor works at once.
    ''' </summary>
    Sub New(ByVal p As ZedGraph.PointPair, coordFrame As ZedGraph.CoordType)
        TextObj = New ZedGraph.TextObj("", p.X, p.Y)
        TextObj.ZOrder = ZedGraph.ZOrder.A_InFront
        TextObj.IsClippedToChartRect = True
        TextObj.Location.CoordinateFrame = coordFrame
        _Location = p
        _FontColor = New ColorData(TextObj.FontSpec.FontColor)
    End Sub

    Property ZOrder As ZedGraph.ZOrder
        Get
            Return (TextObj.ZOrder)
        End Get
        Set(value As ZedGraph.ZOrder)
            TextObj.ZOrder = value
        End Set
    End Property


    Property IsClipped As Boolean
        Get
            Return (TextObj.IsClippedToChartRect)
        End Get
        Set(value As Boolean)
            TextObj.IsClippedToChartRect = value
        End Set
    End Property

    ''' <summary>
    ''' The Guid is also placed in TextObj.Tag, so it can be read from the TextObj alone.
    ''' </summary>
    Property Guid As Guid
        Get
            Return (_Guid)
        End Get
        Set(ByVal value As Guid)
            TextObj.Tag = value
            _Guid = value
        End Set
    End Property

    Property Text As String
        Get
            Return (TextObj.Text)
        End Get
        Set(ByVal value As String)
            TextObj.Text = value
        End Set
    End Property

    Property FontName As String
        Get
            Return (TextObj.FontSpec.Family)
        End Get
        Set(ByVal value As String)
            TextObj.FontSpec.Family = value
        End Set
    End Property

    Property FontSize As Double
        Get
            Return (TextObj.FontSpec.Size)
        End Get
        Set(ByVal value As Double)
            TextObj.FontSpec.Size = CSng(value)
        End Set
    End Property

    Property IsBold As Boolean
        Get
            Return (TextObj.FontSpec.IsBold)
        End Get
        Set(ByVal value As Boolean)
            TextObj.FontSpec.IsBold = value
        End Set
    End Property

    Property IsItalic As Boolean
        Get
            Return (TextObj.FontSpec.IsItalic)
        End Get
        Set(ByVal value As Boolean)
            TextObj.FontSpec.IsItalic = value
        End Set
    End Property

    Property IsUnderline As Boolean
        Get
            Return (TextObj.FontSpec.IsUnderline)
        End Get
        Set(ByVal value As Boolean)
            TextObj.FontSpec.IsUnderline = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from XML because FColor carries the same color in string form. The getter reads the
    ''' ColorData, not the TextObj.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()>
    Property FontColor As Color
        Get
            Return (_FontColor._color)
        End Get
        Set(ByVal value As Color)
            TextObj.FontSpec.FontColor = value
            _FontColor._color = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps the ColorData object that is passed in. A later change to its _Color reaches the
    ''' TextObj only when FontColor or FColor is set again.
    ''' </summary>
    Property FColor As ColorData
        Get
            Return (_FontColor)
        End Get
        Set(ByVal value As ColorData)
            TextObj.FontSpec.FontColor = value._Color
            _FontColor = value
        End Set
    End Property

    Property BorderIsVisible As Boolean
        Get
            Return (TextObj.FontSpec.Border.IsVisible)
        End Get
        Set(ByVal value As Boolean)
            TextObj.FontSpec.Border.IsVisible = value
        End Set
    End Property

    Property FillIsVisible As Boolean
        Get
            Return (TextObj.FontSpec.Fill.IsVisible)
        End Get
        Set(ByVal value As Boolean)
            TextObj.FontSpec.Fill.IsVisible = value
        End Set
    End Property

    ''' <summary>
    ''' The TextObj gets copies of X and Y, so changing the returned PointPair later does not move
    ''' the text until Location is assigned again.
    ''' </summary>
    Property Location As ZedGraph.PointPair
        Get
            Return (_Location)
        End Get
        Set(ByVal value As ZedGraph.PointPair)
            _Location = value
            TextObj.Location.X = value.X
            TextObj.Location.Y = value.Y
        End Set
    End Property

    Property CoordinateFrame As ZedGraph.CoordType
        Get
            Return (TextObj.Location.CoordinateFrame)
        End Get
        Set(ByVal value As ZedGraph.CoordType)
            TextObj.Location.CoordinateFrame = value
        End Set
    End Property
End Class
