''' <summary>
''' Sets up a ZedGraphControl for plotting over clock time and keeps its Y axes readable. The
''' constructor sets the titles, a date X axis, linear left and right Y axes with 20% grace,
''' point-value tooltips and a top-centered legend, then recalculates and repaints. UpdateAxis runs
''' MinYRange on both Y axes, auto-scaling each one and widening any span under 10 units.
''' </summary>
Public Class RTChart
    Private zgc As ZedGraph.ZedGraphControl
    Private myPane As ZedGraph.GraphPane

    Public Sub New(zgcontrol As ZedGraph.ZedGraphControl,
                   Title As String,
                   YAxisTitle As String,
                   Y2AxisTitle As String,
                   timeRngSec As Integer)

        zgc = zgcontrol

        myPane = zgc.GraphPane

        'set labels
        myPane.Title.Text = Title
        myPane.YAxis.Title.Text = YAxisTitle
        myPane.Y2Axis.Title.Text = Y2AxisTitle

        'set x axis
        myPane.XAxis.Type = ZedGraph.AxisType.Date
        myPane.XAxis.Title.Text = ""
        myPane.XAxis.Scale.Format = "hh:mm:ss tt"
        myPane.XAxis.Scale.MajorUnit = ZedGraph.DateUnit.Minute
        myPane.XAxis.Scale.MinorUnit = ZedGraph.DateUnit.Minute
        myPane.XAxis.Scale.FontSpec.Size = 9.0F
        'specify major tics
        myPane.YAxis.MajorTic.IsOpposite = False
        myPane.YAxis.MinorTic.IsOpposite = False
        myPane.Y2Axis.MajorTic.IsOpposite = False
        myPane.Y2Axis.MinorTic.IsOpposite = False

        'specify y-axis and y2-axis scales
        myPane.YAxis.Type = ZedGraph.AxisType.Linear
        myPane.YAxis.Scale.Format = "N0"
        myPane.YAxis.Scale.MagAuto = False

        myPane.Y2Axis.Type = ZedGraph.AxisType.Linear
        myPane.Y2Axis.Scale.Format = "N1"
        myPane.Y2Axis.Scale.MagAuto = False

        'set grace percentage
        myPane.YAxis.Scale.MinGrace = 0.2
        myPane.YAxis.Scale.MaxGrace = 0.2
        myPane.Y2Axis.Scale.MinGrace = 0.2
        myPane.Y2Axis.Scale.MaxGrace = 0.2

        zgc.IsShowPointValues = True
        zgc.PointDateFormat = "G"
        zgc.PointValueFormat = "0.00"

        myPane.Legend.Position = ZedGraph.LegendPos.TopCenter
        zgc.AxisChange()
        zgc.Invalidate()
    End Sub

    ''' <summary>
    ''' Auto scaling is switched back on first, so each call starts from the current data and not
    ''' from a window set earlier. A span under 10 is replaced by a window 10 wide around its
    ''' midpoint, with the minimum held at 0. An auto range of 20 to 22 becomes 16 to 26, while 1 to
    ''' 3 becomes 0 to 7.
    ''' </summary>
    Sub MinYRange(ax As ZedGraph.Axis)
        ax.Scale.MaxAuto = True
        ax.Scale.MinAuto = True
        zgc.AxisChange()

        Dim yMax As Double = ax.Scale.Max
        Dim yMin As Double = ax.Scale.Min
        Dim yRange As Double = yMax - yMin
        Dim Yrng As Integer = 10

        If yRange < Yrng Then
            Dim yMid As Double = yMin + (yRange / 2.0)
            ax.Scale.Max = yMid + (Yrng / 2.0)
            ax.Scale.Min = yMid - (Yrng / 2.0)
            ax.Scale.Min = Math.Max(ax.Scale.Min, 0.0)
            zgc.AxisChange()
        End If

    End Sub

    Public Sub UpdateAxis(Optional time As ZedGraph.XDate = Nothing,
                          Optional timeRngSec As Integer = Nothing,
                          Optional initScale As Boolean = True)

        MinYRange(zgc.GraphPane.YAxis)
        MinYRange(zgc.GraphPane.Y2Axis)
        zgc.Invalidate()
    End Sub
End Class
