Imports ClassLibrary

''' <summary>
''' One real-time graph: its setup and its traces. Saved and loaded as a whole (*.ppcd) with
''' XmlSerializer.
''' </summary>
<Serializable()>
Public Class ChartData
    Private _ChartSetup As ChartSetup
    Private _TraceData As New TraceData

    ''' <summary>
    ''' For XmlSerializer.
    ''' </summary>
    Sub New()
        _ChartSetup = New ChartSetup(Nothing)
    End Sub

    ''' <summary>
    ''' Takes a copy of cs (a default setup for Nothing), so edits here do not reach the saved
    ''' settings.
    ''' </summary>
    Sub New(ByVal cs As ChartSetup)
        _ChartSetup = New ChartSetup(cs)
    End Sub

    Property ChartSetup As ChartSetup
        Get
            Return _ChartSetup
        End Get
        Set(value As ChartSetup)
            _ChartSetup = value
        End Set
    End Property

    Property TraceData As TraceData
        Get
            Return _TraceData
        End Get
        Set(value As TraceData)
            _TraceData = value
        End Set
    End Property

    Public Sub ClearTraceData()
        _TraceData.Clear()
    End Sub

    ''' <summary>
    ''' True when any trace holds a point.
    ''' </summary>
    Public Function HasData() As Boolean
        If _TraceData.SumCounts Is Nothing Then Return False
        For Each list In _TraceData.SumCounts.Concat(_TraceData.SumCountsFt3).Concat(_TraceData.SumCountsM3).Concat(_TraceData.PM).Concat(_TraceData.TempTraces)
            If list.Count > 0 Then Return True
        Next
        Return _TraceData.RhTrace.Count > 0 OrElse _TraceData.Co2Trace.Count > 0 OrElse _TraceData.TvocTrace.Count > 0
    End Function

    ''' <summary>
    ''' Seconds the time axis spans: one sample and hold cycle per axis step.
    ''' </summary>
    Public Function TimeRangeSeconds() As Integer
        Return (_ChartSetup.SampleTime + _ChartSetup.HoldTime) * _ChartSetup.XAxisRange
    End Function
End Class
