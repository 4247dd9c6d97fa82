Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Xml.Serialization
Imports ClassLibrary
Imports VELLENO

''' <summary>
''' The real-time graph over Modbus TCP, against a small instrument on 127.0.0.1.
''' </summary>
Public Class ChartTests

    ''' <summary>
    ''' Holding registers served over Modbus TCP (FC03 reads, FC16 writes) to one client.
    ''' </summary>
    Private Class ModbusInstrument
        ''' <summary>
        ''' Register values by address; any address never set reads back as 0.
        ''' </summary>
        Public ReadOnly Registers As New Dictionary(Of Integer, UShort)
        ''' <summary>
        ''' Each FC16 request as start address and values, in arrival order. The tests look at the
        ''' last one.
        ''' </summary>
        Public ReadOnly Writes As New List(Of KeyValuePair(Of Integer, UShort()))
        ''' <summary>
        ''' Port 0 lets the system pick a free port, which Port reads back after Start.
        ''' </summary>
        Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)

        Public Sub New()
            listener.Start()
            ' Background thread, so a Serve still blocked in AcceptTcpClient does not keep the
            ' test process alive.
            Dim t As New Thread(AddressOf Serve)
            t.IsBackground = True
            t.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        ''' <summary>
        ''' Splits the Single into two registers, low word first. Example: 1.5F has bytes 00 00 C0
        ''' 3F on a little-endian machine, giving 0x0000 at address and 0x3FC0 at address + 1.
        ''' </summary>
        Public Sub SetSingle(ByVal address As Integer, ByVal value As Single)
            Dim b = BitConverter.GetBytes(value)
            SyncLock Registers
                Registers(address) = BitConverter.ToUInt16(b, 0)
                Registers(address + 1) = BitConverter.ToUInt16(b, 2)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Serves exactly one client until it disconnects, then stops listening.
        ''' </summary>
        Private Sub Serve()
            Using client = listener.AcceptTcpClient(), s = client.GetStream()
                Try
                    Do
                        ' The 7-byte MBAP header holds the transaction id, the protocol id, a
                        ' length that counts the unit id and the PDU, and the unit id, so the PDU
                        ' is length - 1 bytes.
                        Dim head = ReadN(s, 7)
                        Dim pdu = ReadN(s, (CInt(head(4)) << 8 Or head(5)) - 1)
                        ' Both FC03 and FC16 begin with a big-endian start address and register
                        ' count after the function code.
                        Dim start As Integer = CInt(pdu(1)) << 8 Or pdu(2)
                        Dim count As Integer = CInt(pdu(3)) << 8 Or pdu(4)
                        Dim reply As New List(Of Byte) From {pdu(0)}
                        SyncLock Registers
                            If pdu(0) = 3 Then
                                ' The FC03 reply is a byte count, then each register big-endian.
                                ' Reading 2 registers gives a reply of 6 bytes.
                                reply.Add(CByte(count * 2))
                                For i = 0 To count - 1
                                    Dim v As UShort = If(Registers.ContainsKey(start + i), Registers(start + i), 0US)
                                    reply.Add(CByte(v >> 8))
                                    reply.Add(CByte(v And &HFF))
                                Next
                            Else
                                Dim vals(count - 1) As UShort
                                For i = 0 To count - 1
                                    ' FC16 values start at PDU byte 6, after the byte count at
                                    ' byte 5. The reply echoes the start and count.
                                    vals(i) = CUShort(CInt(pdu(6 + 2 * i)) << 8 Or pdu(7 + 2 * i))
                                    Registers(start + i) = vals(i)
                                Next
                                Writes.Add(New KeyValuePair(Of Integer, UShort())(start, vals))
                                reply.AddRange(pdu.Skip(1).Take(4))
                            End If
                        End SyncLock
                        ' Transaction and protocol ids are copied back. The length is the reply
                        ' plus the unit id, so a 6-byte reply gives 7.
                        Dim frame As New List(Of Byte)(head.Take(4))
                        frame.Add(CByte((reply.Count + 1) >> 8))
                        frame.Add(CByte((reply.Count + 1) And &HFF))
                        frame.Add(head(6))
                        frame.AddRange(reply)
                        s.Write(frame.ToArray, 0, frame.Count)
                    Loop
                Catch ex As IOException
                End Try
            End Using
            listener.Stop()
        End Sub

        ''' <summary>
        ''' Stream.Read may return fewer bytes than asked, so it loops. A read of 0 means the client
        ''' closed, and the IOException then ends Serve.
        ''' </summary>
        Private Shared Function ReadN(ByVal s As Stream, ByVal n As Integer) As Byte()
            Dim b(n - 1) As Byte
            Dim got = 0
            While got < n
                Dim k = s.Read(b, got, n - got)
                If k = 0 Then Throw New IOException("closed")
                got += k
            End While
            Return b
        End Function
    End Class

    ''' <summary>
    ''' Invokes a private instance method of the form by name, so handlers can be run without a real
    ''' click.
    ''' </summary>
    Private Shared Function Call_(ByVal form As Object, ByVal name As String, ParamArray args As Object()) As Object
        Return form.GetType.GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, args)
    End Function

    Private Shared Function Field(ByVal form As Object, ByVal name As String) As Object
        Return form.GetType.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form)
    End Function

    ''' <summary>
    ''' The graph's setting: Modbus TCP to the instrument on 127.0.0.1.
    ''' </summary>
    Private Shared Sub PointGraphAt(ByVal instrument As ModbusInstrument)
        Dim setup As New ChartSetup(Nothing)
        setup.ComLink = ComLink.Tcp
        setup.IPAddress = "127.0.0.1"
        setup.IPPort = instrument.Port
        ' Set before each test builds its FormRTChart.
        Settings.RTChartSetup = setup
    End Sub

    <Fact>
    Public Sub TcpSampling_ReadsNewRecordIntoTracesAndSavesAsPpcd()
        Dim instrument As New ModbusInstrument
        ' Record 5 already exists before sampling starts, so only a later count is a new record.
        instrument.Registers(mbRegisters.RecordCount) = 5
        For ch = 0 To 5
            ' Channel ch gets 100 + ch counts, so channel 3 is expected back as 103; every PM
            ' channel holds 1.5.
            instrument.SetSingle(mbRegisters.SumCounts + 2 * ch, 100 + ch)
            instrument.SetSingle(mbRegisters.PM + 2 * ch, 1.5F)
        Next
        ' Raw Temp and Co2 register values. The asserts below fix what the form must make of them:
        ' 23.5 in Celsius and 2000.
        instrument.Registers(mbRegisters.Temp) = 235
        instrument.Registers(mbRegisters.Co2) = 65534

        PointGraphAt(instrument)

        Using form As New FormRTChart
            form.Show()
            ' Passing Nothing as sender and EventArgs.Empty runs the click handler directly.
            Call_(form, "PictureBoxStartStop_Click", Nothing, EventArgs.Empty)
            Assert.Equal("Stop", form.PictureBoxStartStop.Tag)
            ' Start writes the sample and hold times, then the start flag.
            Assert.Equal(CUShort(10), instrument.Registers(mbRegisters.SamplingSamplingTime))
            ' The last write is the start flag, so it comes after the sample and hold time writes.
            Assert.Equal(CUShort(1), instrument.Writes.Last.Value(0))
            Assert.Equal(CInt(mbRegisters.SamplingStartStop), instrument.Writes.Last.Key)

            ' No new record, no point; then the instrument stores record 6.
            Call_(form, "GetNewTCPSample")
            ' Fetched once; the same ChartData object is checked again after the next sample.
            Dim data = CType(Field(form, "chartData"), ChartData)
            Assert.False(data.HasData)
            instrument.Registers(mbRegisters.RecordCount) = 6
            Call_(form, "GetNewTCPSample")

            Assert.Equal(103.0, data.TraceData.SumCounts(3)(0).Y)
            Assert.Equal(1.5, data.TraceData.PM(0)(0).Y)
            Assert.Equal(23.5, data.TraceData.TempTraces(TemperatureUnits.Celsius)(0).Y)
            Assert.Equal(2000.0, data.TraceData.Co2Trace(0).Y)
            ' The form asks for the new record by writing its number to RecordToRead.
            Assert.Equal(CUShort(6), instrument.Registers(mbRegisters.RecordToRead))

            Call_(form, "PictureBoxStartStop_Click", Nothing, EventArgs.Empty)
            Assert.Equal("Start", form.PictureBoxStartStop.Tag)
            Assert.Equal(CUShort(0), instrument.Registers(mbRegisters.SamplingStartStop))

            ' The graph file (*.ppcd) is the XML of the chart data.
            data.TraceData.Annotations.Add(New AnnotationObj(New ZedGraph.PointPair(1, 2), ZedGraph.CoordType.AxisXYScale) With {.Text = "door opened"})
            ' Round-trips the chart data through XmlSerializer to check that points, setup,
            ' annotations and trace labels survive.
            Dim file = Path.Combine(TempFolder(), "graph.ppcd")
            Dim serializer As New XmlSerializer(GetType(ChartData))
            Using w As New StreamWriter(file)
                serializer.Serialize(w, data)
            End Using
            Dim loaded As ChartData
            Using r As New StreamReader(file)
                loaded = CType(serializer.Deserialize(r), ChartData)
            End Using
            Assert.Equal(103.0, loaded.TraceData.SumCounts(3)(0).Y)
            Assert.Equal("127.0.0.1", loaded.ChartSetup.IPAddress)
            Assert.Equal(ComLink.Tcp, loaded.ChartSetup.ComLink)
            Assert.Equal("door opened", loaded.TraceData.Annotations(0).Text)
            Assert.Equal("0.3um", loaded.ChartSetup.TraceSettings.Rows(0)("TLabel"))
        End Using
    End Sub

    <Fact>
    Public Sub TcpSampling_ClosingBeforeAnyRecordStopsTheInstrument()
        Dim instrument As New ModbusInstrument
        PointGraphAt(instrument)

        Using form As New FormRTChart
            form.Show()
            Call_(form, "PictureBoxStartStop_Click", Nothing, EventArgs.Empty)
            Assert.Equal(CUShort(1), instrument.Registers(mbRegisters.SamplingStartStop))
            form.Close()
        End Using
        ' Checked after the form is disposed: closing it alone must have written the stop flag.
        Assert.Equal(CUShort(0), instrument.Registers(mbRegisters.SamplingStartStop))
    End Sub
End Class
