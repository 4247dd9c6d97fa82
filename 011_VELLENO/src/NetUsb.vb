Imports ClassLibrary

''' <summary>
''' Device type codes carried in the DevType field of the external sensor messages.
''' </summary>
Public Enum DevType As UInt16
    PTH = 256
    Co2 = 512
    Co2Welrabex = 513
    Sai = 768
End Enum

''' <summary>
''' USB message layer. A message frame is a 4-byte header (node address, total frame length as a
''' little-endian UInt16, function code) followed by the payload. The frame travels over HID in
''' 64-byte reports, each preceded by report id 0. One command is outstanding at a time: it is
''' sent again every delay until a reply with the same node and function code arrives or the
''' retries run out (txRxFail).
''' </summary>
Public Module NetUsb

    ''' <summary>
    ''' Function codes. Codes are read per node: on UCID_EXT the three COM/PWR codes the
    ''' calibration form sends mean the sensor statistics set and get and the values get.
    ''' </summary>
    Public Enum MESSAGES As Byte
        ACMD_REVS_GET = &H1

        ACMD_COM_SERVICE_ENABLE = &H10
        ACMD_COM_SERVICE_DISABLE = &H11
        ACMD_COM_RESET = &H12
        ACMD_COM_JSON_LISTEN = &H13
        ACMD_COM_JSON_IGNORE = &H14
        ACMD_COM_JSON_MSG = &H15

        ACMD_GUI_DATA_XFER_STARTUP = &H20
        ACMD_GUI_DATA_XFER_REQ = &H21
        ACMD_GUI_DATA_XFER_DATA = &H22
        ACMD_GUI_DATA_XFER_CANCEL = &H23
        ACMD_GUI_CAL_DATES_GET = &H24
        ACMD_GUI_CAL_DATES_SET = &H25
        ACMD_GUI_SAMPLE_FOR_MODBUS_GET = &H26
        ACMD_GUI_RECIPE_GET = &H27
        ACMD_GUI_RECIPE_SET = &H28
        ACMD_GUI_START_SAMPLING = &H29
        ACMD_GUI_STOP_SAMPLING = &H2A
        ACMD_GUI_RECORD_CNT_GET = &H2B
        ACMD_GUI_NVUSERSETTINGS_GET = &H2C
        ACMD_GUI_NVUSERSETTINGS_SET = &H2D
        ACMD_GUI_COMSTATUS_GET = &H2E

        DCMD_PWRCAL_GET = &H30
        DCMD_PWRCAL_SET = &H31
        DCMD_RTCC_SET = &H32

        ' The same codes on the external sensor node (UCID_EXT).
        DCMD_DEVSTATS_SET = DCMD_PWRCAL_GET
        DCMD_DEVSTATS_GET = ACMD_COM_SERVICE_DISABLE
        DCMD_DEVVALUE_GET = ACMD_COM_RESET
        DCMD_DEVMODEL_GET = &H33
        DCMD_DEVMODEL_SET = &H34

        BCMD_SREQ = &H40
        BCMD_BREQ = &H41
        BCMD_XREQ = &H42
        BCMD_SEND = &H43
    End Enum

    ''' <summary>
    ''' Node addresses; the firmware image nodes (MemoryClass.NodeId) use the same values.
    ''' </summary>
    Public Enum NET_NODES As Byte
        UCID_HHGUI = MemoryClass.NodeId.UCID_HHGUI
        UCID_HHCOM = MemoryClass.NodeId.UCID_HHCOM
        UCID_HHPWR = MemoryClass.NodeId.UCID_HHPWR
        UCID_EXT = MemoryClass.NodeId.UCID_EXT
        UCID_MSP430 = MemoryClass.NodeId.UCID_MSP430
        UCID_FORMAT = MemoryClass.NodeId.UCID_FORMAT
    End Enum

    ''' <summary>
    ''' Packet sizes a boot loader reports in its SREQ and BREQ replies.
    ''' </summary>
    Public Structure BootInfoStruct
        Public MaxTxPktLen As UInt16
        Public MaxRxPktLen As UInt16
    End Structure

    Public Const HEADER_LEN As Integer = 4
    Private Const REPORT_LEN As Integer = 64
    Private Const TICK_MS As Integer = 10
    ''' <summary>
    ''' Image bytes per packet when the boot loader gives no receive size.
    ''' </summary>
    Private Const DEFAULT_PKT_LEN As Integer = 56

    Public txBusy As Boolean
    Public txRxFail As Boolean
    Public xferCancel As Boolean
    Public xferInProcess As Boolean
    Public xferDone As Boolean
    Public Shutdown As Boolean
    Public imgData As MemoryClass
    Public TDir As XfrReq.Direction
    Public bootInfo As BootInfoStruct
    ''' <summary>
    ''' Time written by DCMD_RTCC_SET.
    ''' </summary>
    Public rtccSetTime As Date
    ''' <summary>
    ''' Edited model text written by DCMD_DEVMODEL_SET.
    ''' </summary>
    Public devModelText As String
    Public pwrStatus As New PwrData

    Friend txFrame As Byte()
    Private txCmd As MESSAGES
    Private txNode As NET_NODES
    Private txRetries As Integer
    Private txDelayMs As Long
    Private txElapsedMs As Long
    Private rxBuffer As New List(Of Byte)
    Private pktSeq As UInt16
    Private pktOffset As Integer

    ''' <summary>
    ''' Builds the command for its node and sends it. False when the command has no message or no
    ''' device is attached; then txRxFail is set and nothing waits.
    ''' </summary>
    Public Function SendCommand(ByVal cmd As MESSAGES, ByVal node As NET_NODES, ByVal retries As Integer, ByVal delayMs As Long) As Boolean
        Dim payload As Object = Nothing
        If Shutdown OrElse Not BuildCommand(cmd, node, payload) Then Return False
        txFrame = MakeFrame(node, cmd, payload)
        txCmd = cmd
        txNode = node
        txRetries = retries
        txDelayMs = delayMs
        txElapsedMs = 0
        If FormMainVELLENO.UsbDevice.SpecifiedDevice Is Nothing Then
            txBusy = False
            txRxFail = True
            Return False
        End If
        txRxFail = False
        txBusy = True
        Transmit(txFrame)
        Return True
    End Function

    Public Sub StopRetries()
        txRetries = 0
        txBusy = False
    End Sub

    ''' <summary>
    ''' Runs on the 10 ms timer: resends the outstanding command after its delay, and gives up with
    ''' txRxFail once the retries are spent.
    ''' </summary>
    Public Sub TransmitUSBTask()
        If Not txBusy Then Exit Sub
        txElapsedMs += TICK_MS
        If txElapsedMs < txDelayMs Then Exit Sub
        txElapsedMs = 0
        If txRetries > 0 Then
            txRetries -= 1
            Transmit(txFrame)
        Else
            txBusy = False
            txRxFail = True
        End If
    End Sub

    ''' <summary>
    ''' Takes one HID report (report id first) and, once a whole frame has arrived, hands it to the
    ''' module that decodes its node's replies.
    ''' </summary>
    Public Sub ReceiveTask(ByVal data As Byte())
        For i As Integer = 1 To data.Length - 1
            rxBuffer.Add(data(i))
        Next
        If rxBuffer.Count < HEADER_LEN Then Exit Sub
        Dim frameLen As Integer = rxBuffer(1) Or (CInt(rxBuffer(2)) << 8)
        If frameLen < HEADER_LEN Then
            rxBuffer.Clear()
            Exit Sub
        End If
        If rxBuffer.Count < frameLen Then Exit Sub
        Dim frame As Byte() = rxBuffer.GetRange(0, frameLen).ToArray
        ' The rest of the last report is padding.
        rxBuffer.Clear()
        Dispatch(frame)
    End Sub

    Private Function MakeFrame(ByVal node As NET_NODES, ByVal cmd As MESSAGES, ByVal payload As Byte()) As Byte()
        Dim len As Integer = HEADER_LEN + If(payload Is Nothing, 0, payload.Length)
        Dim frame(len - 1) As Byte
        frame(0) = node
        frame(1) = CByte(len And &HFF)
        frame(2) = CByte(len >> 8)
        frame(3) = cmd
        If payload IsNot Nothing Then payload.CopyTo(frame, HEADER_LEN)
        Return frame
    End Function

    Private Sub Transmit(ByVal frame As Byte())
        Dim dev = FormMainVELLENO.UsbDevice.SpecifiedDevice
        If dev Is Nothing Then Exit Sub
        For offset As Integer = 0 To frame.Length - 1 Step REPORT_LEN
            Dim report(REPORT_LEN) As Byte
            Array.Copy(frame, offset, report, 1, Math.Min(REPORT_LEN, frame.Length - offset))
            dev.SendData(report)
        Next
    End Sub

    Private Function IsBootCommand(ByVal cmd As MESSAGES) As Boolean
        Return cmd >= MESSAGES.BCMD_SREQ AndAlso cmd <= MESSAGES.BCMD_SEND
    End Function

    ''' <summary>
    ''' Fills payload from the module that encodes this node's commands.
    ''' </summary>
    Private Function BuildCommand(ByVal cmd As MESSAGES, ByVal node As NET_NODES, ByRef payload As Object) As Boolean
        If IsBootCommand(cmd) Then Return BootCommand(cmd, payload)
        Select Case node
            Case NET_NODES.UCID_HHGUI
                Return GuiMessages.Command(cmd, payload)
            Case NET_NODES.UCID_HHCOM
                Return ComMsgs.Command(cmd, payload)
            Case NET_NODES.UCID_HHPWR
                Select Case cmd
                    Case MESSAGES.DCMD_PWRCAL_GET
                        Return True
                    Case MESSAGES.DCMD_PWRCAL_SET
                        Return PwrCal.ToMessage(payload)
                    Case MESSAGES.DCMD_RTCC_SET
                        Return PwrData.MsgSetRtcc(payload, rtccSetTime, True)
                End Select
            Case NET_NODES.UCID_EXT
                Select Case cmd
                    Case MESSAGES.DCMD_DEVSTATS_SET
                        Return DevStats.MsgSetDevStats(payload)
                    Case MESSAGES.DCMD_DEVSTATS_GET, MESSAGES.DCMD_DEVVALUE_GET, MESSAGES.DCMD_DEVMODEL_GET
                        Return True
                    Case MESSAGES.DCMD_DEVMODEL_SET
                        Return DevModel.MsgSetDevModel(devModelText, payload)
                End Select
        End Select
        Return False
    End Function

    ''' <summary>
    ''' SREQ and SEND carry nothing; BREQ carries the transfer request for imgData; XREQ carries
    ''' the first image packet.
    ''' </summary>
    Private Function BootCommand(ByVal cmd As MESSAGES, ByRef payload As Object) As Boolean
        Select Case cmd
            Case MESSAGES.BCMD_BREQ
                Dim req As New XfrReq(TDir, XfrReq.Encryption.rawData, 0, CUInt(imgData.img.Length), XfrReq.TargetMem.IntProg, GuiMessages.guiSerialNum)
                Dim msg As Byte() = Nothing
                payload = req.ToMessageData(msg)
            Case MESSAGES.BCMD_XREQ
                pktSeq = 0
                pktOffset = 0
                xferDone = False
                payload = NextPacket()
        End Select
        Return True
    End Function

    ''' <summary>
    ''' The next slice of imgData as an XfrPkt, sized to the boot loader's receive length.
    ''' </summary>
    Friend Function NextPacket() As Byte()
        Dim pktLen As Integer = If(bootInfo.MaxRxPktLen > HEADER_LEN * 2, bootInfo.MaxRxPktLen - HEADER_LEN * 2, DEFAULT_PKT_LEN)
        Dim len As Integer = Math.Min(pktLen, imgData.img.Length - pktOffset)
        Dim chunk(len - 1) As Byte
        Array.Copy(imgData.img, pktOffset, chunk, 0, len)
        XfrPkt.ToMessageData(pktSeq, chunk, len)
        pktOffset += len
        pktSeq += 1US
        Return chunk
    End Function

    Private Sub Dispatch(ByVal frame As Byte())
        Dim node As NET_NODES = frame(0)
        Dim cmd As MESSAGES = frame(3)
        Dim answered As Boolean = txBusy AndAlso node = txNode AndAlso cmd = txCmd
        If answered Then
            ' An acknowledged image packet sends the next one; the transfer ends after the last.
            If cmd = MESSAGES.BCMD_XREQ AndAlso pktOffset < imgData.img.Length Then
                txFrame = MakeFrame(node, cmd, NextPacket())
                txElapsedMs = 0
                Transmit(txFrame)
                Exit Sub
            End If
            txBusy = False
        End If

        If IsBootCommand(cmd) Then
            BootResponse(cmd, frame)
            Exit Sub
        End If
        Select Case node
            Case NET_NODES.UCID_HHGUI
                GuiMessages.Response(cmd, frame, frame.Length)
            Case NET_NODES.UCID_HHCOM
                If cmd = MESSAGES.ACMD_COM_JSON_MSG Then
                    ComMsgs.HandleCommand(cmd, frame)
                Else
                    ComMsgs.Response(cmd, frame)
                    ' The download form opens the service; the transfer itself then starts.
                    If cmd = MESSAGES.ACMD_COM_SERVICE_ENABLE AndAlso answered AndAlso Not xferInProcess Then
                        xferInProcess = True
                        SendCommand(MESSAGES.ACMD_GUI_DATA_XFER_STARTUP, NET_NODES.UCID_HHGUI, 10, 500)
                    End If
                End If
            Case NET_NODES.UCID_HHPWR
                If cmd = MESSAGES.DCMD_PWRCAL_GET Then PwrCal.FromMessageData(frame)
            Case NET_NODES.UCID_EXT
                Select Case cmd
                    Case MESSAGES.DCMD_DEVSTATS_GET
                        DevStats.FromMessageData(frame)
                    Case MESSAGES.DCMD_DEVVALUE_GET
                        DevValue.FromMessageData(frame)
                    Case MESSAGES.DCMD_DEVMODEL_GET
                        DevModel.FromMessageData(frame)
                End Select
        End Select
    End Sub

    Private Sub BootResponse(ByVal cmd As MESSAGES, ByVal frame As Byte())
        Select Case cmd
            Case MESSAGES.BCMD_SREQ, MESSAGES.BCMD_BREQ
                If frame.Length >= HEADER_LEN + 4 Then
                    bootInfo.MaxTxPktLen = BitConverter.ToUInt16(frame, HEADER_LEN)
                    bootInfo.MaxRxPktLen = BitConverter.ToUInt16(frame, HEADER_LEN + 2)
                End If
            Case MESSAGES.BCMD_XREQ
                If pktOffset >= imgData.img.Length Then xferDone = True
        End Select
    End Sub
End Module
