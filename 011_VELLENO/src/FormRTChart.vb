' Polls an instrument for particle-count and environmental readings over USB or Modbus TCP, plots
' them live in a ZedGraph chart, saves and loads the chart as XML, and can append each sample to a
' CSV log. StartSampling configures the instrument and enables TimerGetData. Each tick calls
' GetNewTCPSample or GetNewUSBSample, which take a sample only when the instrument's record count
' has moved past OldRecordCount. The new sample is appended to the point lists in chartData,
' written as one CSV row, and the chart is redrawn. CreateChart must be rerun whenever chartData
' or its setup is replaced, because it rebuilds every curve and annotation from them. dirtyData
' drives the save prompts in closing, loading and starting.
Imports System.IO
Imports System.Xml.Serialization
Imports ZedGraph
Imports ClassLibrary
Imports Modbus
Public Class FormRTChart

    ''' <summary>
    ''' Chart wrapper rebuilt by CreateChart; UpdateAxis is called on it after every change to the
    ''' plotted data.
    ''' </summary>
    Private myChart As RTChart
    ''' <summary>
    ''' Created in StartSampling for the TCP link only; StopSampling closes its port.
    ''' </summary>
    Private mbTcp As TcpClientConnect
    ''' <summary>
    ''' Untyped, so Modbus calls are late-bound; built on mbTcp's client in StartSampling and
    ''' disposed in StopSampling.
    ''' </summary>
    Private mbMaster
    ''' <summary>
    ''' Unit id passed to every Modbus read and write in this form.
    ''' </summary>
    Private mbSlaveId = 1
    ''' <summary>
    ''' Last record count read from the instrument; a tick records a sample only when the current
    ''' count differs, so the baseline taken at start keeps older records out.
    ''' </summary>
    Private OldRecordCount
    ''' <summary>
    ''' Written to the instrument's delay register when TCP sampling starts; the USB path sets its
    ''' own delay in the recipe.
    ''' </summary>
    Private DelayTimeSec = 3
    ''' <summary>
    ''' Set when samples, annotations or settings change and cleared after save, load or clear; the
    ''' Save/Discard prompts appear only while it is True and the chart has data.
    ''' </summary>
    Private dirtyData = False
    ''' <summary>
    ''' Shown in the title bar and offered as the default save name; reset to "NewGraph" for a fresh
    ''' graph.
    ''' </summary>
    Private OpenedFilename As String = "NewGraph"
    ''' <summary>
    ''' True only while LogDataWriter is open; every Log* method checks it, so the sampling code can
    ''' call them whether or not logging is on.
    ''' </summary>
    Private LogRtData = False
    Private chartData As ChartData 'The data for this chart
    Private ViewTimeSeconds
    ''' <summary>
    ''' Drag state: set by the mouse-down handler when it lands on a text object, read by
    ''' mouse-move, cleared by mouse-up and double-click.
    ''' </summary>
    Private DragAnnotation = False
    Private DragObj As TextObj
    ''' <summary>
    ''' Index of the dragged object in GraphObjList, which CreateChart keeps aligned with
    ''' chartData.TraceData.Annotations.
    ''' </summary>
    Private DragObjIdx As Integer = 0
    ''' <summary>
    ''' Retry count and delay passed to every USB command through SendUsbMsg.
    ''' </summary>
    Private Const USBRetries = 10
    Private Const USBRetryDelayMs = 220
#Region "Chart Control"

#Region "Initialize Chart"

    ''' <summary>
    ''' Rebuilds the whole chart from chartData. It creates one curve per trace, applies per-trace
    ''' label, colour, symbol and axis, restores annotations and resets the zoom. The sampling
    ''' routines later append to the same lists handed to AddCurve and only redraw.
    ''' </summary>
    Private Sub CreateChart()
        ' Converted to Integer. For example, a 10 s sample and 5 s hold with an axis range of 60
        ' give (10 + 5) * 60 = 900.
        Dim secPerPixel As Integer = (chartData.ChartSetup.SampleTime + chartData.ChartSetup.HoldTime) * chartData.ChartSetup.XAxisRange
        myChart = New RTChart(zg, chartData.ChartSetup.ChartTitle, chartData.ChartSetup.LeftAxisTitle, chartData.ChartSetup.RightAxisTitle, secPerPixel)
        ' OpenedFilename must be set before this call for the title to show the right name;
        ' StartSampling and ButtonClear rely on that order.
        Me.Text = "Real-Time Graph - " & OpenedFilename
        ' Both lists are cleared first so rebuilding after a settings change or file load does not
        ' duplicate curves or annotations.
        zg.GraphPane.CurveList.Clear()
        zg.GraphPane.GraphObjList.Clear()
        ' set traces
        For Each TName As TraceNames In chartData.TraceData.TraceIndexes
            Dim TDr As DataRow = chartData.ChartSetup.TraceSettings.Rows(TName)
            Dim plist As PointPairList
            Select Case TName
                Case TraceNames.Ch1, TraceNames.Ch2, TraceNames.Ch3, TraceNames.Ch4, TraceNames.Ch5, TraceNames.Ch6
                    ' All four per-channel lists are filled on every sample, so changing the count
                    ' units in settings and rebuilding shows the full history in the new unit. An
                    ' unknown unit gives a curve with no points.
                    Select Case chartData.ChartSetup.CntUnits
                        Case CountUnits.RawCounts
                            plist = chartData.TraceData.SumCounts(TName)
                        Case CountUnits.CountPerCubicFoot
                            plist = chartData.TraceData.SumCountsFt3(TName)
                        Case CountUnits.CountsPerCubicMeter
                            plist = chartData.TraceData.SumCountsM3(TName)
                        Case CountUnits.PM
                            plist = chartData.TraceData.PM(TName)
                        Case Else
                            plist = Nothing
                    End Select
                Case TraceNames.Temp
                    ' TempUnits is used as the list index; the sampling code stores Fahrenheit at
                    ' index 0 and Celsius at index 1.
                    plist = chartData.TraceData.TempTraces(chartData.ChartSetup.TempUnits)
                Case TraceNames.RH
                    plist = chartData.TraceData.RhTrace
                Case TraceNames.Co2
                    plist = chartData.TraceData.Co2Trace
                Case TraceNames.TVOC
                    plist = chartData.TraceData.TvocTrace
                Case Else
                    plist = Nothing
            End Select
            ' Circle is only a starting symbol; the TSymbol setting below replaces it.
            Dim mycurve As LineItem = zg.GraphPane.AddCurve(TDr.Field(Of String)("TLabel"), plist, TDr.Field(Of ColorData)("TColor")._Color, SymbolType.Circle)
            mycurve.Line.Width = 2
            mycurve.Symbol.Size = 5
            ' Any symbol name not listed, including an empty one, draws the line without symbols.
            Select Case TDr.Field(Of String)("TSymbol")
                Case "Square"
                    mycurve.Symbol.Type = SymbolType.Square
                Case "Diamond"
                    mycurve.Symbol.Type = SymbolType.Diamond
                Case "Triangle"
                    mycurve.Symbol.Type = SymbolType.Triangle
                Case "Circle"
                    mycurve.Symbol.Type = SymbolType.Circle
                Case "XCross"
                    mycurve.Symbol.Type = SymbolType.XCross
                Case "Plus"
                    mycurve.Symbol.Type = SymbolType.Plus
                Case "Star"
                    mycurve.Symbol.Type = SymbolType.Star
                Case "TriangleDown"
                    mycurve.Symbol.Type = SymbolType.TriangleDown
                Case "HDash"
                    mycurve.Symbol.Type = SymbolType.HDash
                Case "VDash"
                    mycurve.Symbol.Type = SymbolType.VDash
                Case Else
                    mycurve.Symbol.Type = SymbolType.None
            End Select
            ' Left keeps the default Y axis. Right moves the curve to Y2. None hides the curve and
            ' its legend entry, but its data is still collected and saved.
            Select Case TDr.Field(Of String)("TAxis")
                Case TraceAxis.Left.ToString
                Case TraceAxis.Right.ToString
                    mycurve.IsY2Axis = True
                    zg.GraphPane.Y2Axis.IsVisible = True
                Case TraceAxis.None.ToString
                    mycurve.IsVisible = False
                    mycurve.Label.IsVisible = False
                Case Else
            End Select
        Next
        ' Overrides the visibility set in the loop, so Y2 shows only once a right-axis curve
        ' actually has points; a freshly cleared chart hides it even when right-axis traces exist.
        zg.GraphPane.Y2Axis.IsVisible = AnyY2Data()
        If chartData.ChartSetup.LeftAxisIsLog Then
            zg.GraphPane.YAxis.Type = AxisType.Log
        End If
        ' Particulate-matter values are often below 1, so at least one decimal place keeps axis
        ' labels distinct.
        If chartData.ChartSetup.CntUnits = CountUnits.PM Then 'force at least 1 decimal digit
            zg.GraphPane.YAxis.Scale.Format = "N1"
        End If
        ' set annotations
        For Each OAnno As AnnotationObj In chartData.TraceData.Annotations
            zg.GraphPane.GraphObjList.Add(OAnno.TextObj)
        Next

        ' reset timeaxis
        ViewTimeSeconds = chartData.TimeRangeSeconds
        zg.IsAutoScrollRange = True
        zg.IsShowHScrollBar = True
        ' Zooms fully out, then returns both X limits to auto so the time axis grows as samples
        ' arrive.
        zg.ZoomOutAll(zg.GraphPane)

        zg.GraphPane.XAxis.Scale.MinAuto = True 'allow scaling
        zg.GraphPane.XAxis.Scale.MaxAuto = True
        myChart.UpdateAxis(Nothing, 0, True)
    End Sub

    ' true if any y2 curve has data
    Public Function AnyY2Data() As Boolean
        ' see if any y2 data exists
        Dim Y2DataExists As Boolean = False
        Dim lineitem As LineItem
        For Each lineitem In zg.GraphPane.CurveList
            If lineitem.IsY2Axis Then
                If lineitem.Points.Count > 0 Then
                    Y2DataExists = True
                    Exit For
                End If
            End If
        Next
        Return Y2DataExists
    End Function

#End Region

#Region "Control"

#Region "Form Control"

    ''' <summary>
    ''' Creates and stores a default setup on first run, then starts with an empty data container
    ''' built from the stored setup and draws an empty chart.
    ''' </summary>
    Private Sub FormRTChart_Load(sender As Object, e As EventArgs) Handles Me.Load
        Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        If My.Settings.RTChartSetup Is Nothing Then
            My.Settings.RTChartSetup = New ChartSetup(Nothing)
        End If
        chartData = New ChartData(My.Settings.RTChartSetup) ' create new data container
        chartData.ClearTraceData()
        CreateChart()
    End Sub
    ''' <summary>
    ''' The dialog is given chartData.ChartSetup itself. On OK the chart is rebuilt from the edited
    ''' setup and the graph counts as changed. Any exception from the dialog or the rebuild is shown
    ''' rather than propagated.
    ''' </summary>
    Private Sub ButtonSettings_Click(sender As Object, e As EventArgs) Handles ButtonSettings.Click
        Using newChartSettings As New FormRTChartSettings(chartData.ChartSetup)
            Try
                If newChartSettings.ShowDialog() = DialogResult.OK Then
                    CreateChart()
                    dirtyData = True
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' LogEnd is called again by FormClosing, and its LogRtData guard makes the second call do
    ''' nothing.
    ''' </summary>
    Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonClose.Click
        LogEnd()
        Me.Close()
    End Sub

    ''' <summary>
    ''' The log is closed before any prompt. The close is cancelled when the user picks Cancel or
    ''' when a chosen save does not complete. Sampling is stopped only if the form really closes.
    ''' </summary>
    Private Sub FormRTChart_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        LogEnd()
        If chartData.HasData And dirtyData Then
            Select Case MessageBox.Show("Save Data?", "Closing", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                Case DialogResult.Yes
                    If Not SaveData() Then
                        e.Cancel = True
                    Else
                        e.Cancel = False
                    End If
                Case DialogResult.No
                    e.Cancel = False
                Case DialogResult.Cancel
                    e.Cancel = True
            End Select
        End If
        If Not e.Cancel Then
            StopSampling()
        End If
    End Sub

    Private Sub ButtonSave_Click(sender As Object, e As EventArgs) Handles ButtonSave.Click
        SaveData()
    End Sub

    ''' <summary>
    ''' Asks before discarding unsaved data. It then deserializes the chosen file into a new
    ''' ChartData, using the current instance's runtime type, and rebuilds the chart.
    ''' </summary>
    Private Sub ButtonLoad_Click(sender As Object, e As EventArgs) Handles ButtonLoad.Click
        If chartData.HasData And dirtyData Then
            If MessageBox.Show("Discard current graph?", "Current Graph Will Be Discarded", MessageBoxButtons.OKCancel) = DialogResult.Cancel Then
                Exit Sub
            End If
        End If
        ' Opens the dialog in the folder of the last file used, if that file still exists.
        If File.Exists(My.Settings.lastOpenedFile) Then
            OpenFileDialog1.InitialDirectory = Path.GetDirectoryName(My.Settings.lastOpenedFile)
        End If
        OpenFileDialog1.CheckFileExists = True
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter = "Graph data file (*.ppcd)|*.ppcd|All files (*.*)|*.*"
        If OpenFileDialog1.ShowDialog = DialogResult.OK Then
            Dim fname As String = OpenFileDialog1.FileName
            My.Settings.lastOpenedFile = fname
            Using reader = New StreamReader(fname)
                ' Sampling is stopped before the old data is replaced so no timer tick writes into
                ' a container that is being swapped.
                StopSampling() ' stop sampling
                Try
                    ' de-serialize data in from file into chart_data and create chart
                    Dim typeChartData = chartData.GetType()
                    Dim serializer As New XmlSerializer(typeChartData)
                    ' On a read error the assignment never happens, so the previous chartData,
                    ' title and dirty state are left as they were.
                    chartData = serializer.Deserialize(reader)
                Catch ex As Exception
                    MessageBox.Show("Error Reading Graph Data, Try Another File")
                    Exit Sub
                End Try

            End Using
            OpenedFilename = Path.GetFileName(fname)
            Me.Text = "Real-Time Graph - " & OpenedFilename
            CreateChart()
            ' A freshly loaded file matches its disk copy, so no save prompt is needed until
            ' something changes.
            dirtyData = False
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the data was actually written. It returns False if the dialog is
    ''' cancelled or serialization fails. Closing and StartSampling use that result to abort.
    ''' </summary>
    Private Function SaveData()
        Dim fname As String
        Dim SaveCompleted = False
        If File.Exists(My.Settings.lastOpenedFile) Then
            SaveFileDialog1.InitialDirectory = Path.GetDirectoryName(My.Settings.lastOpenedFile)
        End If
        SaveFileDialog1.CheckFileExists = False
        ' The current name is offered as the default, so a loaded file can be saved back over
        ' itself.
        SaveFileDialog1.FileName = OpenedFilename
        SaveFileDialog1.Filter = "Graph data file (*.ppcd)|*.ppcd"
        If SaveFileDialog1.ShowDialog = DialogResult.OK Then
            fname = SaveFileDialog1.FileName
            My.Settings.lastOpenedFile = fname
            Using writer = New StreamWriter(fname)
                Try
                    ' serialize chart data out to file
                    Dim typeChartData = chartData.GetType()
                    Dim serializer As New XmlSerializer(typeChartData)
                    serializer.Serialize(writer, chartData)
                    OpenedFilename = Path.GetFileName(fname)
                    Me.Text = "Real-Time Graph - " & OpenedFilename
                    ' The name, title and dirty flag change only after Serialize succeeds, so a
                    ' failed write leaves the graph marked unsaved.
                    dirtyData = False ' this file has all saved data
                    SaveCompleted = True
                Catch ex As Exception
                    MessageBox.Show("Error Saving Graph Data")
                End Try
            End Using
        End If
        Return SaveCompleted
    End Function

#End Region

#Region "Start / Stop"

    ''' <summary>
    ''' The picture box Tag holds the state: "Start" means idle, "Stop" means sampling is running.
    ''' </summary>
    Private Sub PictureBoxStartStop_Click(sender As Object, e As EventArgs) Handles PictureBoxStartStop.Click
        If PictureBoxStartStop.Tag = "Start" Then
            StartSampling()
        Else
            StopSampling()
        End If
    End Sub

    ''' <summary>
    ''' Sends one USB command through SendCommandWait with the retry settings above and returns
    ''' whether it succeeded.
    ''' </summary>
    Private Function SendUsbMsg(msg As NetUsb.MESSAGES) As Boolean
        '-Send usb message and wait. Max tries is USBRetries-
        Static aborted = False
        Dim success As Boolean = False
        If aborted Then
            Return False
        End If
        success = FormUploadFirmware.SendCommandWait(msg, NetUsb.NET_NODES.UCID_HHGUI, USBRetries, USBRetryDelayMs)
        If Not success AndAlso msg = NetUsb.MESSAGES.ACMD_GUI_STOP_SAMPLING Then
            aborted = True 'Don't try to stop sampling again if we failed the first time (COM port is probably gone)
            Return False
        End If
        Return success 'return usb-send status
    End Function
    ''' <summary>
    ''' Disables the poll timer first so no tick runs while the link is being shut down. It tells
    ''' the instrument to stop over whichever link is configured, then resets the button and view if
    ''' sampling was running. It is safe to call when idle; StartSampling and every error path call
    ''' it.
    ''' </summary>
    Private Sub StopSampling()
        If chartData.ChartSetup.ComLink = ComLink.USB Then
            TimerGetData.Enabled = False '[StopSampling]
            ' The stop command is sent only while a USB device is attached; otherwise there is
            ' nothing to talk to.
            If (FormMainVELLENO.UsbDevice.SpecifiedDevice IsNot Nothing) Then
                SendUsbMsg(NetUsb.MESSAGES.ACMD_GUI_STOP_SAMPLING)
            End If
        Else
            TimerGetData.Enabled = False '[StopSampling]
            If (mbMaster IsNot Nothing) Then 'stop sampling
                Try
                    ' Writing 0 to the start/stop register stops sampling. A failure is only
                    ' written to the console so the rest of the shutdown still runs, and the
                    ' master is disposed either way.
                    mbMaster.WriteMultipleRegisters(mbSlaveId, mbRegisters.SamplingStartStop, ModBusUtilities.ToRegs(CUShort(0)))
                Catch ex As Exception
                    Console.WriteLine(ex.Message())
                Finally
                    mbMaster.dispose()
                End Try
            End If
            If mbTcp IsNot Nothing Then ' stop connection
                mbTcp.ClosePort()
            End If
        End If
        ' Only a running session resets the button and view. Calling this from StartSampling on an
        ' idle form therefore leaves the zoom alone.
        If PictureBoxStartStop.Tag = "Stop" Then 'Stop sampling, reset button
            PictureBoxStartStop.Tag = "Start" '[StopSampling]
            PictureBoxStartStop.Image = My.Resources.StartImg
            zg.ZoomOutAll(zg.GraphPane)
            ' With more than one raw-count point in trace 0, the X axis is fitted from its first
            ' to its last timestamp. For example, points at 10:00:00 and 10:05:00 give a
            ' five-minute window.
            If chartData.HasData() AndAlso chartData.TraceData.SumCounts(0).Count > 1 Then
                zg.GraphPane.XAxis.Scale.Min = chartData.TraceData.SumCounts(0).First.X
                zg.GraphPane.XAxis.Scale.Max = chartData.TraceData.SumCounts(0).Last.X
                myChart.UpdateAxis(Nothing, 0, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stops any running session and offers to save unsaved data (Cancel or a failed save aborts).
    ''' It then clears the traces and configures and starts the instrument over the selected link.
    ''' The poll timer is enabled only after the start commands succeed.
    ''' </summary>
    Private Sub StartSampling()
        Dim dr As DialogResult
        StopSampling() 'stop any current processes

        'If Not newdata Load saved data?
        If chartData.HasData() And dirtyData Then
            dr = MessageBox.Show(Me, "Save Graph Data?", "Start Sampling", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Select Case dr
                Case DialogResult.Cancel
                    Return
                Case DialogResult.Yes
                    If Not SaveData() Then
                        Exit Sub
                    End If
                Case DialogResult.No

            End Select
        End If
        ' Set before CreateChart so the rebuilt title reads "NewGraph".
        OpenedFilename = "NewGraph"

        'new data
        chartData.ClearTraceData()
        CreateChart()

        If chartData.ChartSetup.ComLink = ComLink.USB Then
            If (FormMainVELLENO.UsbDevice.SpecifiedDevice Is Nothing) Then  'Not connected to USB
                MessageBox.Show("Attach Device to USB port", "USB Device Not Connected", MessageBoxButtons.OK)
            Else
                ' Fills the shared default recipe, with sample and hold times from the chart setup
                ' and a 3-second delay, before it is sent with ACMD_GUI_RECIPE_SET.
                With GuiMessages.defaultRecipe
                    .recipeIdx = 0
                    .cyclesCnt = 0
                    .delaySec = 3
                    .sampleSec = chartData.ChartSetup.SampleTime
                    .useSampleVolume = 0
                    .holdSec = chartData.ChartSetup.HoldTime
                    .sampleMode = 0
                    .alarmEnable = 0
                End With

                ' The record-count request doubles as a liveness check. If it fails, the session
                ' is stopped and the user is told a firmware update is needed.
                If Not SendUsbMsg(NetUsb.MESSAGES.ACMD_GUI_RECORD_CNT_GET) Then 'Make sure USB port is responding
                    StopSampling()
                    MessageBox.Show("Instrument firmware update is required to use this feature" + vbCrLf + "Contact Customer Service", "Firmware Update Required", MessageBoxButtons.OK)
                    Exit Sub
                End If
                ' The reply leaves the current count in GuiMessages.mbRecCnt; keeping it as the
                ' baseline means only records made after this point are plotted.
                OldRecordCount = GuiMessages.mbRecCnt
                SendUsbMsg(NetUsb.MESSAGES.ACMD_GUI_RECIPE_SET)
                SendUsbMsg(NetUsb.MESSAGES.ACMD_GUI_START_SAMPLING)
                PictureBoxStartStop.Tag = "Stop"
                PictureBoxStartStop.Image = My.Resources.StopImg
                ' Polls every 500 ms; a point is added only when the instrument's record count has
                ' moved on, not on every tick.
                TimerGetData.Interval = 500
                TimerGetData.Enabled = True
            End If
        Else
            ' open TCP port
            mbTcp = New TcpClientConnect(chartData.ChartSetup.IPAddress, chartData.ChartSetup.IPPort)
            ' On a failed connection StopSampling closes the half-open port before the user is
            ' told what to check.
            If Not mbTcp.IsConnected Then
                StopSampling()
                MessageBox.Show("The IP Address in Graph Settings must match the Instrument IP" + vbCrLf + "The Instrument's Modbus Mode must be set to 'TCP'" + vbCrLf + "Check Ethernet Cable", "Failed to Connect")
                Exit Sub
            End If

            'Modbus will handle the receive handshake
            ' create modbusMaster
            mbMaster = Modbus.Device.ModbusIpMaster.CreateIp(mbTcp.tcpClient)
            ' No retries and a 1.5-second read timeout, so a lost instrument fails fast. The
            ' timer-driven poll then stops sampling instead of blocking the UI thread.
            mbMaster.Transport.Retries = 0 'don't want to send retries 
            mbMaster.Transport.ReadTimeout = 1500 '1.5 second timeout

            ' read record count
            Try
                ' The record count spans two registers, combined into one 32-bit value and kept as
                ' the baseline.
                OldRecordCount = ModBusUtilities.RegsToUint32(mbMaster.ReadHoldingRegisters(mbSlaveId, mbRegisters.RecordCount, 2))

                ' start Recording after the delay
                mbMaster.WriteMultipleRegisters(mbSlaveId, mbRegisters.SamplingCycleCnt, ModBusUtilities.ToRegs(CUShort(0)))
                ' Cycle count, delay, sample time and hold time are written before the start
                ' register, so the instrument begins with the new parameters. Any failure in this
                ' block stops sampling and shows the message.
                mbMaster.WriteMultipleRegisters(mbSlaveId, mbRegisters.SamplingDelayTime, ModBusUtilities.ToRegs(CUInt(DelayTimeSec)))
                mbMaster.WriteMultipleRegisters(mbSlaveId, mbRegisters.SamplingSamplingTime, ModBusUtilities.ToRegs(CUInt(chartData.ChartSetup.SampleTime)))
                mbMaster.WriteMultipleRegisters(mbSlaveId, mbRegisters.SamplingHoldTime, ModBusUtilities.ToRegs(CUInt(chartData.ChartSetup.HoldTime)))
                mbMaster.WriteMultipleRegisters(mbSlaveId, mbRegisters.SamplingStartStop, ModBusUtilities.ToRegs(CUShort(1)))

                PictureBoxStartStop.Tag = "Stop"
                PictureBoxStartStop.Image = My.Resources.StopImg
                TimerGetData.Interval = 500
                TimerGetData.Enabled = True
            Catch ex As Exception
                StopSampling()
                MessageBox.Show(ex.Message)
            End Try
        End If
    End Sub

#End Region

#Region "USB Only"





#End Region

#Region "TCP Only"
    ''' <summary>
    ''' Runs on each TCP timer tick. When the record count has changed, it selects that record and
    ''' reads each enabled trace's value from it. It appends the values with a timestamp truncated
    ''' to whole seconds and writes the matching CSV row. Any Modbus error stops sampling and
    ''' reports the message.
    ''' </summary>
    Private Sub GetNewTCPSample()
        Dim Sum_counts, SumCountsFt3, SumCountsM3, Pm       'Get data using TCP
        Dim NewRecordCount
        Try
            NewRecordCount = ModBusUtilities.RegsToUint32(mbMaster.ReadHoldingRegisters(mbSlaveId, mbRegisters.RecordCount, 2))
            If NewRecordCount <> OldRecordCount Then
                'Modbus output RECORD_CNT_GET
                OldRecordCount = NewRecordCount
                'add points
                mbMaster.WriteMultipleRegisters(mbSlaveId, mbRegisters.RecordToRead, ModBusUtilities.ToRegs(CInt(NewRecordCount)))
                Dim xNow As New XDate(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, DateAndTime.Now.Hour, DateAndTime.Now.Minute, Int(DateAndTime.Now.Second))
                LogDataDateTime(xNow)
                ' Traces are read in TraceIndexes order, the same order LogHeader uses for
                ' columns, so each logged value lands under its own heading.
                For Each TName As TraceNames In chartData.TraceData.TraceIndexes
                    Dim yVal
                    Select Case TName
                        Case TraceNames.Ch1, TraceNames.Ch2, TraceNames.Ch3, TraceNames.Ch4, TraceNames.Ch5, TraceNames.Ch6  'One of the 6 optical sensors
                            ' Four register blocks (raw, per ft³, per m³, PM) each hold one
                            ' two-register float per channel at base + enum value * 2. A channel
                            ' with enum value 3 is therefore read at 11106, 11306, 11506 and
                            ' 11706.
                            Sum_counts = ModBusUtilities.RegsToSingle(mbMaster.ReadHoldingRegisters(mbSlaveId, 11100 + (TName * 2), 2))
                            chartData.TraceData.SumCounts(TName).Add(New PointPair(xNow, CDbl(Sum_counts)))
                            SumCountsFt3 = ModBusUtilities.RegsToSingle(mbMaster.ReadHoldingRegisters(mbSlaveId, 11300 + (TName * 2), 2))
                            chartData.TraceData.SumCountsFt3(TName).Add(New PointPair(xNow, CDbl(SumCountsFt3)))
                            SumCountsM3 = ModBusUtilities.RegsToSingle(mbMaster.ReadHoldingRegisters(mbSlaveId, 11500 + (TName * 2), 2))
                            chartData.TraceData.SumCountsM3(TName).Add(New PointPair(xNow, CDbl(SumCountsM3)))
                            Pm = ModBusUtilities.RegsToSingle(mbMaster.ReadHoldingRegisters(mbSlaveId, 11700 + (TName * 2), 2))
                            chartData.TraceData.PM(TName).Add(New PointPair(xNow, CDbl(Pm)))
                            LogDataCnts(CSng(Sum_counts), CSng(SumCountsFt3), CSng(SumCountsM3), CSng(Pm))
                        Case TraceNames.Temp 'temperature
                            yVal = mbMaster.ReadHoldingRegisters(mbSlaveId, mbRegisters.Temp, 1)
                            ' Readings at or above TMP_DEVICE_ERR are not plotted. A valid raw
                            ' value is tenths of a degree Celsius: for example, 235 becomes 23.5
                            ' °C, stored at index 1, and 74.3 °F, stored at index 0.
                            If yVal(0) < TMP_DEVICE_ERR Then
                                yVal = yVal(0) / 10
                                chartData.TraceData.TempTraces(1).Add(New PointPair(xNow, CDbl(yVal))) 'celsius
                                yVal = ((yVal * 9) / 5) + 32
                                chartData.TraceData.TempTraces(0).Add(New PointPair(xNow, CDbl(yVal))) 'fahrenheit 
                            End If
                            ' yVal is untyped, so this overload is picked at run time. It logs the
                            ' Fahrenheit Double after a valid reading, otherwise the raw register
                            ' array.
                            LogDataEnv(yVal)
                        Case TraceNames.RH 'rh
                            yVal = mbMaster.ReadHoldingRegisters(mbSlaveId, mbRegisters.Rh, 1)
                            ' RH values of 0 or 1 are not plotted, but they are still logged.
                            If yVal(0) > 1 Then
                                chartData.TraceData.RhTrace.Add(New PointPair(xNow, CDbl(yVal(0))))
                            End If
                            LogDataEnv(yVal)
                        Case TraceNames.Co2 'co2
                            yVal = mbMaster.ReadHoldingRegisters(mbSlaveId, mbRegisters.Co2, 1)
                            ' 65535 is not plotted. 65534 is plotted as 2000, and anything above
                            ' 5000 is clamped to 5000; for example, a reading of 6200 plots as
                            ' 5000.
                            If yVal(0) < 65535 Then
                                If yVal(0) = 65534 Then
                                    yVal(0) = 2000
                                ElseIf yVal(0) > 5000 Then
                                    yVal(0) = 5000
                                End If
                                chartData.TraceData.Co2Trace.Add(New PointPair(xNow, CDbl(yVal(0))))
                            End If
                            LogDataEnv(yVal)
                        Case TraceNames.TVOC 'tvoc
                            yVal = mbMaster.ReadHoldingRegisters(mbSlaveId, mbRegisters.Tvoc, 1)
                            ' Both 65534 and 65535 are skipped for TVOC.
                            If yVal(0) < 65534 Then
                                chartData.TraceData.TvocTrace.Add(New PointPair(xNow, CDbl(yVal(0))))
                            End If
                            ' Every enabled trace logs a value even when no point is plotted,
                            ' which keeps the CSV columns aligned with the header.
                            LogDataEnv(yVal)
                    End Select
                Next
                LogDataNewline()
                ' turn on y2 axis if any data and signal redraw
                zg.GraphPane.Y2Axis.IsVisible = AnyY2Data()
                myChart.UpdateAxis(Nothing, 0, True)
                ' After every new record the graph counts as changed, so closing or restarting
                ' will offer to save.
                dirtyData = True
            End If
        Catch ex As Exception
            StopSampling()
            MessageBox.Show(ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' USB version of the sample poll. It requests the record count and, when it has changed,
    ''' requests the current sample. It then reads each trace's value from GuiMessages.mbDr,
    ''' applying the same validity rules and unit conversions as the TCP path.
    ''' </summary>
    Public Sub GetNewUSBSample()

        Dim yVal
        Dim Xnow As XDate
        ' A device unplugged during sampling ends the session on the next tick rather than sending
        ' commands to nothing.
        If (FormMainVELLENO.UsbDevice.SpecifiedDevice Is Nothing) Then  'Not connected to USB
            StopSampling()
            MessageBox.Show("Attach Device to USB port", "USB Device Not Connected", MessageBoxButtons.OK)
            Exit Sub
        End If
        ' Refreshes GuiMessages.mbRecCnt, which is compared with the baseline below.
        SendUsbMsg(NetUsb.MESSAGES.ACMD_GUI_RECORD_CNT_GET)

        If GuiMessages.mbRecCnt <> OldRecordCount Then
            OldRecordCount = GuiMessages.mbRecCnt
            ' The values read in the loop below come from GuiMessages.mbDr, which this request
            ' refreshes.
            SendUsbMsg(NetUsb.MESSAGES.ACMD_GUI_SAMPLE_FOR_MODBUS_GET)
            Xnow = New XDate(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, DateAndTime.Now.Hour, DateAndTime.Now.Minute, Int(DateAndTime.Now.Second))
            LogDataDateTime(Xnow)
            For Each TName As TraceNames In chartData.TraceData.TraceIndexes
                Select Case TName
                    Case TraceNames.Ch1, TraceNames.Ch2, TraceNames.Ch3, TraceNames.Ch4, TraceNames.Ch5, TraceNames.Ch6  'One of the 6 optical sensors
                        chartData.TraceData.SumCounts(TName).Add(New PointPair(Xnow, CDbl(GuiMessages.mbDr.mbChData(TName).chSumCnt)))
                        chartData.TraceData.SumCountsFt3(TName).Add(New PointPair(Xnow, CDbl(GuiMessages.mbDr.mbChData(TName).chSumCntFt3)))
                        chartData.TraceData.SumCountsM3(TName).Add(New PointPair(Xnow, CDbl(GuiMessages.mbDr.mbChData(TName).chSumCntM3)))
                        chartData.TraceData.PM(TName).Add(New PointPair(Xnow, CDbl(GuiMessages.mbDr.mbChData(TName).chSumPM)))
                        LogDataCnts(GuiMessages.mbDr.mbChData(TName).chSumCnt, GuiMessages.mbDr.mbChData(TName).chSumCntFt3, GuiMessages.mbDr.mbChData(TName).chSumCntM3, GuiMessages.mbDr.mbChData(TName).chSumPM)
                    Case TraceNames.Temp
                        yVal = GuiMessages.mbDr.tempDecC
                        ' Same rule as the TCP path: raw tenths of a degree Celsius, skipped at or
                        ' above TMP_DEVICE_ERR, and stored as Celsius at index 1 and Fahrenheit at
                        ' index 0.
                        If yVal < TMP_DEVICE_ERR Then
                            yVal = yVal / 10
                            chartData.TraceData.TempTraces(1).Add(New PointPair(Xnow, CDbl(yVal))) 'celsius
                            yVal = ((yVal * 9) / 5) + 32
                            chartData.TraceData.TempTraces(0).Add(New PointPair(Xnow, CDbl(yVal))) 'fahrenheit 
                        End If
                        LogDataEnv(yVal)
                    Case TraceNames.RH
                        yVal = GuiMessages.mbDr.rh
                        If yVal > 1 Then
                            chartData.TraceData.RhTrace.Add(New PointPair(Xnow, CDbl(yVal)))
                        End If
                        LogDataEnv(yVal)
                    Case TraceNames.Co2 'co2
                        yVal = GuiMessages.mbDr.Co2
                        ' 65535 is skipped, 65534 is plotted as 2000, and values above 5000 are
                        ' clamped to 5000, matching the TCP path.
                        If yVal < 65535 Then
                            If yVal = 65534 Then
                                yVal = 2000
                            ElseIf yVal > 5000 Then
                                yVal = 5000
                            End If
                            chartData.TraceData.Co2Trace.Add(New PointPair(Xnow, CDbl(yVal)))
                        End If
                        LogDataEnv(yVal)
                    Case TraceNames.TVOC 'tvoc
                        yVal = GuiMessages.mbDr.tvoc
                        If yVal < 65534 Then
                            chartData.TraceData.TvocTrace.Add(New PointPair(Xnow, CDbl(yVal)))
                        End If
                        LogDataEnv(yVal)
                End Select
            Next
            LogDataNewline()

            ' turn on y2 axis if any data and signal redraw
            zg.GraphPane.Y2Axis.IsVisible = AnyY2Data()
            myChart.UpdateAxis(Nothing, 0, True)
            dirtyData = True
        End If

    End Sub

    ''' <summary>
    ''' Sends each tick to the configured link; any setting other than TCP uses the USB path.
    ''' </summary>
    Private Sub TimerGetData_Tick(sender As Object, e As EventArgs) Handles TimerGetData.Tick
        If chartData.ChartSetup.ComLink = ComLink.TCP Then
            GetNewTCPSample()
        Else
            GetNewUSBSample()
        End If
    End Sub

    ''' <summary>
    ''' After confirmation, stops sampling and replaces the data with an empty container built from
    ''' the stored setup. With nothing left to save, the dirty flag is cleared.
    ''' </summary>
    Private Sub ButtonClear_Click(sender As Object, e As EventArgs) Handles ButtonClear.Click
        If MessageBox.Show("Delete Graph Data?", "Clear Data", MessageBoxButtons.OKCancel) = DialogResult.OK Then
            StopSampling()
            chartData = New ChartData(My.Settings.RTChartSetup) ' create new data container
            chartData.ClearTraceData()
            OpenedFilename = "NewGraph"
            CreateChart()
            dirtyData = False
        End If
    End Sub

    ''' <summary>
    ''' Restores the full data range after the user has zoomed or panned.
    ''' </summary>
    Private Sub ButtonViewAll_Click(sender As Object, e As EventArgs) Handles ButtonViewAll.Click
        zg.ZoomOutAll(zg.GraphPane)
    End Sub

    Private Sub PictureBoxHelp_Click(sender As Object, e As EventArgs) Handles PictureBoxHelp.Click
        Using frm = New FormChartHelp
            frm.ShowDialog()
        End Using
    End Sub

#Region "Annotations"
    ''' <summary>
    ''' A double-click on an existing text annotation opens it for editing or deletion. Anywhere
    ''' else it opens the dialog to create a new annotation anchored at the clicked axis
    ''' coordinates.
    ''' </summary>
    Private Sub zg_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles zg.MouseDoubleClick
        Dim nearestObj As Object = Nothing
        Dim nearestIndex = Nothing
        Dim nearestCurve As CurveItem = Nothing
        Dim nearestPair As Object = Nothing
        Dim x As Double = 0
        Dim y As Double = 0
        Dim pt As New Point(e.X, e.Y)
        Dim val As PointPair
        zg.GraphPane.ReverseTransform(pt, x, y)
        val = New PointPair(x, y)
        ' Clears any drag state left by the mouse-down and mouse-up that make up the double-click.
        DragAnnotation = False

        ' check if clicking on a text object moves it.  Dblclick lets you change text and delete
        zg.GraphPane.FindNearestObject(pt, CreateGraphics, nearestObj, nearestIndex)

        If TypeOf nearestObj Is TextObj Then
            Dim OTextObj As TextObj = DirectCast(nearestObj, TextObj)

            Dim OAnnotationObj As AnnotationObj = Nothing
            ' Uses the GraphObjList index as the annotation index; this holds because CreateChart
            ' adds annotations in list order.
            OAnnotationObj = chartData.TraceData.Annotations(nearestIndex)
            Using newAnnotation = New FormRTChartAnnotation(OAnnotationObj, Nothing, CoordType.ChartFraction)
                Select Case newAnnotation.ShowDialog
                    Case System.Windows.Forms.DialogResult.OK
                        OTextObj = OAnnotationObj.TextObj
                        dirtyData = True
                    ' The dialog returns Abort for delete. The object is removed from both lists
                    ' at the same index so they stay aligned.
                    Case System.Windows.Forms.DialogResult.Abort ' user asked to delete
                        zg.GraphPane.GraphObjList.RemoveAt(nearestIndex)
                        chartData.TraceData.Annotations.RemoveAt(nearestIndex)
                        dirtyData = True
                    Case Else
                End Select
            End Using
            zg.Invalidate()

        Else ' do annotation

            Using newAnnotation = New FormRTChartAnnotation(Nothing, val, CoordType.AxisXYScale)
                Select Case newAnnotation.ShowDialog
                    Case System.Windows.Forms.DialogResult.OK
                        ' A new annotation is added to both the chart and the saved list only when
                        ' its text is not empty.
                        If newAnnotation.AnnoObj.TextObj.Text.Length > 0 Then 'ignore empty annotations
                            zg.GraphPane.GraphObjList.Add(newAnnotation.AnnoObj.TextObj)
                            chartData.TraceData.Annotations.Add(newAnnotation.AnnoObj)
                            zg.Invalidate()
                            dirtyData = True
                        End If
                    Case Else
                End Select
            End Using
        End If

    End Sub


    ''' <summary>
    ''' Starts a drag when the press lands on a text object and records its index. Returning True
    ''' tells ZedGraph the event is handled, so its own pan or zoom does not start.
    ''' </summary>
    Private Function zg_MouseDownEvent(sender As ZedGraphControl, e As MouseEventArgs) As Boolean Handles zg.MouseDownEvent

        Dim pt As New Point(e.X, e.Y)
        Dim nearestObject = Nothing
        zg.GraphPane.FindNearestObject(pt, CreateGraphics(), nearestObject, DragObjIdx)

        If TypeOf nearestObject Is TextObj Then
            DragObj = DirectCast(nearestObject, TextObj)
            DragAnnotation = True
            Return True

        End If
        Return False
    End Function

    ''' <summary>
    ''' While dragging, moves the annotation to the pointer's position in axis coordinates and
    ''' redraws. Otherwise it returns False so ZedGraph handles the move normally.
    ''' </summary>
    Private Function zg_MouseMoveEvent(sender As ZedGraphControl, e As MouseEventArgs) As Boolean Handles zg.MouseMoveEvent

        If Not DragAnnotation Then
            Return False
        End If

        Dim pt As New Point(e.X, e.Y)

        Dim x As Double = 0
        Dim y As Double = 0
        zg.GraphPane.ReverseTransform(pt, x, y)
        DragObj.Location.X = x
        DragObj.Location.Y = y
        zg.Invalidate()

        Return True
    End Function

    ''' <summary>
    ''' Ends a drag by storing the moved object back into the annotation list at the index captured
    ''' on mouse-down, so saving keeps the new position.
    ''' </summary>
    Private Function zg_MouseUpEvent(sender As ZedGraphControl, e As MouseEventArgs) As Boolean Handles zg.MouseUpEvent
        If DragAnnotation Then
            DragAnnotation = False
            chartData.TraceData.Annotations(DragObjIdx).TextObj = DragObj
            Return True
        End If
        Return False
    End Function

#End Region

#End Region
#End Region
#Region "Logging"
    ''' <summary>
    ''' Open CSV log file; it is valid only while LogRtData is True and is closed by LogEnd.
    ''' </summary>
    Private LogDataWriter As System.IO.StreamWriter

    ''' <summary>
    ''' Toggles CSV logging. Starting opens the chosen file for appending and writes a fresh header,
    ''' so restarting on the same file adds a new header block below the old rows. Stopping closes
    ''' the file and restores the button.
    ''' </summary>
    Private Sub ButtonLogData_Click(sender As Object, e As EventArgs) Handles ButtonLogData.Click
        Dim fname As String
        If LogRtData = False Then
            If File.Exists(My.Settings.lastOpenedFile) Then
                SaveFileDialogLog.InitialDirectory = Path.GetDirectoryName(My.Settings.lastOpenedFile)
            End If
            SaveFileDialogLog.CheckFileExists = False
            SaveFileDialogLog.FileName = "VellenoLog"
            SaveFileDialogLog.Filter = "VellenoLog file (*.csv)|*.csv"
            If SaveFileDialogLog.ShowDialog = DialogResult.OK Then
                fname = SaveFileDialogLog.FileName
                My.Settings.lastOpenedFile = fname
                LogDataWriter = System.IO.File.AppendText(fname)
                LogHeader()
                LogRtData = True
                ButtonLogData.BackColor = Color.PaleVioletRed
                ButtonLogData.Text = "Logging"
            End If
        Else
            LogEnd()
            ButtonLogData.BackColor = SystemColors.Control
            ButtonLogData.Text = "Log Data"
        End If
    End Sub
    ''' <summary>
    ''' Closes the log only if it is open, so calling it more than once, as close and form-closing
    ''' do, does nothing extra.
    ''' </summary>
    Private Sub LogEnd()
        If LogRtData Then
            LogDataWriter.Close()
            LogRtData = False
        End If
    End Sub
    ''' <summary>
    ''' Writes one header row: a date-time column, then four columns per enabled channel or one per
    ''' environmental trace, in TraceIndexes order. The sampling routines must write values in the
    ''' same order.
    ''' </summary>
    Private Sub LogHeader()
        Dim headerStr = "Date Time xM,"
        LogDataWriter.Write(headerStr)
        For Each TName As TraceNames In chartData.TraceData.TraceIndexes
            Select Case TName
                Case TraceNames.Ch1
                    headerStr = "Ch1Raw,Ch1Ft3,Ch1M3,Ch1Pm,"
                Case TraceNames.Ch2
                    headerStr = "Ch2Raw,Ch2Ft3,Ch2M3,Ch2Pm,"
                Case TraceNames.Ch3
                    headerStr = "Ch3Raw,Ch3Ft3,Ch3M3,Ch3Pm,"
                Case TraceNames.Ch4
                    headerStr = "Ch4Raw,Ch4Ft3,Ch4M3,Ch4Pm,"
                Case TraceNames.Ch5
                    headerStr = "Ch5Raw,Ch5Ft3,Ch5M3,Ch5Pm,"
                Case TraceNames.Ch6
                    headerStr = "Ch6Raw,Ch6Ft3,Ch6M3,Ch6Pm,"
                Case TraceNames.Temp 'temperature
                    headerStr = "Temp,"
                Case TraceNames.RH 'rh
                    headerStr = "RH,"
                Case TraceNames.Co2 'co2
                    headerStr = "CO2,"
                Case TraceNames.TVOC 'tvoc
                    headerStr = "TVOC,"
            End Select
            LogDataWriter.Write(headerStr)
        Next
        LogDataWriter.Write(Environment.NewLine)
    End Sub
    ''' <summary>
    ''' First field of each CSV row; every sample row starts with this call and ends with
    ''' LogDataNewline.
    ''' </summary>
    Private Sub LogDataDateTime(xNow As XDate)
        Dim tempStr As String
        If LogRtData Then
            tempStr = xNow.ToString() + ","
            LogDataWriter.Write(tempStr)
        End If
    End Sub
    ''' <summary>
    ''' Writes the four per-channel values in the same order as the header's Raw, Ft3, M3, Pm
    ''' columns, each followed by a comma.
    ''' </summary>
    Private Sub LogDataCnts(sumRaw As Single, sumFt3 As Single, sumM3 As Single, sumPm As Single)
        Dim tempStr As String
        If LogRtData Then
            tempStr = sumRaw.ToString + "," + sumFt3.ToString + "," + sumM3.ToString + "," + sumPm.ToString + ","
            LogDataWriter.Write(tempStr)
        End If
    End Sub
    ''' <summary>
    ''' Overloads for the value types the sampling code passes. Each writes one comma-terminated
    ''' field, and only while logging is on.
    ''' </summary>
    Public Sub LogDataEnv(envVal As Double)
        Dim tempStr As String
        If LogRtData Then
            tempStr = envVal.ToString() + ","
            LogDataWriter.Write(tempStr)
        End If
    End Sub
    Public Sub LogDataEnv(envVal As Single)
        Dim tempStr As String
        If LogRtData Then
            tempStr = envVal.ToString() + ","
            LogDataWriter.Write(tempStr)
        End If
    End Sub
    Public Sub LogDataEnv(envVal As UShort)
        Dim tempStr As String
        If LogRtData Then
            tempStr = envVal.ToString() + ","
            LogDataWriter.Write(tempStr)
        End If
    End Sub
    ''' <summary>
    ''' Logs the first register of a raw read, or an empty field for a missing or empty array, so
    ''' the row keeps one column for the trace.
    ''' </summary>
    Public Sub LogDataEnv(envVal As UShort())
        Dim tempStr As String
        If LogRtData Then
            If envVal IsNot Nothing AndAlso envVal.Length > 0 Then
                tempStr = envVal(0).ToString() + ","
            Else
                tempStr = ","
            End If
            LogDataWriter.Write(tempStr)
        End If
    End Sub

    ''' <summary>
    ''' Ends the current CSV row; every field is comma-terminated, so each row also ends with a
    ''' comma before the newline.
    ''' </summary>
    Private Sub LogDataNewline()
        If LogRtData Then 'Data here
            LogDataWriter.Write(Environment.NewLine)
        End If
    End Sub
#End Region
End Class
