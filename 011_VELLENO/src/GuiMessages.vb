' Builds the outgoing payloads for GUI commands and decodes the unit's replies into module state
' and the main form. Command picks a builder by command code; each builder writes into a 257-byte
' array through a BinaryWriter and then trims it to the bytes written. Response skips four leading
' bytes of the reply and decodes the rest by command. A data transfer is a chain of messages: the
' STARTUP reply sends XFER_REQ, the XFER_REQ reply stores the channel and record counts and asks
' for data, and each data reply adds a row and asks for the next until a short reply ends the
' chain. MsgXferRecord and MsgMBRecord size their channel arrays from DataRecords.channelCnt,
' which only the XFER_REQ reply sets here.
Imports ClassLibrary

Module GuiMessages
    ''' <summary>
    ''' Width of the recipe name on the wire. MsgXferResponse also uses it as the highest allowed
    ''' channel count.
    ''' </summary>
    Const RECIPE_NAME_LEN As Integer = 16
    ''' <summary>
    ''' Sent as the first UInt32 of the transfer request to select how the range fields are used.
    ''' </summary>
    Public Enum XFER_RNG As Integer
        XR_all = 0
        XR_DateRange = 1
        XR_RecordRange = 2
    End Enum
    ''' <summary>
    ''' Serialized in declaration order: recipeIdx, then the 16-byte name, then seven UInt32 fields.
    ''' BinaryWriter writes each UInt32 as 4 little-endian bytes, so the payload is 4+16+28 = 48
    ''' bytes.
    ''' </summary>
    Public Structure Recipe
        Public recipeIdx As UInt32
        Public recipeName() As Byte
        Public cyclesCnt As UInt32
        Public delaySec As UInt32
        Public sampleSec As UInt32
        Public useSampleVolume As UInt32
        Public holdSec As UInt32
        Public sampleMode As UInt32
        Public alarmEnable As UInt32
    End Structure
    ''' <summary>
    ''' Read by MsgRecipeSet, which also resizes recipeName in place.
    ''' </summary>
    Public defaultRecipe As Recipe
    Public mbDr As MBDataRecord
    Public mbRecCnt As UInt32
    Public calDate As Date
    Public calDue As Date
    Public guiSerialNum As String
    Public guiModel As String

    Public Function MsgRecipeSet(ByRef msgData() As Byte) As Boolean
        'Prepare GUI recipe 
        ReDim msgData(256)
        ' The stream wraps msgData itself, so every write lands in the array. It is fixed at 257
        ' bytes and cannot grow past that.
        Dim mstream As IO.MemoryStream = New IO.MemoryStream(msgData, 0, msgData.Length)
        Dim br As IO.BinaryWriter = New IO.BinaryWriter(mstream)
        With defaultRecipe
            ' Sizes the name to exactly 16 bytes so the later fields keep fixed offsets; Preserve
            ' keeps the stored name and pads any missing bytes with zeros.
            ReDim Preserve .recipeName(RECIPE_NAME_LEN - 1)
            br.Write(.recipeIdx)
            br.Write(.recipeName)
            br.Write(.cyclesCnt)
            br.Write(.delaySec)
            br.Write(.sampleSec)
            br.Write(.useSampleVolume)
            br.Write(.holdSec)
            br.Write(.sampleMode)
            br.Write(.alarmEnable)
        End With
        ' Trims the array to exactly the bytes written. For a recipe, Position is 48, so ReDim to
        ' index 47 leaves 48 bytes.
        ReDim Preserve msgData(CInt(br.BaseStream.Position - 1))
        MsgRecipeSet = True
    End Function

#Region "Load Data"
    ''' <summary>
    ''' Payload layout: range mode (UInt32), then the start time and the end time as the eight RTCC
    ''' fields each, then the start and end record indices as UInt16. All fields are sent whatever
    ''' mode is chosen.
    ''' </summary>
    Public Function MsgXferRequest(ByRef msgData() As Byte) As Boolean
        Dim xferIntreval As UInt32
        ReDim msgData(256)
        Dim mstream As IO.MemoryStream = New IO.MemoryStream(msgData, 0, msgData.Length)
        Dim br As IO.BinaryWriter = New IO.BinaryWriter(mstream)

        ' All-records wins if checked, then date range. Any other state falls through to record
        ' range.
        If FormDownloadData.RadioButtonAllRecords.Checked Then
            xferIntreval = XFER_RNG.XR_all
        Else
            If FormDownloadData.RadioButtonDateRange.Checked Then
                xferIntreval = XFER_RNG.XR_DateRange
            Else
                xferIntreval = XFER_RNG.XR_RecordRange
            End If
        End If

        Dim rtccTm1 As RtccMain = GlobalData.DateTimeToRtcc(FormDownloadData.DateTimePickerStartDate.Value, FormDownloadData.DateTimePickerStartTime.Value, True)
        Dim rtccTm2 As RtccMain = GlobalData.DateTimeToRtcc(FormDownloadData.DateTimePickerEndDate.Value, FormDownloadData.DateTimePickerEndTime.Value, True)
        ' The spin boxes count from 1 and the wire uses 0-based indices, so 1 becomes 0. A value
        ' of 0 would give -1, and CUShort throws on that.
        Dim rec1 As UInt16 = CUShort(FormDownloadData.NumericUpDownStartRecord.Value - 1)
        Dim rec2 As UInt16 = CUShort(FormDownloadData.NumericUpDownEndRecord.Value - 1)
        br.Write(xferIntreval)
        br.Write(rtccTm1.XReg)
        br.Write(rtccTm1.WeekdayBcd)
        br.Write(rtccTm1.SecondsBcd)
        br.Write(rtccTm1.MinutesBcd)
        br.Write(rtccTm1.HoursBcd)
        br.Write(rtccTm1.DateBcd)
        br.Write(rtccTm1.MonthBcd)
        br.Write(rtccTm1.YearBcd)
        br.Write(rtccTm2.XReg)
        br.Write(rtccTm2.WeekdayBcd)
        br.Write(rtccTm2.SecondsBcd)
        br.Write(rtccTm2.MinutesBcd)
        br.Write(rtccTm2.HoursBcd)
        br.Write(rtccTm2.DateBcd)
        br.Write(rtccTm2.MonthBcd)
        br.Write(rtccTm2.YearBcd)
        br.Write(rec1)
        br.Write(rec2)

        ' Trimmed to the written length, in the same way as MsgRecipeSet.
        ReDim Preserve msgData(CInt(br.BaseStream.Position - 1))
        MsgXferRequest = True
    End Function

    ''' <summary>
    ''' Decodes one record from the reader's current position. The fixed part is
    ''' 4+8+22+32+4+4+2+2+2+2+2+4 = 88 bytes, followed by 9 bytes per channel (two Singles and an
    ''' alarm byte). For example, 3 channels need 88+27 = 115 bytes, and a shorter buffer makes a
    ''' read throw.
    ''' </summary>
    Public Function MsgXferRecord(ByRef br As IO.BinaryReader) As DataRecord
        Dim currentRecord As DataRecord = Nothing
        ' The array length comes from the channel count stored by the XFER_REQ reply, so that
        ' reply must be handled before any record is read.
        ReDim currentRecord.channelData(DataRecords.channelCnt - 1)
        currentRecord.sequenceNum = br.ReadUInt32()
        currentRecord.dateTime.XReg = br.ReadByte
        currentRecord.dateTime.WeekdayBcd = br.ReadByte()
        currentRecord.dateTime.SecondsBcd = br.ReadByte()
        currentRecord.dateTime.MinutesBcd = br.ReadByte()
        currentRecord.dateTime.HoursBcd = br.ReadByte()
        currentRecord.dateTime.DateBcd = br.ReadByte()
        currentRecord.dateTime.MonthBcd = br.ReadByte()
        currentRecord.dateTime.YearBcd = br.ReadByte()
        ' Fixed-width text fields of 22 and 32 bytes, so the following fields keep fixed offsets.
        currentRecord.location = GlobalData.BytesToString(br.ReadBytes(22))
        currentRecord.annotation = GlobalData.BytesToString(br.ReadBytes(32))
        currentRecord.sampleTimeSec = br.ReadSingle()
        currentRecord.sampleFlowRateCFM = br.ReadSingle()
        currentRecord.statusBits = br.ReadUInt16()
        ' The device sends tenths of a degree: 235 becomes 23.5.
        currentRecord.tempC = CSng(br.ReadUInt16 / 10)
        currentRecord.rh = br.ReadUInt16
        currentRecord.Co2 = br.ReadUInt16
        currentRecord.Voc = br.ReadUInt16
        currentRecord.barPres = br.ReadSingle()

        For n = 0 To currentRecord.channelData.Length - 1
            currentRecord.channelData(n).chSizeUm = br.ReadSingle()
            currentRecord.channelData(n).chDeltaCount = br.ReadSingle()
            currentRecord.channelData(n).chAlarm = br.ReadByte()
        Next

        MsgXferRecord = currentRecord
    End Function

    ''' <summary>
    ''' Header layout: last calibration time (8 RTCC fields), record count (UInt16), channel count
    ''' (byte), 11-byte model, 13-byte serial number and 601 bytes of header text. The result is
    ''' returned boxed as Object.
    ''' </summary>
    Public Function MsgXferResponse(ByVal br As IO.BinaryReader) As Object
        Dim xferResponse As DataXferResponse
        xferResponse.rtccLastCal.XReg = br.ReadByte()
        xferResponse.rtccLastCal.WeekdayBcd = br.ReadByte()
        xferResponse.rtccLastCal.SecondsBcd = br.ReadByte()
        xferResponse.rtccLastCal.MinutesBcd = br.ReadByte()
        xferResponse.rtccLastCal.HoursBcd = br.ReadByte()
        xferResponse.rtccLastCal.DateBcd = br.ReadByte()
        xferResponse.rtccLastCal.MonthBcd = br.ReadByte()
        xferResponse.rtccLastCal.YearBcd = br.ReadByte()
        xferResponse.cntRecordsFound = br.ReadUInt16()
        xferResponse.cntNumChannels = br.ReadByte()
        xferResponse.model = GlobalData.BytesToString(br.ReadBytes(11))
        xferResponse.serialNum = GlobalData.BytesToString(br.ReadBytes(13))
        xferResponse.header = GlobalData.BytesToString(br.ReadBytes(601))
        ' Checked only after every field has been read. Only 1 to 16 channels pass; otherwise the
        ' thrown exception ends the transfer in Response's Catch.
        If xferResponse.cntNumChannels < 1 Or xferResponse.cntNumChannels > RECIPE_NAME_LEN Then Throw New ArgumentException("Invalid Channel Count in message header")
        MsgXferResponse = xferResponse
    End Function

#End Region

#Region "Modbus Sample"
    ''' <summary>
    ''' The payload is only mbRecCnt as a 4-byte UInt32, the value stored by the last RECORD_CNT_GET
    ''' reply.
    ''' </summary>
    Public Function MsgGetMBRecord(ByRef msgData() As Byte) As Boolean
        'Prepare modbus record request for record index in data
        ReDim msgData(256)
        Dim mstream As IO.MemoryStream = New IO.MemoryStream(msgData, 0, msgData.Length)
        Dim br As IO.BinaryWriter = New IO.BinaryWriter(mstream)
        br.Write(mbRecCnt)
        ReDim Preserve msgData(CInt(br.BaseStream.Position - 1))
        MsgGetMBRecord = True
    End Function

    ''' <summary>
    ''' Uses the same 88-byte fixed prefix as MsgXferRecord, but keeps the temperature raw in tenths
    ''' and reads tvoc in the VOC slot. Each channel takes 40 bytes: nine Singles, an alarm byte and
    ''' 3 skipped bytes. For example, 4 channels need 88+160 = 248 bytes.
    ''' </summary>
    Public Function MsgMBRecord(ByRef br As IO.BinaryReader) As MBDataRecord
        Dim mbRecData As MBDataRecord = Nothing

        ReDim mbRecData.mbChData(DataRecords.channelCnt - 1)
        mbRecData.sequenceNum = br.ReadUInt32()
        mbRecData.dateTime.XReg = br.ReadByte()
        mbRecData.dateTime.WeekdayBcd = br.ReadByte()
        mbRecData.dateTime.SecondsBcd = br.ReadByte()
        mbRecData.dateTime.MinutesBcd = br.ReadByte()
        mbRecData.dateTime.HoursBcd = br.ReadByte()
        mbRecData.dateTime.DateBcd = br.ReadByte()
        mbRecData.dateTime.MonthBcd = br.ReadByte()
        mbRecData.dateTime.YearBcd = br.ReadByte()
        mbRecData.location = GlobalData.BytesToString(br.ReadBytes(22))
        mbRecData.annotation = GlobalData.BytesToString(br.ReadBytes(32))
        mbRecData.sampleTimeSec = br.ReadSingle()
        mbRecData.sampleFlowRateCFM = br.ReadSingle()
        mbRecData.statusBits = br.ReadUInt16()
        mbRecData.tempDecC = br.ReadUInt16
        mbRecData.rh = br.ReadUInt16()
        mbRecData.Co2 = br.ReadUInt16()
        mbRecData.tvoc = br.ReadUInt16()
        mbRecData.barPres = br.ReadSingle()

        For n = 0 To mbRecData.mbChData.Length - 1
            mbRecData.mbChData(n).chSizeUm = br.ReadSingle()
            mbRecData.mbChData(n).chDiffCnt = br.ReadSingle()
            mbRecData.mbChData(n).chDiffCntFt3 = br.ReadSingle()
            mbRecData.mbChData(n).chDiffCntM3 = br.ReadSingle()
            mbRecData.mbChData(n).chDiffMass = br.ReadSingle()
            mbRecData.mbChData(n).chSumCnt = br.ReadSingle()
            mbRecData.mbChData(n).chSumCntFt3 = br.ReadSingle()
            mbRecData.mbChData(n).chSumCntM3 = br.ReadSingle()
            mbRecData.mbChData(n).chSumPM = br.ReadSingle()
            mbRecData.mbChData(n).chAlarm = br.ReadByte()
            ' Skips the three bytes after the alarm byte so that the next channel starts at the
            ' next 40-byte block.
            br.ReadBytes(3)
        Next

        ' The total is taken from the last channel only. With channelCnt 0 the index is -1,
        ' which throws to the Catch in Response.
        mbRecData.tpm = mbRecData.mbChData(DataRecords.channelCnt - 1).chSumPM + mbRecData.mbChData(DataRecords.channelCnt - 1).chDiffMass

        MsgMBRecord = mbRecData
    End Function
#End Region

    ''' <summary>
    ''' Payload is two 8-field RTCC times: the calibration date from calDate, then the due date from
    ''' calDue.
    ''' </summary>
    Public Function MsgSetCalDates(ByRef msgData() As Byte) As Boolean
        'Prepare calibration dates to be written to unit
        ReDim msgData(256)
        Dim mstream As IO.MemoryStream = New IO.MemoryStream(msgData, 0, msgData.Length)
        Dim br As IO.BinaryWriter = New IO.BinaryWriter(mstream)

        ' The same Date is passed as both the date source and the time source.
        Dim rtccDt As RtccMain = GlobalData.DateTimeToRtcc(calDate, calDate, True)
        Dim rtccDue As RtccMain = GlobalData.DateTimeToRtcc(calDue, calDue, True)
        br.Write(rtccDt.XReg)
        br.Write(rtccDt.WeekdayBcd)
        br.Write(rtccDt.SecondsBcd)
        br.Write(rtccDt.MinutesBcd)
        br.Write(rtccDt.HoursBcd)
        br.Write(rtccDt.DateBcd)
        br.Write(rtccDt.MonthBcd)
        br.Write(rtccDt.YearBcd)
        br.Write(rtccDue.XReg)
        br.Write(rtccDue.WeekdayBcd)
        br.Write(rtccDue.SecondsBcd)
        br.Write(rtccDue.MinutesBcd)
        br.Write(rtccDue.HoursBcd)
        br.Write(rtccDue.DateBcd)
        br.Write(rtccDue.MonthBcd)
        br.Write(rtccDue.YearBcd)
        ReDim Preserve msgData(CInt(br.BaseStream.Position - 1))
        MsgSetCalDates = True
    End Function

#Region "Responses and Commands"
    ''' <summary>
    ''' Returns True without touching Messagedata for codes that carry no payload. For codes with a
    ''' payload, it returns the builder's result and the built array comes back through Messagedata.
    ''' It returns False for unknown codes, and for XFER_DATA while a cancel is flagged.
    ''' </summary>
    Public Function Command(ByVal cmd As Object, ByRef Messagedata As Object) As Object
        Command = True

        Select Case cmd

            Case MESSAGES.ACMD_GUI_DATA_XFER_STARTUP
            Case MESSAGES.ACMD_GUI_DATA_XFER_REQ
                Command = MsgXferRequest(Messagedata)
            Case MESSAGES.ACMD_GUI_DATA_XFER_DATA
                ' The cancel flag is only checked here, so a cancel takes effect on the next data
                ' request.
                If NetUsb.xferCancel Then Command = False
            Case MESSAGES.ACMD_GUI_DATA_XFER_CANCEL
            Case MESSAGES.ACMD_GUI_CAL_DATES_GET
            Case MESSAGES.ACMD_GUI_CAL_DATES_SET
                Command = MsgSetCalDates(Messagedata)
            Case MESSAGES.ACMD_GUI_SAMPLE_FOR_MODBUS_GET
                Command = MsgGetMBRecord(Messagedata)
            Case MESSAGES.ACMD_GUI_RECIPE_GET
            Case MESSAGES.ACMD_GUI_RECIPE_SET
                Command = MsgRecipeSet(Messagedata)
            Case MESSAGES.ACMD_GUI_START_SAMPLING
            Case MESSAGES.ACMD_GUI_STOP_SAMPLING
            Case MESSAGES.ACMD_GUI_RECORD_CNT_GET
            Case MESSAGES.ACMD_GUI_NVUSERSETTINGS_GET
            Case MESSAGES.ACMD_GUI_NVUSERSETTINGS_SET
                Command = NVUserSetup.ToMessage(Messagedata)
            Case MESSAGES.ACMD_GUI_COMSTATUS_GET
            Case Else
                Command = False
        End Select
    End Function

    ''' <summary>
    ''' Decodes the first buffLen bytes of rcvBuff after skipping 4 bytes. For every command, any
    ''' exception while decoding is logged, the progress display is hidden, the buttons are unlocked
    ''' and xferInProcess is cleared.
    ''' </summary>
    Public Sub Response(ByVal cmd As Object, ByVal rcvBuff As Object, ByVal buffLen As Object)
        Dim msStream As IO.MemoryStream = New IO.MemoryStream(CType(rcvBuff, Byte()), 0, CInt(buffLen))
        Dim br As IO.BinaryReader = New IO.BinaryReader(msStream)
        br.ReadBytes(4)
        Try

            Select Case cmd

                Case MESSAGES.ACMD_GUI_DATA_XFER_STARTUP
                    FormMainVELLENO.LockButtons()
                    ' The next step of the transfer chain: the reply to this request comes back
                    ' through the XFER_REQ case.
                    NetUsb.SendCommand(MESSAGES.ACMD_GUI_DATA_XFER_REQ, NET_NODES.UCID_HHGUI, 10, 3000)

                Case MESSAGES.ACMD_GUI_DATA_XFER_REQ
                    Dim xferHead As DataXferResponse = MsgXferResponse(br)

                    ' The channel count set below is what every later MsgXferRecord and
                    ' MsgMBRecord uses to size its channel array.
                    TableAddHeader(DataTableRecords, xferHead.header)
                    DataRecords.totalRecordCount = xferHead.cntRecordsFound
                    DataRecords.channelCnt = xferHead.cntNumChannels
                    With FormMainVELLENO
                        .LabelModel.Text = xferHead.model
                        .LabelSerialNum.Text = xferHead.serialNum
                        .LabelLastCal.Text = CStr(GlobalData.RtccToDateTime(xferHead.rtccLastCal, True))
                        .LabelChannelCnt.Text = DataRecords.channelCnt.ToString
                        .LabelRecordCount.Text = DataRecords.totalRecordCount.ToString
                        ' Bound again so the grid takes the new header's columns (Mono's grid does not follow them).
                        .DataGridFile.DataSource = Nothing
                        .DataGridFile.DataSource = DataTableRecords
                        .ToolStripProgressBar.Visible = True
                        .ToolStripStatusLabel.Visible = True
                        .ToolStripStatusLabel.Text = Nothing
                    End With
                    ' Requests the first record; each data reply then requests the next one.
                    NetUsb.SendCommand(MESSAGES.ACMD_GUI_DATA_XFER_DATA, NET_NODES.UCID_HHGUI, 10, 500)

                Case MESSAGES.ACMD_GUI_DATA_XFER_DATA
                    ' Seven bytes of each reply are not record data. A reply of 7 bytes or fewer
                    ' leaves 0 or less and takes the finishing branch.
                    buffLen -= 7
                    If buffLen > 0 Then
                        ' A short record makes MsgXferRecord throw, so it is not added
                        ' and the transfer ends in the Catch below.
                        Dim newRecord As DataRecord = MsgXferRecord(br)
                        TableAddRow(newRecord, DataTableRecords)
                        ' The next record is requested as soon as the row is added, before the
                        ' progress display is updated.
                        NetUsb.SendCommand(MESSAGES.ACMD_GUI_DATA_XFER_DATA, NET_NODES.UCID_HHGUI, 10, 500)
                        With FormMainVELLENO
                            ' Percent of expected records received: 500 of 2000 gives 25.
                            .ToolStripProgressBar.Value = DataTableRecords.Rows.Count / totalRecordCount * 100
                            ' Estimates the time left at 2000 records per minute. With 3000 left,
                            ' mn = Int(1.5) = 1 and sc = Int(90) Mod 60 = 30, which shows "1:30".
                            Dim tm As Object = totalRecordCount - DataTableRecords.Rows.Count
                            Dim mn As Object = Int(tm / 2000)
                            Dim sc As Object = Int(tm / 2000 * 60) Mod 60
                            .ToolStripStatusLabel.Text = String.Format(" Time Remaining: {0}:{1:00}", mn, sc)
                            .LabelRecordCount.Text = DataTableRecords.Rows.Count.ToString & " / " & DataRecords.totalRecordCount.ToString
                        End With
                    Else
                        ' End of the transfer: finalize the grid, show the first record or clear
                        ' the panel, turn off the COM service, then release the transfer flag and
                        ' the buttons.
                        With FormMainVELLENO
                            .ToolStripProgressBar.Visible = False
                            .ToolStripStatusLabel.Visible = False
                            .DataGridFile.Focus()
                            .ApplySelectedColumns()
                            ' The summary rows come first, so the record panel sees the records before them.
                            .AddSummaryStats()
                            If DataTableRecords.Rows.Count = 0 Then
                                .ClearDataRecord()
                            Else
                                .DataRecordUpdate(0)
                            End If
                        End With
                        NetUsb.SendCommand(MESSAGES.ACMD_COM_SERVICE_DISABLE, NET_NODES.UCID_HHCOM, 10, 500)
                        NetUsb.xferInProcess = False
                        FormMainVELLENO.UnlockButtons()
                    End If

                Case MESSAGES.ACMD_GUI_CAL_DATES_GET
                    ' Same 11-byte and 13-byte widths as the model and serial number in the
                    ' transfer header.
                    guiModel = GlobalData.BytesToString(br.ReadBytes(11))
                    guiSerialNum = GlobalData.BytesToString(br.ReadBytes(13))

                    'These commands return same message data as sent
                Case MESSAGES.ACMD_GUI_RECIPE_GET
                Case MESSAGES.ACMD_GUI_RECIPE_SET
                Case MESSAGES.ACMD_GUI_START_SAMPLING
                Case MESSAGES.ACMD_GUI_STOP_SAMPLING
                Case MESSAGES.ACMD_GUI_RECORD_CNT_GET
                    ' Stored for MsgGetMBRecord to send with the next Modbus sample request.
                    mbRecCnt = br.ReadInt32()
                Case MESSAGES.ACMD_GUI_SAMPLE_FOR_MODBUS_GET
                    ' Replaces the whole stored sample. Its channel count comes from the last
                    ' XFER_REQ reply.
                    mbDr = MsgMBRecord(br)

                Case MESSAGES.ACMD_GUI_NVUSERSETTINGS_GET
                    ' Gets the whole buffer, including the 4 bytes skipped above, so any offsets
                    ' are handled inside FromMessageData.
                    NVUserSetup.FromMessageData(rcvBuff)
                Case MESSAGES.ACMD_GUI_NVUSERSETTINGS_SET

                Case MESSAGES.ACMD_GUI_COMSTATUS_GET
                    ComStatus.FromMessageData(rcvBuff)
                Case Else
            End Select
        Catch ex As Exception
            LogException(ex, "", True)
            With FormMainVELLENO
                .ToolStripProgressBar.Visible = False
                .ToolStripStatusLabel.Visible = False
                .UnlockButtons()
            End With
            NetUsb.xferInProcess = False
        End Try
    End Sub
#End Region

End Module
