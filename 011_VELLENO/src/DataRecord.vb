' Decodes binary power-status messages from the firmware, builds clock-setting messages, and turns
' DataRecord readings into DataTable rows with derived unit columns. PwrData.FromMessageData fills
' value, the private info and the shared GlobalData.mainRtcc from one byte array. MsgSetRtcc
' writes the clock fields in the same order that FromMessageData reads them. In DataRecords,
' TableAddHeader builds the columns, and TableAddRow adds one row of base values before
' AddCountUnits appends derived columns, creating any missing column on the table as it goes.
' AddCntsDiffFT3 and AddCntsDiffM3 store per-volume counts back into the record's channel array,
' and the cumulative per-volume methods then sum them, so their call order matters. The format
' functions map sentinel sensor readings to display text.
Imports ClassLibrary
Imports System.IO

Public Class PwrData
    ''' <summary>
    ''' Public, so callers read the parsed readings straight from value; info is filled by the same
    ''' parse but stays private.
    ''' </summary>
    Public value As PwrValue
    Private info As PwrInfo

    '
    '   Format function to set RTCC using binary msg struct
    '
    Public Shared Function MsgSetRtcc(ByRef msgData As Byte(), dateTimeIn As Date, hour24 As Boolean) As Boolean
        '
        '   dim array for data
        ReDim msgData(256)

        ' After the ReDim, msgData has 257 bytes (indices 0 to 256), and the writer fills it from
        ' index 0.
        Dim msData As New MemoryStream(msgData, 0, msgData.Length)
        Dim brw As New BinaryWriter(msData)

        Dim rtccParts As GlobalData.RtccMain
        rtccParts = GlobalData.DateTimeToRtcc(dateTimeIn, hour24)
        ' Clock fields go out in the order XReg, weekday, seconds, minutes, hours, date, month,
        ' year, which matches the order FromMessageData reads them back.
        brw.Write(rtccParts.XReg)
        brw.Write(rtccParts.WeekdayBcd)
        brw.Write(rtccParts.SecondsBcd)
        brw.Write(rtccParts.MinutesBcd)
        brw.Write(rtccParts.HoursBcd)
        brw.Write(rtccParts.DateBcd)
        brw.Write(rtccParts.MonthBcd)
        brw.Write(rtccParts.YearBcd)

        ' Trims the array to exactly the bytes written; if each of the eight fields writes one
        ' byte, Position is 8 and the array keeps indices 0 to 7.
        ReDim Preserve msgData(brw.BaseStream.Position - 1)

        ' Always returns True; any exception from the conversion or the writer propagates to the
        ' caller instead.
        Return True
    End Function

    '
    '   Method to set record from struct in fw
    '   
    Public Function FromMessageData(msg As Byte()) As Boolean
        ' The reader works little-endian over the whole array; if a field lies past the end it
        ' throws EndOfStreamException, leaving value partly updated. Expected sizes are 110 bytes
        ' for revision 2 and 107 bytes for the compat layout.
        Dim msData As New MemoryStream(msg, 0, msg.Length)
        Dim brw As New BinaryReader(msData)
        Dim b As Byte

        b = 0
        ' The first four bytes are skipped unread.
        brw.ReadBytes(4)

        ' Byte 4 selects the layout: 2 means a revision-2 struct with length, button and power
        ' flag bytes following; any other value is itself the power flag.
        b = brw.ReadByte()

        If b = 2 Then
            '
            '   traditional mb power struct
            '
            value.StructRev = b
            value.StructLen = brw.ReadByte
            value.BtnFlag = brw.ReadByte()
            value.PwrFlag = brw.ReadByte()
        Else
            '
            '   inline mb compat...
            '
            value.StructRev = 0
            ' In the compat layout three fewer bytes come before ChrFlag, so the reads from here
            ' on are shifted by three bytes compared with revision 2.
            value.StructLen = 0
            value.BtnFlag = 0
            value.PwrFlag = b
        End If

        ' The remaining fields are read in both layouts in the same order, so any change to the
        ' firmware struct must be mirrored here field by field.
        value.ChrFlag = brw.ReadByte()
        value.BatFlag = brw.ReadByte()

        value.ShutdnSecs = brw.ReadByte()
        value.Sleep.SlpType = brw.ReadByte()
        value.Sleep.WakType = brw.ReadByte()
        value.Sleep.SlpDlyMs = brw.ReadUInt16()

        value.Sleep.WakTimeSec = brw.ReadUInt32()
        value.Sleep.SleepSave = brw.ReadUInt32()

        value.ErrMask = brw.ReadUInt16()
        value.ErrLast = brw.ReadUInt16()

        value.ErrValue = brw.ReadUInt32()

        value.UcVRef = brw.ReadUInt16()
        value.UcCoreMv = brw.ReadUInt16()
        value.UcVddMv = brw.ReadUInt16()

        value.VinVmv = brw.ReadUInt16()
        value.BatVmv = brw.ReadUInt16()
        value.P1v2Vmv = brw.ReadUInt16()
        value.P3v3Vmv = brw.ReadUInt16()
        value.P5vVmv = brw.ReadUInt16()
        ' Read as signed, unlike the other rail voltages, matching the Int16 field.
        value.N5vVmv = brw.ReadInt16()
        value.SysVmv = brw.ReadUInt16()

        ' Current, power and board temperature are signed 16-bit values.
        value.BatIma = brw.ReadInt16()
        value.BatPmw = brw.ReadInt16()
        value.BrdDecC = brw.ReadInt16()

        value.ChgSetMv = brw.ReadUInt16()
        value.ChgSetPwm = brw.ReadUInt16()

        value.BatOrgMs = brw.ReadUInt16()

        ' The clock block goes into the shared GlobalData.mainRtcc, not into this instance, so
        ' each parse overwrites the global clock copy.
        GlobalData.mainRtcc.XReg = brw.ReadByte()
        GlobalData.mainRtcc.WeekdayBcd = brw.ReadByte()
        GlobalData.mainRtcc.SecondsBcd = brw.ReadByte()
        GlobalData.mainRtcc.MinutesBcd = brw.ReadByte()
        GlobalData.mainRtcc.HoursBcd = brw.ReadByte()
        GlobalData.mainRtcc.DateBcd = brw.ReadByte()
        GlobalData.mainRtcc.MonthBcd = brw.ReadByte()
        GlobalData.mainRtcc.YearBcd = brw.ReadByte()

        '
        '   info
        info.BatStatus = brw.ReadByte()
        ' The battery info block starts after the eight clock bytes and ends with BalMask and
        ' CheckByte, 39 bytes in all.
        info.BatErrs = brw.ReadUInt16()
        info.PackDecC = brw.ReadInt16()
        info.PackMv = brw.ReadUInt16()
        info.PackMa = brw.ReadInt16()
        info.PackMw = brw.ReadInt16()
        info.PkCumMwMs = brw.ReadInt32()
        info.RemCycleJ = brw.ReadInt32()
        info.FullCycleJ = brw.ReadInt32()
        info.SohDecPct = brw.ReadInt16()
        info.SocDecPct = brw.ReadInt16()
        info.RemMins = brw.ReadInt16()
        info.CellMinMv = brw.ReadUInt16()
        info.CellMaxMv = brw.ReadUInt16()
        info.ReqChgMa = brw.ReadUInt16()
        info.ReqChgMv = brw.ReadUInt16()
        info.BalMask = brw.ReadByte()
        info.CheckByte = brw.ReadByte()

        ' Returns True whenever all reads succeed; a message that is too short throws instead of
        ' returning False.
        Return True
    End Function

    Public Structure PwrCharge
        Public ChgFlag As Byte
        Public ChgSetMa As UInt16
        Public ChgSetPwm As UInt16
    End Structure

    ''' <summary>
    ''' Fields are declared in the order FromMessageData reads them from the wire.
    ''' </summary>
    Public Structure PwrSleep
        Public SlpType As Byte
        Public WakType As Byte
        Public SlpDlyMs As UInt16
        Public WakTimeSec As UInt32

        Public SleepSave As UInt32
    End Structure

    ''' <summary>
    ''' Declaration order follows the read order in FromMessageData; the wire layout is defined by
    ''' those reads, not by this structure's memory layout.
    ''' </summary>
    Public Structure PwrValue
        Public StructRev As Byte
        Public StructLen As Byte

        Public BtnFlag As Byte
        Public PwrFlag As Byte
        Public ChrFlag As Byte
        Public BatFlag As Byte

        Public ShutdnSecs As Byte

        ''' <summary>
        ''' Nested structure, filled field by field by FromMessageData.
        ''' </summary>
        Public Sleep As PwrSleep

        Public ErrMask As UInt16
        Public ErrLast As UInt16
        Public ErrValue As UInt32

        Public UcVRef As UInt16
        Public UcCoreMv As UInt16
        Public UcVddMv As UInt16
        Public VinVmv As UInt16
        Public BatVmv As UInt16
        Public P1v2Vmv As UInt16
        Public P3v3Vmv As UInt16
        Public P5vVmv As UInt16
        Public N5vVmv As Int16
        Public SysVmv As UInt16
        Public BatIma As Int16
        Public BatPmw As Int16
        Public BrdDecC As Int16

        Public ChgSetMv As UInt16
        Public ChgSetPwm As UInt16

        Public BatOrgMs As UInt16

    End Structure

    ''' <summary>
    ''' Filled only by FromMessageData, in declaration order, after the clock bytes.
    ''' </summary>
    Public Structure PwrInfo
        Public BatStatus As Byte
        Public BatErrs As UInt16

        Public PackDecC As Int16
        Public PackMv As UInt16
        Public PackMa As Int16
        Public PackMw As Int16

        Public PkCumMwMs As Int32
        Public RemCycleJ As Int32
        Public FullCycleJ As Int32

        Public SohDecPct As Int16
        Public SocDecPct As Int16

        Public RemMins As Int16
        Public CellMinMv As UInt16
        Public CellMaxMv As UInt16

        Public ReqChgMa As UInt16
        Public ReqChgMv As UInt16
        Public BalMask As Byte

        Public CheckByte As Byte

    End Structure

End Class

Module DataRecords
    '
    '   root object for header (like csv file) record 
    '
    Public Structure DataXferResponse
        Public rtccLastCal As GlobalData.RtccMain
        Public cntRecordsFound As Integer
        Public cntNumChannels As Integer
        Public model As String
        Public serialNum As String
        Public header As String
    End Structure

    Public Const CSV_XFER_HEADER_LEN As Integer = 600        '   length of each record, room to add 

    '
    '    new layout
    '
    Public Structure ChannelData
        Public chSizeUm As Single
        Public chDeltaCount As Single
        ''' <summary>
        ''' Written as the third per-channel value in TableAddRow.
        ''' </summary>
        Public chAlarm As Byte

        ''' <summary>
        ''' chFt3 and chM3 are not part of the input; AddCntsDiffFT3 and AddCntsDiffM3 fill them so
        ''' that the cumulative columns can sum them.
        ''' </summary>
        Public chFt3 As Single
        Public chM3 As Single
    End Structure

    Public Structure DataRecord
        Public sequenceNum As UInt32
        Public dateTime As GlobalData.RtccMain
        Public location As String
        Public annotation As String
        Public sampleTimeSec As Single
        Public sampleFlowRateCFM As Single
        Public statusBits As UInt16
        Public tempC As Single
        Public rh As UInt16
        Public Co2 As UInt16
        Public Voc As UInt16
        Public barPres As Single
        ''' <summary>
        ''' The array is a reference, so methods that take the record ByVal still update the
        ''' caller's channel entries through it.
        ''' </summary>
        Public channelData As ChannelData()
    End Structure
    Public Const LOCATION_NAME_LEN As Integer = 20
    Public Const ANNOTATION_LEN As Integer = 30
    Public Const MAX_CHANNELS As Integer = 16
    Public Const TMP_NO_DEVICE As Integer = 999
    Public Const TMP_DEVICE_ERR As Integer = 998
    ''' <summary>
    ''' RhFormat shows a reading of 0 as "No Sensor" and a reading of 1 as "Sens. Err".
    ''' </summary>
    Public Const RH_NO_DEVICE As Integer = 0
    Public Const RH_DEVICE_ERR As Integer = 1
    


    '
    '    layout for modbus
    '
    Public Structure MBChannelData
        Public chAlarm As Byte
        Public chSizeUm As Single

        Public chDiffCnt As Single
        Public chDiffCntFt3 As Single
        Public chDiffCntM3 As Single
        Public chDiffMass As Single

        Public chSumCnt As Single
        Public chSumCntFt3 As Single
        Public chSumCntM3 As Single
        Public chSumPM As Single
    End Structure

    Public Structure MBDataRecord
        Public sequenceNum As UInt32
        Public dateTime As GlobalData.RtccMain
        Public location As String
        Public annotation As String
        Public sampleTimeSec As Single
        Public sampleFlowRateCFM As Single
        Public statusBits As UInt16
        Public tempDecC As UInt16
        Public rh As UInt16
        Public Co2 As UInt16
        Public tvoc As UInt16
        Public barPres As Single
        Public mbChData As MBChannelData()
        Public tpm As Single
    End Structure


    ''' <summary>
    ''' Selects whether TempFormat returns Celsius unchanged or converts to Fahrenheit.
    ''' </summary>
    Public Enum TempUnits
        TU_C
        TU_F
    End Enum

    '
    '   gridview table of readings
    '
    Public DataTableRecords As New Data.DataTable
    Public channelCnt As Integer = 6
    Public totalRecordCount As Integer        '   makes it easier to create add'l cols


    '
    '
    '   helper methods go here
    '
    Public Sub TableAddHeader(ByRef dt As Data.DataTable, header As String)
        Dim delimitedValues() As String

        ' Splits on commas only, with no quote handling, so a field that contains a comma becomes
        ' two columns; entries keep their surrounding spaces.
        delimitedValues = header.Split(",")
        TableAddHeader(dt, delimitedValues)
    End Sub


    Public Sub TableAddHeader(ByRef dt As Data.DataTable, header() As String)
        ' Any existing rows and columns are discarded before the new header is applied.
        dt.Rows.Clear()
        dt.Columns.Clear()

        '
        '   make sure at least this much
        '
        If ((header(0).Trim <> "Date") Or (header(1).Trim <> "Time") Or (header(2) <> "Location")) Then
            ' Raised if the trimmed first entry isn't Date, the trimmed second isn't Time, or the
            ' untrimmed third isn't exactly Location, so " Location" from a comma-space split
            ' fails. A header with fewer than three entries fails earlier with an index error.
            Throw New ArgumentException("Invalid file format. Column header not recongnized")
        End If

        For Each hdr As String In header
            ' Each entry becomes a column named exactly as given; a duplicate name makes
            ' Columns.Add throw DuplicateNameException.
            dt.Columns.Add(hdr)
        Next
    End Sub

    '
    '   running sum for cumulative counts. array to reference previous, then sum.
    '
    Public Sub AddCntsCumRaw(ByVal row As Data.DataRow, rec As DataRecord)
        Dim countVal As Single
        Dim countSum As Single
        ' With zero channels the array is empty and both loops do nothing; if channelData is
        ' Nothing, this line throws.
        Dim countArr(rec.channelData.Count - 1) As Single
        Dim colName As Object

        countSum = 0
        ' Walks from the last channel down, so each entry holds its own count plus those of all
        ' higher channels: deltas 5, 3, 2 become 10, 5, 2.
        For ix As Integer = rec.channelData.Count - 1 To 0 Step -1
            countVal = rec.channelData(ix).chDeltaCount
            countSum = countSum + countVal
            countArr(ix) = countSum
        Next

        For ix As Integer = 0 To rec.channelData.Count - 1
            ' Index 0 gives the column name "CntsCumRaw Ch1".
            colName = String.Format("CntsCumRaw Ch{0:0}", ix + 1)

            '
            '   check val, and set it using a string val
            '
            If (Not row.Table.Columns.Contains(colName)) Then
                ' The column is added to the row's table on demand; rows already in the table get
                ' DBNull in the new column.
                row.Table.Columns.Add(colName)
            End If
            If (row.Table.Columns.Contains(colName)) Then
                ' "N0" rounds to a whole number and adds culture group separators, so 1234.6 shows
                ' as "1,235" in en-US.
                row.Item(colName) = countArr(ix).ToString("N0")
            End If
        Next
    End Sub

    Public Sub AnnCntsCumFT3(ByVal row As Data.DataRow, rec As DataRecord)
        Dim countVal As Single
        Dim countSum As Single

        Dim cfVal As Single
        Dim cfSum As Single

        Dim countArr(rec.channelData.Count - 1) As Single
        Dim cfArr(rec.channelData.Count - 1) As Single

        Dim colName As Object

        countSum = 0
        cfSum = 0

        ' Sums chFt3 from the top channel down; the values are meaningful only if AddCntsDiffFT3
        ' ran on this record first, which AddCountUnits ensures.
        For ix As Integer = rec.channelData.Count - 1 To 0 Step -1
            countVal = rec.channelData(ix).chDeltaCount
            countSum = countSum + countVal
            countArr(ix) = countSum

            cfVal = rec.channelData(ix).chFt3
            cfSum = cfSum + cfVal
            cfArr(ix) = cfSum
        Next

        For ix As Integer = 0 To rec.channelData.Count - 1
            colName = String.Format("CntsCumFT3 Ch{0:0}", ix + 1)

            '
            '   check val, and set it using a string val
            '
            If (Not row.Table.Columns.Contains(colName)) Then
                row.Table.Columns.Add(colName)
            End If
            If (row.Table.Columns.Contains(colName)) Then
                ' Widened to Double before "N0" formatting, like the M3 version below.
                Dim cfv As Double = cfArr(ix)
                row.Item(colName) = cfv.ToString("N0")
            End If
        Next
    End Sub

    Public Sub AddCntsCumM3(ByVal row As Data.DataRow, rec As DataRecord)
        Dim countVal As Single
        Dim countSum As Single

        Dim cfVal As Single
        Dim cfSum As Single

        Dim countArr(rec.channelData.Count - 1) As Single
        Dim cfArr(rec.channelData.Count - 1) As Single

        Dim colName As Object

        countSum = 0
        cfSum = 0

        For ix As Integer = rec.channelData.Count - 1 To 0 Step -1
            countVal = rec.channelData(ix).chDeltaCount
            countSum = countSum + countVal
            countArr(ix) = countSum

            ' Uses chM3, written by AddCntsDiffM3, summed top-down in the same way as the FT3
            ' cumulative column.
            cfVal = rec.channelData(ix).chM3
            cfSum = cfSum + cfVal
            cfArr(ix) = cfSum
        Next

        For ix As Integer = 0 To rec.channelData.Count - 1
            colName = String.Format("CntsCumM3 Ch{0:0}", ix + 1)

            '
            '   check val, and set it using a string val
            '
            If (Not row.Table.Columns.Contains(colName)) Then
                row.Table.Columns.Add(colName)
            End If
            If (row.Table.Columns.Contains(colName)) Then
                Dim cfv As Double = cfArr(ix)
                row.Item(colName) = cfv.ToString("N0")
            End If
        Next
    End Sub


    '
    '   particle size for groups of datapoints
    '
    Public Sub AddPM(ByVal row As Data.DataRow, rec As DataRecord)
        Dim a1 As Single
        Dim a2 As Single

        Dim a As Single
        Dim r As Single
        Dim t As Single
        Dim c As Single

        Dim massNext As Single
        Dim massPm As Single
        Dim minutes As Single
        Dim volumeCf As Double

        Dim first As Boolean = True
        Dim colName As Object

        ' A sample time of zero or less gives minutes of 0 or less, and every channel rate below
        ' then becomes 0.
        minutes = rec.sampleTimeSec / 60
        ' The flow rate is scaled by 28.316847 to give the volume divisor used for the rate r.
        volumeCf = rec.sampleFlowRateCFM * 28.316847

        For ix As Integer = 0 To rec.channelData.Count - 1

            '
            '   PMx is the mass of ALL the particles below x size.
            '   Need a special case for that smallest channel
            '
            a1 = rec.channelData(ix).chSizeUm
            ' The upper bound of each channel is the next channel's size; the last channel uses 20
            ' as its upper bound.
            If (ix < rec.channelData.Count - 1) Then
                a2 = rec.channelData(ix + 1).chSizeUm
            Else
                a2 = 20
            End If
            ' Midpoint size: channels at 0.3 and 0.5 give a = 0.4.
            a = (a1 + a2) / 2
            c = rec.channelData(ix).chDeltaCount

            If (minutes > 0) Then
                r = c / (minutes * volumeCf)
            Else
                r = 0
            End If

            ' Channel 0 only computes its own mass and writes no PM column; massNext starts at 0.
            If (ix = 0) Then
                first = False
                '
                '   The derived mass calculation is in pg, convert it to ug for ease of use.
                '
                massPm = (0.5235987755982988 * a ^ 3 * 2.5 * r / 1000)
                ' Rounds half up to two decimals: a = 0.4 and r = 1000 give 0.0838, which becomes
                ' Int(8.88) / 100 = 0.08.
                massPm = Int(massPm * 100 + 0.5) / 100
                massNext = 0
            Else
                ' Adds the previous channel's mass, so the column for each channel's lower size
                ' holds the summed mass of every smaller channel. For sizes 0.3, 0.5 and 1.0,
                ' PM00.50 holds channel 0's mass and PM01.00 holds channels 0 and 1.
                massNext = massNext + massPm

                ' Channels of size 0.01 or less get no PM column and no new mass of their own.
                If (a1 > 0.01) Then
                    ' The format pads to two integer and two decimal digits, so 2.5 becomes
                    ' "PM02.50".
                    colName = String.Format("PM{0:00.00}", a1)

                    If (ix > 0) Then
                        If (Not row.Table.Columns.Contains(colName)) Then
                            row.Table.Columns.Add(colName)
                        End If
                        If (row.Table.Columns.Contains(colName)) Then
                            row.Item(colName) = massNext.ToString("F2")
                        End If
                    End If
                    '
                    '   The derived mass calculation is in pg, convert it to ug for ease of use.
                    '
                    massPm = (0.5235987755982988 * a ^ 3 * 2.5 * r / 1000)
                    massPm = Int(massPm * 100.0 + 0.5) / 100
                End If
            End If
        Next
        '
        ' Accumulate the final total mass
        '
        t = massNext + massPm

        ' TPM is the running sum plus the last channel's mass; with one channel, massNext is 0 and
        ' TPM equals that channel's mass.
        colName = "TPM"
        If (Not row.Table.Columns.Contains(colName)) Then
            row.Table.Columns.Add(colName)
        End If
        If (row.Table.Columns.Contains(colName)) Then
            row.Item(colName) = t.ToString("F2")
        End If

    End Sub

    Public Sub AddCntsDiffRaw(ByVal row As Data.DataRow, rec As DataRecord)
        Dim colName As Object

        ' CntsDiffRaw
        For ix As Integer = 0 To rec.channelData.Count - 1
            colName = String.Format("CntsDiffRaw Ch{0:0}", ix + 1)

            '
            '   check val, and set it using a string val
            '
            If (Not row.Table.Columns.Contains(colName)) Then
                row.Table.Columns.Add(colName)
            End If
            If (row.Table.Columns.Contains(colName)) Then
                ' Raw delta counts with no volume scaling, rounded and culture-grouped by "N0".
                row.Item(colName) = rec.channelData(ix).chDeltaCount.ToString("N0")
            End If

        Next
    End Sub

    Public Sub AddCntsDiffFT3(ByVal row As Data.DataRow, rec As DataRecord)
        Dim deltaCount As Single
        Dim cf As Double
        Dim fround As Single
        Dim colName As Object

        ' CFM divided by 60 gives the flow per second, so sampleTimeSec * cf is the sampled
        ' volume.
        cf = rec.sampleFlowRateCFM / 60.0

        ' CntsDiffFT3
        For ix As Integer = 0 To rec.channelData.Count - 1
            colName = String.Format("CntsDiffFT3 Ch{0:0}", ix + 1)

            '
            '   check val, and set it using a string val
            '
            If (Not row.Table.Columns.Contains(colName)) Then
                row.Table.Columns.Add(colName)
            End If
            If (row.Table.Columns.Contains(colName)) Then
                deltaCount = rec.channelData(ix).chDeltaCount
                If (rec.sampleTimeSec > 0) Then
                    ' Floors counts per sampled volume: 1200 counts, 60 s and 0.1 CFM give a
                    ' volume of 0.1 and a result of 12000. Floor rounds negative results toward
                    ' minus infinity.
                    fround = Math.Floor(deltaCount / (rec.sampleTimeSec * cf))
                Else
                    fround = 0
                End If
                Dim fv As Double = fround
                ' Stored back into the shared channel array so that AnnCntsCumFT3 can sum it
                ' later.
                rec.channelData(ix).chFt3 = fround
                row.Item(colName) = fv.ToString("N0")      ' NOTE - may need to add mod() which cannot be done
            End If
        Next
    End Sub

    Public Sub AddCntsDiffM3(ByVal row As Data.DataRow, rec As DataRecord)
        Dim deltaCount As Single
        Dim cf As Single
        Dim fround As Single
        Dim colName As Object

        cf = rec.sampleFlowRateCFM / 60.0
        ' Same flow per second, scaled by 0.028316847 and held in Single, unlike the Double used
        ' for FT3. The same 1200 counts give roughly 424 thousand.
        cf = cf * 0.028316847

        ' CntsDiffM3
        For ix As Integer = 0 To rec.channelData.Count - 1
            colName = String.Format("CntsDiffM3 Ch{0:0}", ix + 1)

            '
            '   check val, and set it using a string val
            '
            If (Not row.Table.Columns.Contains(colName)) Then
                row.Table.Columns.Add(colName)
            End If
            If (row.Table.Columns.Contains(colName)) Then
                deltaCount = rec.channelData(ix).chDeltaCount
                If (rec.sampleTimeSec > 0) Then
                    fround = Math.Floor(deltaCount / (rec.sampleTimeSec * cf))
                Else
                    fround = 0
                End If
                Dim fv As Double = fround
                ' Stored for AddCntsCumM3, which sums these values.
                rec.channelData(ix).chM3 = fround
                row.Item(colName) = fv.ToString("N0")      ' NOTE - may need to add mod() which cannot be done
            End If
        Next
    End Sub

    Public Sub AddTempF(ByVal row As Data.DataRow, rec As DataRecord)
        Dim colName As Object

        colName = "TempF"

        '
        '   check val, and set it using a string val
        '
        If (Not row.Table.Columns.Contains(colName)) Then
            row.Table.Columns.Add(colName)
        End If
        ' No Contains check is needed, because the column was just ensured above; the cell gets
        ' TempFormat's text, either Fahrenheit or a sentinel message.
        row.Item(colName) = DataRecords.TempFormat(rec.tempC, DataRecords.TempUnits.TU_F)
    End Sub


    '
    '   create the columns with units
    '
    Public Sub AddCountUnits(ByVal row As Data.DataRow, rec As DataRecord)

        ' Order matters: the two per-volume diff methods must run before AnnCntsCumFT3 and
        ' AddCntsCumM3, which sum the chFt3 and chM3 values written here.
        AddCntsDiffRaw(row, rec)        ' CntsDiffRaw
        AddCntsDiffFT3(row, rec)        ' CntsDiffFT3 - 'NOTE - negative roundoff 
        AddCntsDiffM3(row, rec)

        AddCntsCumRaw(row, rec)         ' CntsCumRaw
        AnnCntsCumFT3(row, rec)         ' CntsCumFT3
        AddCntsCumM3(row, rec)

        ' AddPM and AddTempF only read the record and its channel fields, so they are not tied to
        ' the order above.
        AddPM(row, rec)
        AddTempF(row, rec)

    End Sub


    '   the formatter adds the header and units. the record could just be lists of the data w/ the header...
    '
    Public Sub TableAddRow(rec As DataRecord, ByRef dt As Data.DataTable)
        Dim row As Data.DataRow
        Dim dataList As New List(Of String)

        ' statusBits is widened into a BitVector32 so that its low bits can be tested by mask.
        Dim bv As New Collections.Specialized.BitVector32(rec.statusBits)
        Dim laserOkMask As Integer
        Dim flowOkMask As Integer
        Dim tempOkMask As Integer
        Dim rhOkMask As Integer

        ' Chained CreateMask calls give masks 1, 2, 4 and 8: laser is bit 0, flow bit 1,
        ' temperature bit 2 and RH bit 3.
        laserOkMask = bv.[CreateMask]()
        flowOkMask = bv.[CreateMask](laserOkMask)
        tempOkMask = bv.[CreateMask](flowOkMask)
        rhOkMask = bv.[CreateMask](tempOkMask)

        ' Date and time use current-culture short date and long time ("T") formats of the
        ' converted clock value.
        dataList.Add(GlobalData.RtccToDateTime(rec.dateTime, True).ToShortDateString)
        dataList.Add(GlobalData.RtccToDateTime(rec.dateTime, True).ToString("T"))

        dataList.Add(rec.location)
        dataList.Add(rec.annotation)

        ' Sample time is shown to three decimals and flow to one.
        dataList.Add(rec.sampleTimeSec.ToString("F3"))
        dataList.Add(rec.sampleFlowRateCFM.ToString("F1"))

        '   status bits
        If (bv.Item(laserOkMask)) Then
            dataList.Add("1")
        Else
            dataList.Add("0")
        End If
        If (bv.Item(flowOkMask)) Then
            dataList.Add("1")
        Else
            dataList.Add("0")
        End If
        If (bv.Item(tempOkMask)) Then
            dataList.Add("1")
        Else
            dataList.Add("0")
        End If
        If (bv.Item(rhOkMask)) Then
            dataList.Add("1")
        Else
            dataList.Add("0")
        End If

        ' Numeric fields are implicitly converted to strings in the current culture as they are
        ' added to the string list.
        dataList.Add(rec.tempC)
        dataList.Add(rec.rh)
        dataList.Add(rec.Co2)
        dataList.Add(rec.Voc)

        dataList.Add(rec.barPres)

        '   now append channel data columns
        For ix As Integer = 0 To rec.channelData.Count - 1
            ' Each channel adds three values (size, delta count, alarm) after the 15 fixed ones,
            ' so six channels give 33 values. Rows.Add throws if there are more values than
            ' columns.
            dataList.Add(rec.channelData(ix).chSizeUm.ToString("F2"))
            dataList.Add(rec.channelData(ix).chDeltaCount)

            dataList.Add(rec.channelData(ix).chAlarm)
        Next

        '   actual row insert
        row = dt.Rows.Add(dataList.ToArray())

        '   createa all the units real time
        AddCountUnits(row, rec)

    End Sub

    '
    '   methods used to fmt temp etc
    '

    Public Function TempFormat(tempIn As Single, tempUnits As TempUnits) As String
        Dim tempStr As String

        ' Sentinels are compared as exact Single values: 99.8 shows as "Sens. Err" and 99.9 as "No
        ' Sensor", whatever the units.
        If (tempIn = 99.8F) Then
            tempStr = "Sens. Err"
        ElseIf (tempIn = 99.9F) Then
            tempStr = "No Sensor"
        ElseIf (tempUnits = TempUnits.TU_F) Then
            ' Fahrenheit conversion, implicitly turned into a string: 25 gives 77.
            tempStr = (tempIn * 9 / 5 + 32)
        Else
            tempStr = tempIn
        End If

        Return tempStr
    End Function


    '
    '   not needed - rh is ushort
    '
    Public Function RhFormat(rh As UInt16) As String
        ' Only the values 0 and 1 are mapped to text; every other value prints as a number.
        If (rh = RH_DEVICE_ERR) Then
            Return "Sens. Err"
        ElseIf (rh = RH_NO_DEVICE) Then
            Return "No Sensor"
        End If
        Return rh.ToString
    End Function

    Public Function Co2Format(co2 As UInt16) As String
        ' 65533 and 65534 mean over range and 65535 means no sensor; all other values print as
        ' numbers.
        If (co2 = 65533) Or (co2 = 65534) Then
            Return "Over Range"
        ElseIf (co2 = 65535) Then      '   q - which looks better - black, 0, -1 - all same 16 bit 
            Return "No Sensor"
        End If

        Return co2.ToString
    End Function

    Public Function TvocFormat(tvoc As UInt16) As String
        '   need two bytes for this
        If (tvoc = 65533) Or (tvoc = 65534) Then
            Return "Over Range"
        ElseIf (tvoc = 65535) Then
            Return "No Sensor"
        End If

        Return tvoc.ToString
    End Function

End Module
'>> Ends Module DataRecords.vb'
