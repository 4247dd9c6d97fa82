''' <summary>
''' Holds the settings of a real-time chart and the point data drawn on it. ChartSetup keeps titles,
''' log-scale flags, units, timing, connection values and a DataTable with one row per trace.
''' SetDefaults fills every field and builds that table, and Copy duplicates another instance,
''' giving this one its own copy of the table. The parameterless constructor fills nothing, so an
''' instance made with it needs SetDefaults, Copy or property assignments before use. TraceData
''' keeps PointPairList series and text annotations, and its lists stay Nothing until Clear builds
''' them.
''' </summary>
<Serializable()>
Public Class ChartSetup
    'Variables for title and axis caption
    Dim _TraceSettings As DataTable 'Trace list & attributes
    Dim _ChartTitle As String
    Dim _LeftAxisTitle As String
    Dim _LeftAxisIsLog As Boolean
    Dim _RightAxisTitle As String
    Dim _RightAxisIsLog As Boolean
    Dim _CntUnits As CountUnits
    Dim _TempUnits As TemperatureUnits
    Dim _SampleTime As Integer 'Sample time in Seconds
    Dim _HoldTime As Integer  'Hold time in seconds
    Dim _XAxisRange As Integer
    Dim _IPAddress As String
    Dim _IPPort As Integer
    Dim _ComLink As ComLink

    Sub New()
    End Sub

    ''' <summary>
    ''' A Nothing argument gives the defaults, so a caller holding a possibly missing saved setup
    ''' still gets a filled instance.
    ''' </summary>
    Sub New(ByVal cs As ChartSetup)
        If cs Is Nothing Then
            Call SetDefaults()
        Else
            Call Copy(cs)
        End If
    End Sub

    ''' <summary>
    ''' Copies every setting field from cs. Neither cs nor cs.TraceSettings may be Nothing, because
    ''' the table is read through its Copy method. DataTable.Copy gives this instance a separate
    ''' table with the same columns and rows, so adding or removing rows on one setup leaves the
    ''' other unchanged. Every other field is a value type, an enum or a string.
    ''' </summary>
    Public Sub Copy(ByVal cs As ChartSetup)
        _ChartTitle = cs.ChartTitle
        _LeftAxisTitle = cs.LeftAxisTitle
        _LeftAxisIsLog = cs._LeftAxisIsLog
        _RightAxisTitle = cs.RightAxisTitle
        _RightAxisIsLog = cs._RightAxisIsLog
        _CntUnits = cs.CntUnits
        _TempUnits = cs.TempUnits
        _SampleTime = cs.SampleTime
        _HoldTime = cs.HoldTime
        _XAxisRange = cs.XAxisRange
        _IPAddress = cs.IPAddress
        _IPPort = cs.IPPort
        _ComLink = cs.ComLink
        _TraceSettings = cs.TraceSettings.Copy
    End Sub

    Public Sub SetDefaults()
        'Instrument graph settings
        _ChartTitle = "Real-Time Graph"
        _LeftAxisTitle = "Left Axis"
        _LeftAxisIsLog = False
        _RightAxisTitle = "Right Axis"
        _RightAxisIsLog = False
        _CntUnits = CountUnits.RawCounts
        _TempUnits = TemperatureUnits.Fahrenheit
        ' TotalSeconds is a Double. The implicit narrowing stores 10 here and 50 for HoldTime,
        ' which fits the seconds unit noted on these fields.
        _SampleTime = New TimeSpan(0, 0, 10).TotalSeconds
        _HoldTime = New TimeSpan(0, 0, 50).TotalSeconds
        _XAxisRange = 60
        _IPAddress = "10.0.0.249"
        ' 502 is the standard Modbus TCP port.
        _IPPort = 502
        _ComLink = ComLink.Usb

        ' A new table replaces whatever was assigned before, so a caller still holding the old
        ' table no longer sees this setup's rows.
        _TraceSettings = New DataTable
        _TraceSettings.TableName = "RTChartSettings"
        _TraceSettings.Columns.Add("TName", GetType(TraceNames))
        ' TAxis and TSymbol are String columns, so the TraceAxis and TraceSymbolType values added
        ' below are stored as their names, such as "Left" or "Square", and readers must parse them
        ' back into the enums. TName keeps the TraceNames type itself.
        _TraceSettings.Columns.Add("TAxis", GetType(String))
        _TraceSettings.Columns.Add("TSymbol", GetType(String))
        _TraceSettings.Columns.Add("TColor", GetType(ColorData))
        _TraceSettings.Columns.Add("TLabel", GetType(String))
        ' There is one row per TraceNames member, in enum order, ten rows in all. Ch1 and Ch4
        ' start on the left axis, Temp and RH start on the right, and the rest get TraceAxis.None.
        _TraceSettings.Rows.Add(TraceNames.Ch1, TraceAxis.Left, TraceSymbolType.Square, New ColorData(Color.LimeGreen), "0.3um")
        _TraceSettings.Rows.Add(TraceNames.Ch2, TraceAxis.None, TraceSymbolType.Diamond, New ColorData(Color.Red), "0.5um")
        _TraceSettings.Rows.Add(TraceNames.Ch3, TraceAxis.None, TraceSymbolType.Triangle, New ColorData(Color.Blue), "1.0um")
        _TraceSettings.Rows.Add(TraceNames.Ch4, TraceAxis.Left, TraceSymbolType.Circle, New ColorData(Color.Green), "2.5um")
        _TraceSettings.Rows.Add(TraceNames.Ch5, TraceAxis.None, TraceSymbolType.XCross, New ColorData(Color.BlueViolet), "5.0.um")
        _TraceSettings.Rows.Add(TraceNames.Ch6, TraceAxis.None, TraceSymbolType.Plus, New ColorData(Color.PaleVioletRed), "10.0m")
        _TraceSettings.Rows.Add(TraceNames.Temp, TraceAxis.Right, TraceSymbolType.Star, New ColorData(Color.Aqua), "Temp")
        _TraceSettings.Rows.Add(TraceNames.RH, TraceAxis.Right, TraceSymbolType.TriangleDown, New ColorData(Color.RoyalBlue), "RH")
        _TraceSettings.Rows.Add(TraceNames.CO2, TraceAxis.None, TraceSymbolType.HDash, New ColorData(Color.MediumVioletRed), "CO2")
        _TraceSettings.Rows.Add(TraceNames.TVOC, TraceAxis.None, TraceSymbolType.VDash, New ColorData(Color.YellowGreen), "TVOC")
    End Sub

    ''' <summary>
    ''' Returns and stores the table by reference, without copying, so edits made through it change
    ''' this instance directly.
    ''' </summary>
    Property TraceSettings As DataTable
        Get
            Return (_TraceSettings)
        End Get
        Set(value As DataTable)
            _TraceSettings = value
        End Set
    End Property


    Property ChartTitle As String
        Get
            Return (_ChartTitle)
        End Get
        Set(ByVal value As String)
            _ChartTitle = value
        End Set
    End Property

    Property LeftAxisTitle As String
        Get
            Return (_LeftAxisTitle)
        End Get
        Set(ByVal value As String)
            _LeftAxisTitle = value
        End Set
    End Property

    Property LeftAxisIsLog As Boolean
        Get
            Return (_LeftAxisIsLog)
        End Get
        Set(value As Boolean)
            _LeftAxisIsLog = value
        End Set
    End Property

    Property RightAxisTitle As String
        Get
            Return (_RightAxisTitle)
        End Get
        Set(ByVal value As String)
            _RightAxisTitle = value
        End Set
    End Property

    Property RightAxisIsLog As Boolean
        Get
            Return (_RightAxisIsLog)
        End Get
        Set(value As Boolean)
            _RightAxisIsLog = value
        End Set
    End Property

    Property CntUnits As CountUnits
        Get
            Return (_CntUnits)
        End Get
        Set(value As CountUnits)
            _CntUnits = value
        End Set
    End Property

    Property TempUnits As TemperatureUnits
        Get
            Return (_TempUnits)
        End Get
        Set(value As TemperatureUnits)
            _TempUnits = value
        End Set
    End Property

    Property SampleTime As Integer
        Get
            Return (_SampleTime)
        End Get
        Set(value As Integer)
            _SampleTime = value
        End Set
    End Property

    Property HoldTime As Integer
        Get
            Return (_HoldTime)
        End Get
        Set(value As Integer)
            _HoldTime = value
        End Set
    End Property

    Property XAxisRange As Integer
        Get
            Return (_XAxisRange)
        End Get
        Set(value As Integer)
            _XAxisRange = value
        End Set
    End Property

    Property IPAddress As String
        Get
            Return (_IPAddress)
        End Get
        Set(value As String)
            _IPAddress = value
        End Set
    End Property

    Property IPPort As Integer
        Get
            Return (_IPPort)
        End Get
        Set(value As Integer)
            _IPPort = value
        End Set
    End Property

    Property ComLink As ComLink
        Get
            Return (_ComLink)
        End Get
        Set(value As ComLink)
            _ComLink = value
        End Set
    End Property

End Class

''' <summary>
''' Its list-valued series are indexed by enum position: the four count lists by TraceNames and
''' TempTraces by TemperatureUnits.
''' </summary>
<Serializable()>
Public Class TraceData
    ''' <summary>
    ''' Enum.GetValues returns the ten TraceNames values in declaration order. XmlIgnore keeps this
    ''' helper array out of XML output.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()>
    Public TraceIndexes As System.Array = [Enum].GetValues(GetType(TraceNames))
    ''' <summary>
    ''' Holds the two TemperatureUnits values, which fix the size of TempTraces.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()>
    Private TempIndexes As System.Array = [Enum].GetValues(GetType(TemperatureUnits))


    ''' <summary>
    ''' Replaces every list with new empty objects instead of emptying the old ones. A chart curve
    ''' still bound to an earlier PointPairList therefore keeps its old points and has to be bound
    ''' to the new objects.
    ''' </summary>
    Public Sub Clear()
        _SumCounts = New List(Of ZedGraph.PointPairList)
        _SumCountsFt3 = New List(Of ZedGraph.PointPairList)
        _SumCountsM3 = New List(Of ZedGraph.PointPairList)
        _PM = New List(Of ZedGraph.PointPairList)
        ' Adds one empty series per TraceNames value, so a series is reached by the enum's number.
        ' For example, SumCounts(TraceNames.Ch3) is index 2. The Temp, RH, CO2 and TVOC slots
        ' exist in these lists too.
        For Each index As Integer In TraceIndexes
            _SumCounts.Add(New ZedGraph.PointPairList)
            _SumCountsFt3.Add(New ZedGraph.PointPairList)
            _SumCountsM3.Add(New ZedGraph.PointPairList)
            _PM.Add(New ZedGraph.PointPairList)
        Next

        _TempTraces = New List(Of ZedGraph.PointPairList)
        ' Index 0 is Fahrenheit and index 1 is Celsius, following the TemperatureUnits order.
        For Each index As Integer In TempIndexes
            _TempTraces.Add(New ZedGraph.PointPairList)
        Next
        _RhTrace = New ZedGraph.PointPairList
        _Co2Trace = New ZedGraph.PointPairList
        _TvocTrace = New ZedGraph.PointPairList

        _Annotations = New List(Of AnnotationObj)
    End Sub

    Private _SumCounts As List(Of ZedGraph.PointPairList)
    Property SumCounts() As List(Of ZedGraph.PointPairList)
        Get
            Return (_SumCounts)
        End Get
        Set(ByVal value As List(Of ZedGraph.PointPairList))
            _SumCounts = value
        End Set
    End Property

    Private _SumCountsFt3 As List(Of ZedGraph.PointPairList)
    Property SumCountsFt3() As List(Of ZedGraph.PointPairList)
        Get
            Return (_SumCountsFt3)
        End Get
        Set(ByVal value As List(Of ZedGraph.PointPairList))
            _SumCountsFt3 = value
        End Set
    End Property

    Private _SumCountsM3 As List(Of ZedGraph.PointPairList)
    Property SumCountsM3() As List(Of ZedGraph.PointPairList)
        Get
            Return (_SumCountsM3)
        End Get
        Set(ByVal value As List(Of ZedGraph.PointPairList))
            _SumCountsM3 = value
        End Set
    End Property

    Private _PM As List(Of ZedGraph.PointPairList)
    Property PM() As List(Of ZedGraph.PointPairList)
        Get
            Return (_PM)
        End Get
        Set(ByVal value As List(Of ZedGraph.PointPairList))
            _PM = value
        End Set
    End Property

    Private _TempTraces As List(Of ZedGraph.PointPairList)
    Property TempTraces() As List(Of ZedGraph.PointPairList)
        Get
            Return (_TempTraces)
        End Get
        Set(ByVal value As List(Of ZedGraph.PointPairList))
            _TempTraces = value
        End Set
    End Property

    Private _RhTrace As ZedGraph.PointPairList
    Property RhTrace() As ZedGraph.PointPairList
        Get
            Return (_RhTrace)
        End Get
        Set(ByVal value As ZedGraph.PointPairList)
            _RhTrace = value
        End Set
    End Property

    Private _Co2Trace As ZedGraph.PointPairList
    Property Co2Trace() As ZedGraph.PointPairList
        Get
            Return (_Co2Trace)
        End Get
        Set(ByVal value As ZedGraph.PointPairList)
            _Co2Trace = value
        End Set
    End Property


    Private _TvocTrace As ZedGraph.PointPairList
    Property TvocTrace() As ZedGraph.PointPairList
        Get
            Return (_TvocTrace)
        End Get
        Set(ByVal value As ZedGraph.PointPairList)
            _TvocTrace = value
        End Set
    End Property

    Private _Annotations As List(Of AnnotationObj)
    Property Annotations() As List(Of AnnotationObj)
        Get
            Return (_Annotations)
        End Get
        Set(ByVal value As List(Of AnnotationObj))
            _Annotations = value
        End Set
    End Property


End Class
