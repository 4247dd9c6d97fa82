Imports ZedGraph

Public Class ChartRT

    Private zgc As ZedGraph.ZedGraphControl
    Private myPane As ZedGraph.GraphPane
    Dim chColors As New ArrayList

    Public Sub New(ByVal zgcontrol As ZedGraphControl, _
                   ByVal Title As String, _
                   ByVal YAxisTitle As String, _
                   ByVal Y2AxisTitle As String, _
                   ByVal timeRngSec As Integer)

        zgc = zgcontrol
        myPane = zgc.GraphPane
        myPane.Title.Text = Title
        myPane.YAxis.Title.Text = YAxisTitle
        myPane.Y2Axis.Title.Text = Y2AxisTitle
        myPane.XAxis.Title.Text = "Time (Seconds)"

        chColors.Add(Color.Green)
        chColors.Add(Color.Red)
        chColors.Add(Color.Blue)
        chColors.Add(Color.LimeGreen)
        chColors.Add(Color.PaleVioletRed)
        chColors.Add(Color.BlueViolet)
        chColors.Add(Color.Black)
        chColors.Add(Color.Gray)
        chColors.Add(Color.Black)

        ' Tell ZedGraph to calculate the axis ranges
        zgc.AxisChange()
    End Sub
    ''' <summary>
    ''' Autoscale first so Max and Min fit the data, then widen the range around its midpoint to at
    ''' least minRng. For data from 10 to 12 with minRng 10, the midpoint is 11 and the scale
    ''' becomes 6 to 16.
    ''' </summary>
    Public Sub SetYScale(ByVal axis As Axis, ByVal minRng As Double)
        axis.Scale.MinAuto = True
        axis.Scale.MaxAuto = True
        zgc.AxisChange()

        Dim range As Double = axis.Scale.Max - axis.Scale.Min

        If range < (minRng) Then
            Dim m As Double = (axis.Scale.Max + axis.Scale.Min) / 2
            axis.Scale.Max = m + (minRng) / 2
            axis.Scale.Min = m - (minRng) / 2
        End If
        ' Recalculate the ticks for the Max and Min set by hand.
        zgc.AxisChange()
        zgc.Invalidate()
    End Sub
    Public Sub UpdateXAxis(ByVal time As Object, ByVal timeRng As Object)
        'Update the Scale
        Dim chartScale1 As Scale = zgc.GraphPane.XAxis.Scale
        ' When time passes the current Max, the window scrolls to end at time. With time 45 and
        ' timeRng 30 it shows 15 to 45; otherwise it shows 0 to timeRng.
        If time > chartScale1.Max Then
            chartScale1.Max = time
        Else
            chartScale1.Max = timeRng ' testing - putting this here eleiminates the rt time + 5s blank msg on the x axis
        End If
        chartScale1.Min = chartScale1.Max - (timeRng)

        'Make sure the Y axis is rescaled to accommodate actual data
        zgc.AxisChange()
        ' Force a redraw
        zgc.Invalidate()
    End Sub

End Class
