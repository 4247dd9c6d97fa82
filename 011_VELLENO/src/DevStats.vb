''' <summary>
''' Holds one device statistics record in the shared _DevStats and moves it between three forms: a
''' received binary message read by FromMessageData, labeled text built by ToText and read back by
''' FromText, and an outgoing byte array built by MsgSetDevStats. Each conversion handles the same
''' twelve leading fields in the same order and then branches on DevType, so the DevType value
''' decides which of the remaining fields exist in each form and where they sit. FromMessageData
''' returns ToText's output, so a successful parse yields exactly the text FromText expects. Because
''' all four routines share _DevStats, a parse changes what the next ToText or MsgSetDevStats call
''' sees.
''' </summary>
Module DevStats
    ''' <summary>
    ''' Shared record that every routine here reads or fills; it is a Structure, so assigning it to
    ''' a local copies every field, which FromMessageData relies on to roll back a failed parse.
    ''' </summary>
    Public _DevStats As DevStatsStruct
    ''' <summary>
    ''' Set only by FromMessageData, from the byte after the DevType block, and read only by ToText;
    ''' FromText and MsgSetDevStats neither set it nor write it out.
    ''' </summary>
    Private _CheckByte As Byte
    ''' <summary>
    ''' Labels are right-aligned to this width in ToText's "{0,12} {1}" format, so for a label of 12
    ''' characters or fewer Substring(colWidth) returns the separating space plus the value, and the
    ''' Parse calls accept that space as leading white space.
    ''' </summary>
    Private Const colWidth As Integer = 12


    ''' <summary>
    ''' A DevType branch that does not touch a field leaves its earlier value in place, so a field
    ''' outside the current DevType's set can hold data from a previous record; only the
    ''' unknown-DevType branches clear them.
    ''' </summary>
    Public Structure DevStatsStruct
        Public StructRev As Byte
        Public StructLen As Byte
        Public DevType As UInt16
        Public OnSecs As UInt32
        Public ErrMask As UInt16
        Public ErrLast As UInt16      'Save last error
        Public ErrValue As UInt32     'Save first_last value
        Public ErrTotal As UInt16     'Total Error Counts

        Public MinTmpCenC As Short 'Centi Deg C
        Public MaxTmpCenC As Short
        Public MinRhCenPct As Short 'Centi Percent Rh
        Public MaxRhCenPct As Short
        Public MinCO2Ppm As Short
        Public MaxCO2Ppm As Short
        Public MinVocPpm As Short
        Public MaxVocPpb As Short
        Public TmpSlope As UInt16
        Public TmpOffset As Short
        Public RhSlope As UInt16
        Public RhOffset As Short
        Public Co2Slope As UInt16
        Public Co2Offset As Short
        Public VocOffset As Short
        Public Co2CalZero As Single 'Volts at 0 ppm Co2
        Public Co2CalSpan As Single 'Sensor Volts at Co2FacCalSpan
        Public Co2CalTmp As Single 'Nominally 30.0 deg C, validate, set value with FacCal
        Public VocCalZeroV As Single
        Public VocCalSpanV As Single
        Public VocCalSpanPpb As Single
        Public Co2FacCalZero As Single
        Public Co2FacCalSpan As Single
        Public Co2FacCalTmp As Single
        Public VocFacCalZeroV As Single
        Public VocFacCalSpanV As Single
        Public VocFacCalSpanPpb As Single


    End Structure

    ''' <summary>
    ''' Layout read, little-endian as BinaryReader always reads: 4 skipped bytes, a 26-byte header,
    ''' the DevType block (PTH 8 bytes, the Co2 types 16, Sai 68, any other 0), then the check byte,
    ''' so a PTH message needs 39 bytes and a Sai message 99. Bytes after the check byte are
    ''' ignored, and a message that ends early returns an empty string.
    ''' </summary>
    Public Function FromMessageData(ByVal msg() As Byte) As String
        Dim msStruct As New IO.MemoryStream(msg, 0, msg.Length)
        Dim brStruct As New IO.BinaryReader(msStruct)
        ' Copies taken before any field changes, since a read that fails partway would otherwise
        ' leave a mix of new and old fields.
        Dim savedStats As DevStatsStruct = _DevStats
        Dim savedCheck As Byte = _CheckByte

        Try
            With _DevStats
                brStruct.ReadBytes(4) 'Keep
                .StructRev = brStruct.ReadByte
                .StructLen = brStruct.ReadByte
                .DevType = brStruct.ReadUInt16
                .OnSecs = brStruct.ReadUInt32
                .ErrMask = brStruct.ReadUInt16
                .ErrLast = brStruct.ReadUInt16
                .ErrValue = brStruct.ReadUInt32
                .ErrTotal = brStruct.ReadUInt16
                .MinTmpCenC = brStruct.ReadInt16
                .MaxTmpCenC = brStruct.ReadInt16
                .MinRhCenPct = brStruct.ReadInt16
                .MaxRhCenPct = brStruct.ReadInt16

                ' This branch must match the same branch in ToText, FromText and MsgSetDevStats;
                ' adding a DevType or a field means changing all four with the same order.
                Select Case .DevType
                    ' Only the temperature and humidity slopes and offsets are read here; the CO2
                    ' and VOC fields keep earlier values, which no PTH branch reads.
                    Case DevType.PTH
                        .TmpSlope = brStruct.ReadUInt16
                        .TmpOffset = brStruct.ReadInt16
                        .RhSlope = brStruct.ReadUInt16
                        .RhOffset = brStruct.ReadInt16

                    Case DevType.Co2, DevType.Co2Welrabex
                        .MinCO2Ppm = brStruct.ReadInt16
                        .MaxCO2Ppm = brStruct.ReadInt16
                        .TmpSlope = brStruct.ReadUInt16
                        .TmpOffset = brStruct.ReadInt16
                        .RhSlope = brStruct.ReadUInt16
                        .RhOffset = brStruct.ReadInt16
                        .Co2Slope = brStruct.ReadUInt16
                        .Co2Offset = brStruct.ReadInt16

                    ' Unlike the Co2 branch, no Co2Slope is read; the ten 16-bit values are
                    ' followed by twelve 4-byte Singles, 20 + 48 = 68 bytes.
                    Case DevType.Sai
                        .MinCO2Ppm = brStruct.ReadInt16
                        .MaxCO2Ppm = brStruct.ReadInt16
                        .MinVocPpm = brStruct.ReadInt16
                        .MaxVocPpb = brStruct.ReadInt16
                        .TmpSlope = brStruct.ReadUInt16
                        .TmpOffset = brStruct.ReadInt16
                        .RhSlope = brStruct.ReadUInt16
                        .RhOffset = brStruct.ReadInt16
                        .Co2Offset = brStruct.ReadInt16
                        .VocOffset = brStruct.ReadInt16

                        .Co2CalZero = brStruct.ReadSingle
                        .Co2CalSpan = brStruct.ReadSingle
                        .Co2CalTmp = brStruct.ReadSingle
                        .VocCalZeroV = brStruct.ReadSingle
                        .VocCalSpanV = brStruct.ReadSingle
                        .VocCalSpanPpb = brStruct.ReadSingle

                        .Co2FacCalZero = brStruct.ReadSingle
                        .Co2FacCalSpan = brStruct.ReadSingle
                        .Co2FacCalTmp = brStruct.ReadSingle
                        .VocFacCalZeroV = brStruct.ReadSingle
                        .VocFacCalSpanV = brStruct.ReadSingle
                        .VocFacCalSpanPpb = brStruct.ReadSingle

                    ' An unknown DevType carries no extra bytes, so the check byte comes straight
                    ' after the header, and every type-specific field is cleared so nothing from
                    ' an earlier device remains.
                    Case Else
                        .MinCO2Ppm = 0
                        .MaxCO2Ppm = 0
                        .MinVocPpm = 0
                        .MaxVocPpb = 0
                        .TmpSlope = 0
                        .TmpOffset = 0
                        .RhSlope = 0
                        .RhOffset = 0
                        .Co2Slope = 0
                        .Co2Offset = 0
                        .VocOffset = 0

                        .Co2CalZero = 0.0!
                        .Co2CalSpan = 0.0!
                        .Co2CalTmp = 0.0!
                        .VocCalZeroV = 0.0!
                        .VocCalSpanV = 0.0!
                        .VocCalSpanPpb = 0.0!

                        .Co2FacCalZero = 0.0!
                        .Co2FacCalSpan = 0.0!
                        .Co2FacCalTmp = 0.0!
                        .VocFacCalZeroV = 0.0!
                        .VocFacCalSpanV = 0.0!
                        .VocFacCalSpanPpb = 0.0!


                End Select

                ' Read last, so a message too short to reach the check byte fails here and still
                ' triggers the rollback below.
                _CheckByte = brStruct.ReadByte


            End With


        Catch ex As Exception
            ' The exception text is shown to the user, then both shared values are put back as
            ' they were before the call.
            MsgBox(ex.Message)
            _DevStats = savedStats
            _CheckByte = savedCheck
            Return String.Empty
        End Try

        ' Built from the record just parsed, so it includes the new check byte.
        Return (ToText)

    End Function


    ''' <summary>
    ''' Expects the text in the exact line order ToText produces, with each value starting at column
    ''' colWidth, or after the label when the label is longer. The DevType line decides which lines
    ''' are read next. The Check Byte line and any later lines are ignored. Returns False at the
    ''' first line that is missing, too short or fails to parse, and fields parsed before it stay
    ''' changed.
    ''' </summary>
    Public Function FromText(ByVal txt As String) As Boolean
        Dim sr As New System.IO.StringReader(txt)
        Dim ok As Boolean = True

        Try

            With _DevStats
                ' Labels are never compared, so any text with values at these positions and in
                ' this order parses, whatever the labels say.
                .StructRev = Byte.Parse(sr.ReadLine.Substring(colWidth))
                .StructLen = Byte.Parse(sr.ReadLine.Substring(colWidth))
                ' Parsed before the branch below, so the same DevType decides which lines follow,
                ' as it did in ToText.
                .DevType = UInt16.Parse(sr.ReadLine.Substring(colWidth))
                .OnSecs = UInt32.Parse(sr.ReadLine.Substring(colWidth))

                .ErrMask = UInt16.Parse(sr.ReadLine.Substring(colWidth))
                .ErrLast = UInt16.Parse(sr.ReadLine.Substring(colWidth))
                .ErrValue = UInt32.Parse(sr.ReadLine.Substring(colWidth))
                .ErrTotal = UInt16.Parse(sr.ReadLine.Substring(colWidth))
                .MinTmpCenC = Short.Parse(sr.ReadLine.Substring(colWidth))
                .MaxTmpCenC = Short.Parse(sr.ReadLine.Substring(colWidth))
                .MinRhCenPct = Short.Parse(sr.ReadLine.Substring(colWidth))
                .MaxRhCenPct = Short.Parse(sr.ReadLine.Substring(colWidth))

                Select Case .DevType
                    Case DevType.PTH
                        .TmpSlope = UInt16.Parse(sr.ReadLine.Substring(colWidth))
                        .TmpOffset = Short.Parse(sr.ReadLine.Substring(colWidth))
                        .RhSlope = UInt16.Parse(sr.ReadLine.Substring(colWidth))
                        .RhOffset = Short.Parse(sr.ReadLine.Substring(colWidth))

                    Case DevType.Co2, DevType.Co2Welrabex
                        .MinCO2Ppm = Short.Parse(sr.ReadLine.Substring(colWidth))
                        .MaxCO2Ppm = Short.Parse(sr.ReadLine.Substring(colWidth))
                        .TmpSlope = UInt16.Parse(sr.ReadLine.Substring(colWidth))
                        .TmpOffset = Short.Parse(sr.ReadLine.Substring(colWidth))
                        .RhSlope = UInt16.Parse(sr.ReadLine.Substring(colWidth))
                        .RhOffset = Short.Parse(sr.ReadLine.Substring(colWidth))
                        .Co2Slope = UInt16.Parse(sr.ReadLine.Substring(colWidth))
                        .Co2Offset = Short.Parse(sr.ReadLine.Substring(colWidth))

                    Case DevType.Sai
                        .MinCO2Ppm = Short.Parse(sr.ReadLine.Substring(colWidth))
                        .MaxCO2Ppm = Short.Parse(sr.ReadLine.Substring(colWidth))
                        .MinVocPpm = Short.Parse(sr.ReadLine.Substring(colWidth))
                        .MaxVocPpb = Short.Parse(sr.ReadLine.Substring(colWidth))
                        .TmpSlope = UInt16.Parse(sr.ReadLine.Substring(colWidth))
                        .TmpOffset = Short.Parse(sr.ReadLine.Substring(colWidth))
                        .RhSlope = UInt16.Parse(sr.ReadLine.Substring(colWidth))
                        .RhOffset = Short.Parse(sr.ReadLine.Substring(colWidth))
                        .Co2Offset = Short.Parse(sr.ReadLine.Substring(colWidth))
                        .VocOffset = Short.Parse(sr.ReadLine.Substring(colWidth))

                        .Co2CalZero = Single.Parse(sr.ReadLine.Substring(colWidth))
                        .Co2CalSpan = Single.Parse(sr.ReadLine.Substring(colWidth))
                        .Co2CalTmp = Single.Parse(sr.ReadLine.Substring(colWidth))
                        .VocCalZeroV = Single.Parse(sr.ReadLine.Substring(colWidth))
                        .VocCalSpanV = Single.Parse(sr.ReadLine.Substring(colWidth))
                        ' "VocCalSpanPpb", "Co2FacCalZero", "Co2FacCalSpan" and the VocFac labels
                        ' are longer than colWidth and push their values right, so ValueText is
                        ' used for them; "Co2FacCalTmp" is exactly 12 characters and still fits
                        ' Substring.
                        .VocCalSpanPpb = Single.Parse(ValueText(sr.ReadLine))

                        .Co2FacCalZero = Single.Parse(ValueText(sr.ReadLine))
                        .Co2FacCalSpan = Single.Parse(ValueText(sr.ReadLine))
                        .Co2FacCalTmp = Single.Parse(sr.ReadLine.Substring(colWidth))
                        .VocFacCalZeroV = Single.Parse(ValueText(sr.ReadLine))
                        .VocFacCalSpanV = Single.Parse(ValueText(sr.ReadLine))
                        .VocFacCalSpanPpb = Single.Parse(ValueText(sr.ReadLine))

                    ' ToText wrote a single "Bad DevType" line here, and no more lines are read;
                    ' the fields are zeroed as in FromMessageData.
                    Case Else
                        .MinCO2Ppm = 0
                        .MaxCO2Ppm = 0
                        .MinVocPpm = 0
                        .MaxVocPpb = 0
                        .TmpSlope = 0
                        .TmpOffset = 0
                        .RhSlope = 0
                        .RhOffset = 0
                        .Co2Slope = 0
                        .Co2Offset = 0
                        .VocOffset = 0

                        .Co2CalZero = 0.0!
                        .Co2CalSpan = 0.0!
                        .Co2CalTmp = 0.0!
                        .VocCalZeroV = 0.0!
                        .VocCalSpanV = 0.0!
                        .VocCalSpanPpb = 0.0!

                        .Co2FacCalZero = 0.0!
                        .Co2FacCalSpan = 0.0!
                        .Co2FacCalTmp = 0.0!
                        .VocFacCalZeroV = 0.0!
                        .VocFacCalSpanV = 0.0!
                        .VocFacCalSpanPpb = 0.0!

                End Select

            End With


        Catch ex As Exception
            ' Exception.ToString already contains the message, so the message appears twice.
            MessageBox.Show(ex.Message & ex.ToString)
            ok = False
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Returns the text after the last space in the part of the line from colWidth on. Example:
    ''' "VocFacCalSpanPpb 1.5" gives "nPpb 1.5" from Substring(12), the last space is at index 4,
    ''' and "1.5" is returned. A line shorter than colWidth throws.
    ''' </summary>
    Private Function ValueText(ByVal line As String) As String
        Dim v As String = line.Substring(colWidth)
        Return v.Substring(v.LastIndexOf(" "c) + 1)
    End Function

    ''' <summary>
    ''' Writes one "label value" line per field in the order FromText reads them, plus a final Check
    ''' Byte line. Numbers are formatted with the current culture and FromText parses with the
    ''' current culture, so text moved between cultures with different number formats may not parse
    ''' back.
    ''' </summary>
    Private Function ToText() As String
        Dim sb As New System.Text.StringBuilder
        ' Example: ("DevType", 3) becomes five spaces, "DevType", a space and "3", so the value
        ' starts at index 13; a label longer than 12 is not cut and pushes its value right.
        Dim fmt As String = "{0," & colWidth.ToString & "} {1}" & vbCrLf
        With _DevStats
            sb.AppendFormat(fmt, "StructRev", .StructRev)
            sb.AppendFormat(fmt, "StructLen", .StructLen)
            sb.AppendFormat(fmt, "DevType", .DevType)
            sb.AppendFormat(fmt, "OnSecs", .OnSecs)
            ' Written in decimal, unlike DevValue's hex ErrMask, because FromText reads it back
            ' with UInt16.Parse.
            sb.AppendFormat(fmt, "ErrMask", .ErrMask)
            sb.AppendFormat(fmt, "ErrLast", .ErrLast)
            sb.AppendFormat(fmt, "ErrValue", .ErrValue)
            sb.AppendFormat(fmt, "ErrTotal", .ErrTotal)
            sb.AppendFormat(fmt, "MinTmpCenC", .MinTmpCenC)
            sb.AppendFormat(fmt, "MaxTmpCenC", .MaxTmpCenC)
            sb.AppendFormat(fmt, "MinRhCenPct", .MinRhCenPct)
            sb.AppendFormat(fmt, "MaxRhCenPct", .MaxRhCenPct)

            Select Case .DevType
                Case DevType.PTH
                    sb.AppendFormat(fmt, "TmpSlope", .TmpSlope)
                    sb.AppendFormat(fmt, "TmpOffset", .TmpOffset)
                    sb.AppendFormat(fmt, "RhSlope", .RhSlope)
                    sb.AppendFormat(fmt, "RhOffset", .RhOffset)

                Case DevType.Co2, DevType.Co2Welrabex
                    sb.AppendFormat(fmt, "MinCO2Ppm", .MinCO2Ppm)
                    sb.AppendFormat(fmt, "MaxCO2Ppm", .MaxCO2Ppm)
                    sb.AppendFormat(fmt, "TmpSlope", .TmpSlope)
                    sb.AppendFormat(fmt, "TmpOffset", .TmpOffset)
                    sb.AppendFormat(fmt, "RhSlope", .RhSlope)
                    sb.AppendFormat(fmt, "RhOffset", .RhOffset)
                    sb.AppendFormat(fmt, "CO2Slope", .Co2Slope)
                    sb.AppendFormat(fmt, "CO2Offset", .Co2Offset)

                Case DevType.Sai
                    sb.AppendFormat(fmt, "MinCO2Ppm", .MinCO2Ppm)
                    sb.AppendFormat(fmt, "MaxCO2Ppm", .MaxCO2Ppm)
                    sb.AppendFormat(fmt, "MinVocPpm", .MinVocPpm)
                    sb.AppendFormat(fmt, "MaxVocPpb", .MaxVocPpb)
                    sb.AppendFormat(fmt, "TmpSlope", .TmpSlope)
                    sb.AppendFormat(fmt, "TmpOffset", .TmpOffset)
                    sb.AppendFormat(fmt, "RhSlope", .RhSlope)
                    sb.AppendFormat(fmt, "RhOffset", .RhOffset)
                    sb.AppendFormat(fmt, "Co2Offset", .Co2Offset)
                    sb.AppendFormat(fmt, "VocOffset", .VocOffset)

                    sb.AppendFormat(fmt, "Co2CalZero", .Co2CalZero)
                    sb.AppendFormat(fmt, "Co2CalSpan", .Co2CalSpan)
                    sb.AppendFormat(fmt, "Co2CalTmp", .Co2CalTmp)
                    sb.AppendFormat(fmt, "VocCalZeroV", .VocCalZeroV)
                    sb.AppendFormat(fmt, "VocCalSpanV", .VocCalSpanV)
                    sb.AppendFormat(fmt, "VocCalSpanPpb", .VocCalSpanPpb)

                    sb.AppendFormat(fmt, "Co2FacCalZero", .Co2FacCalZero)
                    sb.AppendFormat(fmt, "Co2FacCalSpan", .Co2FacCalSpan)
                    sb.AppendFormat(fmt, "Co2FacCalTmp", .Co2FacCalTmp)
                    sb.AppendFormat(fmt, "VocFacCalZeroV", .VocFacCalZeroV)
                    sb.AppendFormat(fmt, "VocFacCalSpanV", .VocFacCalSpanV)
                    sb.AppendFormat(fmt, "VocFacCalSpanPpb", .VocFacCalSpanPpb)


                Case Else
                    ' A plain line with no value column, which FromText never reaches because it
                    ' stops after the header for an unknown DevType.
                    sb.AppendLine("Bad DevType")
            End Select
            sb.AppendFormat(fmt, "Check Byte", "0x" & _CheckByte.ToString("X2"))
        End With
        Return sb.ToString
    End Function


    ''' <summary>
    ''' Writes _DevStats into msgData in the same little-endian field order FromMessageData reads,
    ''' but without the four leading bytes and without a check byte; returns True on every path.
    ''' Example: a PTH record yields 26 + 8 = 34 bytes, a Sai record 26 + 68 = 94.
    ''' </summary>
    Public Function MsgSetDevStats(ByRef msgData() As Byte) As Boolean
        ' Replaces the caller's array with a 257-byte scratch buffer, larger than the biggest
        ' 94-byte layout; the MemoryStream writes into this fixed buffer.
        ReDim msgData(256)
        Dim ok As Boolean
        Dim msStruct As New IO.MemoryStream(msgData, 0, msgData.Length)
        Dim bwStruct As New IO.BinaryWriter(msStruct)

        With _DevStats

            bwStruct.Write(.StructRev)
            bwStruct.Write(.StructLen)
            bwStruct.Write(.DevType)
            bwStruct.Write(.OnSecs)
            bwStruct.Write(.ErrMask)
            bwStruct.Write(.ErrLast)
            bwStruct.Write(.ErrValue)
            bwStruct.Write(.ErrTotal)
            bwStruct.Write(.MinTmpCenC)
            bwStruct.Write(.MaxTmpCenC)
            bwStruct.Write(.MinRhCenPct)
            bwStruct.Write(.MaxRhCenPct)

            ' An unknown DevType writes only the 26-byte header.
            Select Case .DevType
                Case DevType.PTH
                    bwStruct.Write(.TmpSlope)
                    bwStruct.Write(.TmpOffset)
                    bwStruct.Write(.RhSlope)
                    bwStruct.Write(.RhOffset)

                Case DevType.Co2, DevType.Co2Welrabex
                    bwStruct.Write(.MinCO2Ppm)
                    bwStruct.Write(.MaxCO2Ppm)
                    bwStruct.Write(.TmpSlope)
                    bwStruct.Write(.TmpOffset)
                    bwStruct.Write(.RhSlope)
                    bwStruct.Write(.RhOffset)
                    bwStruct.Write(.Co2Slope)
                    bwStruct.Write(.Co2Offset)

                Case DevType.Sai
                    bwStruct.Write(.MinCO2Ppm)
                    bwStruct.Write(.MaxCO2Ppm)
                    bwStruct.Write(.MinVocPpm)
                    bwStruct.Write(.MaxVocPpb)
                    bwStruct.Write(.TmpSlope)
                    bwStruct.Write(.TmpOffset)
                    bwStruct.Write(.RhSlope)
                    bwStruct.Write(.RhOffset)
                    bwStruct.Write(.Co2Offset)
                    bwStruct.Write(.VocOffset)

                    bwStruct.Write(.Co2CalZero)
                    bwStruct.Write(.Co2CalSpan)
                    bwStruct.Write(.Co2CalTmp)
                    bwStruct.Write(.VocCalZeroV)
                    bwStruct.Write(.VocCalSpanV)
                    bwStruct.Write(.VocCalSpanPpb)

                    bwStruct.Write(.Co2FacCalZero)
                    bwStruct.Write(.Co2FacCalSpan)
                    bwStruct.Write(.Co2FacCalTmp)
                    bwStruct.Write(.VocFacCalZeroV)
                    bwStruct.Write(.VocFacCalSpanV)
                    bwStruct.Write(.VocFacCalSpanPpb)


            End Select

        End With

        ' Trims the buffer to exactly the bytes written: Position is the byte count, so the upper
        ' bound is Position - 1, e.g. 34 bytes give indices 0 to 33.
        ReDim Preserve msgData(bwStruct.BaseStream.Position - 1)
        ok = True

        Return ok

    End Function


End Module
