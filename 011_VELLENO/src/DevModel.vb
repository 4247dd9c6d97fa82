' Holds one device configuration record in the shared _DevModel and converts it between three
' forms: a binary device message, editable text, and an outgoing message. FromMessageData decodes
' bytes into _DevModel and _CheckByte, then calls ToText to render them as label and value lines.
' After the text is edited, MsgSetDevModel passes it through FromText back into _DevModel and then
' writes bytes again. DevType decides which fields exist. The four Select Case blocks must list
' the same fields in the same order, because text is parsed by line position and bytes by stream
' position. Every step reads or overwrites the single module-level record, so the calls are not
' independent of each other.
Imports System.IO
Imports System.Text
Imports System.Reflection

Module DevModel

    ''' <summary>
    ''' Field order here does not define any wire or text layout; the Select Case blocks in each
    ''' method decide which fields are read or written and in what order. Each DevType uses only a
    ''' subset of the fields, and fields outside that subset keep whatever value they last held.
    ''' </summary>
    Public Structure DevModelStruct
        Public StructRev As Byte
        ''' <summary>
        ''' Stored and echoed back exactly as read; nothing here checks it against the length of the
        ''' layout chosen by DevType.
        ''' </summary>
        Public StructLen As Byte
        Public DevType As UInt16
        Public SensCfg As Byte
        Public TmpAccCenC As Int16
        Public TmpResCenC As Int16
        Public RhAccCenPct As Int16
        Public RhResCenPct As Int16
        Public Co2LmpDrvMv As Int16
        Public Co2LmpDrvMaxMv As Int16
        Public Co2LmpOnOffMs As UInt16
        Public Co2FilterK As Single
        Public CO2AccPpm As Int16
        Public CO2ResPpm As Int16
        Public VocLmpDrvMv As Int16
        Public VocLmpDrvMaxMv As Int16
        Public VocFilterK As Single
        Public VocAccPpb As Int16
        Public VocResPpb As Int16
        Public MinTmpCenC As Int16
        Public MaxTmpCenC As Int16
        Public MinRhCenPct As Int16
        Public MaxRhCenPct As Int16
        Public MinCo2PP As Int16
        Public MinCO2Ppm As Int16
        Public MaxCO2Ppm As Int16
        Public MinVocPpb As UInt16
        Public MaxVocPpb As UInt16
        Public Co2Calb As Single
        Public Co2Calc As Single
        Public Co2CalBeta0 As Single
        Public Co2CalAlpha As Single
        Public Co2CalBetaA As Single
    End Structure
    ''' <summary>
    ''' Shared record that all four methods read and overwrite in place; the only copy taken is the
    ''' backup in FromMessageData.
    ''' </summary>
    Public _DevModel As DevModelStruct

    ''' <summary>
    ''' Width of the right-aligned label column in ToText, and the number of characters FromText
    ''' strips from each line before parsing. Every label is at most 11 characters, so the padded
    ''' label plus its separating space keeps each value past this index.
    ''' </summary>
    Const colWidth As Integer = 12

    ''' <summary>
    ''' Last byte of a decoded message, after the layout fields. Only FromMessageData sets it;
    ''' ToText shows it, while FromText and MsgSetDevModel neither parse nor write it.
    ''' </summary>
    Private _CheckByte As Byte

    ''' <summary>
    ''' Decodes a device message into _DevModel and returns it as editable text. If decoding fails
    ''' part way, _DevModel is left as it was and the text is empty.
    ''' </summary>
    Public Function FromMessageData(ByVal msg() As Byte) As String
        ' Built before the Try, so a Nothing msg throws to the caller instead of reaching the
        ' Catch below.
        Dim rd As MemoryStream = New MemoryStream(msg, 0, msg.Length)
        Dim r As BinaryReader = New BinaryReader(rd)
        ' Structures are value types, so these assignments take full copies that the Catch block
        ' can put back.
        Dim savedModel As DevModelStruct = _DevModel
        Dim savedCheck As Byte = _CheckByte
        Try
            With _DevModel
                ' Message bytes 0 to 3 come before the record; MsgSetDevModel does not write them,
                ' so its output starts at StructRev.
                r.ReadBytes(4) ' not used
                .StructRev = r.ReadByte
                .StructLen = r.ReadByte
                ' BinaryReader is little-endian, so the bytes 0x00 0x01 at offsets 6 and 7 give
                ' DevType 256.
                .DevType = r.ReadUInt16

                ' Minimum message length, counting the four skipped bytes and the check byte, is
                ' 25 bytes for 256, 33 for 512 and 513, and 82 for 768. Any bytes after the check
                ' byte are ignored.
                Select Case _DevModel.DevType
                    Case 256
                        ' SEV
                        .TmpAccCenC = r.ReadInt16()
                        .TmpResCenC = r.ReadInt16()
                        .RhAccCenPct = r.ReadInt16()
                        .RhResCenPct = r.ReadInt16()
                        .MinTmpCenC = r.ReadInt16()
                        .MaxTmpCenC = r.ReadInt16()
                        .MinRhCenPct = r.ReadInt16()
                        .MaxRhCenPct = r.ReadInt16()

                    ' DevTypes 512 and 513 share one layout: the 256 fields plus the CO2 accuracy,
                    ' resolution and range fields, in this interleaved order.
                    Case 512, 513
                        ' SEV2, 3
                        .TmpAccCenC = r.ReadInt16()
                        .TmpResCenC = r.ReadInt16()
                        .RhAccCenPct = r.ReadInt16()
                        .RhResCenPct = r.ReadInt16()
                        .CO2AccPpm = r.ReadInt16()
                        .CO2ResPpm = r.ReadInt16()
                        .MinTmpCenC = r.ReadInt16()
                        .MaxTmpCenC = r.ReadInt16()
                        .MinRhCenPct = r.ReadInt16()
                        .MaxRhCenPct = r.ReadInt16()
                        .MinCO2Ppm = r.ReadInt16()
                        .MaxCO2Ppm = r.ReadInt16()

                    Case 768
                        ' SEV4
                        .SensCfg = r.ReadByte
                        .TmpAccCenC = r.ReadInt16()
                        .TmpResCenC = r.ReadInt16()
                        .RhAccCenPct = r.ReadInt16()
                        .RhResCenPct = r.ReadInt16()
                        .Co2LmpDrvMv = r.ReadInt16()
                        .Co2LmpDrvMaxMv = r.ReadInt16()
                        .Co2LmpOnOffMs = r.ReadUInt16()
                        ' ReadSingle takes four bytes as a little-endian IEEE single.
                        .Co2FilterK = r.ReadSingle
                        .CO2AccPpm = r.ReadInt16()
                        .CO2ResPpm = r.ReadInt16()
                        ' The two VOC lamp drive values are read as unsigned and stored in Int16
                        ' fields; MsgSetDevModel writes them back as Int16, so both sides use two
                        ' bytes each.
                        .VocLmpDrvMv = r.ReadUInt16()
                        .VocLmpDrvMaxMv = r.ReadUInt16()
                        .VocFilterK = r.ReadSingle
                        .VocAccPpb = r.ReadInt16()
                        .VocResPpb = r.ReadInt16()
                        .MinTmpCenC = r.ReadInt16()
                        .MaxTmpCenC = r.ReadInt16()
                        .MinRhCenPct = r.ReadInt16()
                        .MaxRhCenPct = r.ReadInt16()
                        .MinCo2PP = r.ReadInt16()
                        .MinCO2Ppm = r.ReadInt16()
                        .MaxCO2Ppm = r.ReadInt16()
                        .MinVocPpb = r.ReadUInt16()
                        .MaxVocPpb = r.ReadUInt16()
                        .Co2Calb = r.ReadSingle()
                        .Co2Calc = r.ReadSingle
                        .Co2CalBeta0 = r.ReadSingle()
                        .Co2CalAlpha = r.ReadSingle()
                        .Co2CalBetaA = r.ReadSingle()

                    ' For an unknown DevType no layout fields are read, so the check byte is taken
                    ' straight after DevType, at offset 8.
                    Case Else
                        ' well it was meant to be, now set everything to 0
                        .SensCfg = 0
                        .TmpAccCenC = 0
                        .TmpResCenC = 0
                        .RhAccCenPct = 0
                        .RhResCenPct = 0
                        .Co2LmpDrvMv = 0
                        .Co2LmpDrvMaxMv = 0
                        .Co2LmpOnOffMs = 0
                        .Co2FilterK = 0
                        .CO2AccPpm = 0
                        .CO2ResPpm = 0
                        .VocLmpDrvMv = 0
                        .VocLmpDrvMaxMv = 0
                        .VocFilterK = 0
                        .VocAccPpb = 0
                        .VocResPpb = 0
                        .MinTmpCenC = 0
                        .MaxTmpCenC = 0
                        .MinRhCenPct = 0
                        .MaxRhCenPct = 0
                        .MinCo2PP = 0
                        .MinCO2Ppm = 0
                        .MaxCO2Ppm = 0
                        .MinVocPpb = 0
                        .MaxVocPpb = 0
                        .Co2Calb = 0
                        .Co2Calc = 0
                        .Co2CalBeta0 = 0
                        .Co2CalAlpha = 0
                        .Co2CalBetaA = 0

                End Select
                ' Read after whichever branch ran, so its offset depends on the layout: 24 for
                ' DevType 256, 32 for 512 and 513, and 81 for 768.
                _CheckByte = r.ReadByte

            End With
        Catch ex As Exception
            ' A message shorter than its layout raises EndOfStreamException.
            MsgBox(ex.Message,,)
            ' _CheckByte is put back along with the record, so neither keeps a mix of old and new
            ' values after a partial read.
            _DevModel = savedModel
            _CheckByte = savedCheck
            Return String.Empty
        End Try
        ' Only reached after a complete read, so the text always shows the freshly decoded record.
        Return ToText()
    End Function
    ''' <summary>
    ''' Parses text, in the order ToText writes it, back into _DevModel. Returns False if any needed
    ''' line is missing, shorter than colWidth, or not a valid number for its field type. Labels are
    ''' never checked and only line position matters, so reordering lines puts values into the wrong
    ''' fields. Fields parsed before a failing line stay changed, since no backup is taken here. The
    ''' trailing Check Byte line and any extra lines are not read.
    ''' </summary>
    Public Function FromText(ByVal txt As String) As Boolean

        Dim reader As StringReader = New System.IO.StringReader(txt)

        Dim success As Boolean = True

        Try
            With _DevModel
                ' Worked example: ToText writes "   StructRev 3", with the label padded to 12
                ' characters; Substring(12) leaves " 3", and Byte.Parse accepts the leading space
                ' and gives 3. A missing line makes ReadLine return Nothing, Substring then
                ' throws, and the Catch turns that into False.
                .StructRev = Byte.Parse(reader.ReadLine().Substring(colWidth))
                .StructLen = Byte.Parse(reader.ReadLine().Substring(colWidth))
                .DevType = UInt16.Parse(reader.ReadLine().Substring(colWidth))

                ' DevType is parsed first and then chooses the layout, so editing it in the text
                ' changes how every following line is read.
                Select Case .DevType
                    Case 256
                        ' SEV
                        .TmpAccCenC = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .TmpResCenC = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .RhAccCenPct = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .RhResCenPct = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MinTmpCenC = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MaxTmpCenC = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MinRhCenPct = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MaxRhCenPct = Int16.Parse(reader.ReadLine().Substring(colWidth))

                    Case 512, 513
                        ' SEV2, 3
                        .TmpAccCenC = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .TmpResCenC = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .RhAccCenPct = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .RhResCenPct = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .CO2AccPpm = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .CO2ResPpm = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MinTmpCenC = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MaxTmpCenC = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MinRhCenPct = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MaxRhCenPct = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MinCO2Ppm = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MaxCO2Ppm = Int16.Parse(reader.ReadLine().Substring(colWidth))

                    Case 768
                        ' SEV4
                        .SensCfg = Byte.Parse(reader.ReadLine().Substring(colWidth))
                        .TmpAccCenC = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .TmpResCenC = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .RhAccCenPct = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .RhResCenPct = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .Co2LmpDrvMv = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .Co2LmpDrvMaxMv = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .Co2LmpOnOffMs = UInt16.Parse(reader.ReadLine().Substring(colWidth))
                        ' The decimal separator written by AppendFormat in ToText and the one
                        ' expected here both come from the current culture.
                        .Co2FilterK = Single.Parse(reader.ReadLine().Substring(colWidth))
                        .CO2AccPpm = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .CO2ResPpm = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .VocLmpDrvMv = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .VocLmpDrvMaxMv = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .VocFilterK = Single.Parse(reader.ReadLine().Substring(colWidth))
                        .VocAccPpb = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .VocResPpb = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MinTmpCenC = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MaxTmpCenC = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MinRhCenPct = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MaxRhCenPct = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MinCo2PP = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MinCO2Ppm = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MaxCO2Ppm = Int16.Parse(reader.ReadLine().Substring(colWidth))
                        .MinVocPpb = UInt16.Parse(reader.ReadLine().Substring(colWidth))
                        .MaxVocPpb = UInt16.Parse(reader.ReadLine().Substring(colWidth))
                        .Co2Calb = Single.Parse(reader.ReadLine().Substring(colWidth))
                        .Co2Calc = Single.Parse(reader.ReadLine().Substring(colWidth))
                        .Co2CalBeta0 = Single.Parse(reader.ReadLine().Substring(colWidth))
                        .Co2CalAlpha = Single.Parse(reader.ReadLine().Substring(colWidth))
                        .Co2CalBetaA = Single.Parse(reader.ReadLine().Substring(colWidth))


                    ' Fields are zeroed rather than parsed, and nothing after the DevType line is
                    ' read.
                    Case Else
                        ' well it was meant to be, now set everything to 0
                        .SensCfg = 0
                        .TmpAccCenC = 0
                        .TmpResCenC = 0
                        .RhAccCenPct = 0
                        .RhResCenPct = 0
                        .Co2LmpDrvMv = 0
                        .Co2LmpDrvMaxMv = 0
                        .Co2LmpOnOffMs = 0
                        .Co2FilterK = 0
                        .CO2AccPpm = 0
                        .CO2ResPpm = 0
                        .VocLmpDrvMv = 0
                        .VocLmpDrvMaxMv = 0
                        .VocFilterK = 0
                        .VocAccPpb = 0
                        .VocResPpb = 0
                        .MinTmpCenC = 0
                        .MaxTmpCenC = 0
                        .MinRhCenPct = 0
                        .MaxRhCenPct = 0
                        .MinCo2PP = 0
                        .MinCO2Ppm = 0
                        .MaxCO2Ppm = 0
                        .MinVocPpb = 0
                        .MaxVocPpb = 0
                        .Co2Calb = 0
                        .Co2Calc = 0
                        .Co2CalBeta0 = 0
                        .Co2CalAlpha = 0
                        .Co2CalBetaA = 0

                        ' warning the CheckByte is not filled
                End Select
            End With
        Catch ex As Exception
            ' Any parse failure lands here; besides this message box, the returned flag is the
            ' only signal the caller gets.
            MessageBox.Show(ex.Message & ex.ToString)
            success = False
        End Try
        Return success
    End Function
    ''' <summary>
    ''' Renders _DevModel as one "label value" line per field of the current DevType, then adds the
    ''' check byte in hex. The line order must match the order FromText parses in; the label text
    ''' itself may differ, because FromText ignores it.
    ''' </summary>
    Private Function ToText() As String

        Dim stringBuilder = New StringBuilder()
        ' Example: with colWidth 12 the format is "{0,12} {1}" plus CRLF, so the label "DevType"
        ' and the value 256 become five spaces, "DevType", a space, then "256".
        Dim fmt As String = "{0," + colWidth.ToString() + "} {1}" & vbCrLf
        With _DevModel
            stringBuilder.AppendFormat(fmt, "StructRev", .StructRev)
            stringBuilder.AppendFormat(fmt, "StructLen", .StructLen)
            stringBuilder.AppendFormat(fmt, "DevType", .DevType)

            Select Case .DevType
                Case 256
                    ' SEV
                    stringBuilder.AppendFormat(fmt, "TmpAccCenC", .TmpAccCenC)
                    stringBuilder.AppendFormat(fmt, "TmpResCenC", .TmpResCenC)
                    stringBuilder.AppendFormat(fmt, "RhAccCenPct", .RhAccCenPct)
                    stringBuilder.AppendFormat(fmt, "RhResCenPct", .RhResCenPct)
                    ' These labels do not spell the field names, but FromText matches lines by
                    ' position, so only their length, at most colWidth, matters.
                    stringBuilder.AppendFormat(fmt, "MinTmpDecC", .MinTmpCenC)
                    stringBuilder.AppendFormat(fmt, "MaxTmpDecC", .MaxTmpCenC)
                    stringBuilder.AppendFormat(fmt, "MinRhDecPct", .MinRhCenPct)
                    stringBuilder.AppendFormat(fmt, "MaxRhDecPct", .MaxRhCenPct)

                Case 512, 513
                    ' SEV2, 3 
                    stringBuilder.AppendFormat(fmt, "TmpAccCenC", .TmpAccCenC)
                    stringBuilder.AppendFormat(fmt, "TmpResCenC", .TmpResCenC)
                    stringBuilder.AppendFormat(fmt, "RhAccCenPct", .RhAccCenPct)
                    stringBuilder.AppendFormat(fmt, "RhResCenPct", .RhResCenPct)
                    stringBuilder.AppendFormat(fmt, "CO2AccPpm", .CO2AccPpm)
                    stringBuilder.AppendFormat(fmt, "CO2ResPpm", .CO2ResPpm)
                    stringBuilder.AppendFormat(fmt, "MinTmpCenC", .MinTmpCenC)
                    stringBuilder.AppendFormat(fmt, "MaxTmpCenC", .MaxTmpCenC)
                    stringBuilder.AppendFormat(fmt, "MinRhCenPct", .MinRhCenPct)
                    stringBuilder.AppendFormat(fmt, "MaxRhCenPct", .MaxRhCenPct)
                    stringBuilder.AppendFormat(fmt, "MinCO2Ppm", .MinCO2Ppm)
                    stringBuilder.AppendFormat(fmt, "MaxCO2Ppm", .MaxCO2Ppm)

                Case 768
                    ' SEV4
                    stringBuilder.AppendFormat(fmt, "SensCfg", .SensCfg)
                    stringBuilder.AppendFormat(fmt, "TmpAccCenC", .TmpAccCenC)
                    stringBuilder.AppendFormat(fmt, "TmpResCenC", .TmpResCenC)
                    stringBuilder.AppendFormat(fmt, "RhAccCenPct", .RhAccCenPct)
                    stringBuilder.AppendFormat(fmt, "RhResCenPct", .RhResCenPct)
                    stringBuilder.AppendFormat(fmt, "Co2LmpDrvMv", .Co2LmpDrvMv)
                    stringBuilder.AppendFormat(fmt, "Co2LmpMaxMv", .Co2LmpDrvMaxMv)
                    stringBuilder.AppendFormat(fmt, "Co2OnOffMs", .Co2LmpOnOffMs)
                    stringBuilder.AppendFormat(fmt, "Co2FilterK", .Co2FilterK)
                    stringBuilder.AppendFormat(fmt, "Co2AccPpm", .CO2AccPpm)
                    stringBuilder.AppendFormat(fmt, "Co2ResPpm", .CO2ResPpm)
                    stringBuilder.AppendFormat(fmt, "VocLmpDrvMv", .VocLmpDrvMv)
                    stringBuilder.AppendFormat(fmt, "VocLmpMaxMv", .VocLmpDrvMaxMv)
                    stringBuilder.AppendFormat(fmt, "VocFilterK", .VocFilterK)
                    stringBuilder.AppendFormat(fmt, "VocAccPpb", .VocAccPpb)
                    stringBuilder.AppendFormat(fmt, "VocResPpb", .VocResPpb)
                    stringBuilder.AppendFormat(fmt, "MinTmpCenC", .MinTmpCenC)
                    stringBuilder.AppendFormat(fmt, "MaxTmpCenC", .MaxTmpCenC)
                    stringBuilder.AppendFormat(fmt, "MinRhCenPct", .MinRhCenPct)
                    stringBuilder.AppendFormat(fmt, "MaxRhCenPct", .MaxRhCenPct)
                    stringBuilder.AppendFormat(fmt, "MinCo2PP", .MinCo2PP)
                    stringBuilder.AppendFormat(fmt, "MinCo2Ppm", .MinCO2Ppm)
                    stringBuilder.AppendFormat(fmt, "MaxCo2Ppm", .MaxCO2Ppm)
                    stringBuilder.AppendFormat(fmt, "MinVocPpb", .MinVocPpb)
                    stringBuilder.AppendFormat(fmt, "MaxVocPpb", .MaxVocPpb)
                    stringBuilder.AppendFormat(fmt, "Co2Calb", .Co2Calb)
                    stringBuilder.AppendFormat(fmt, "Co2Calc", .Co2Calc)
                    stringBuilder.AppendFormat(fmt, "Co2CalBeta0", .Co2CalBeta0)
                    stringBuilder.AppendFormat(fmt, "Co2CalAlpha", .Co2CalAlpha)
                    stringBuilder.AppendFormat(fmt, "Co2CalBetaA", .Co2CalBetaA)


                Case Else
                    ' Only one line is written; FromText reads nothing past DevType for such a
                    ' layout, so this line is never parsed.
                    stringBuilder.AppendLine("Bad DevType")
            End Select
            ' check Byte
            stringBuilder.AppendFormat(fmt, "Check Byte", "0x" & _CheckByte.ToString("X2"))

        End With

        ' The text ends with the Check Byte line written just above, as "0x" and two hex digits;
        ' FromText never reads it.
        Return stringBuilder.ToString()

    End Function

    ''' <summary>
    ''' Parses txt through FromText and, on success, writes _DevModel into msgData as StructRev,
    ''' StructLen, DevType and the layout fields, with no leading four bytes and no check byte. When
    ''' parsing fails, msgData is left untouched, although _DevModel may already be partly updated.
    ''' </summary>
    Public Function MsgSetDevModel(ByVal txt As String, ByRef msgData() As Byte) As Boolean

        If FromText(txt) Then
            ' ReDim msgData(256) allocates 257 bytes, more than any layout here needs. A
            ' MemoryStream over a fixed array cannot grow, so writing past this size would throw.
            ReDim msgData(256)
            Dim ms = New MemoryStream(msgData, 0, msgData.Length)
            Dim w = New BinaryWriter(ms)
            With _DevModel
                w.Write(.StructRev)
                w.Write(.StructLen)
                ' BinaryWriter is little-endian, matching the reader in FromMessageData.
                w.Write(.DevType)
                ' An unknown DevType writes no layout fields, which leaves only the four header
                ' bytes.
                Select Case .DevType
                    Case 256
                        w.Write(.TmpAccCenC)
                        w.Write(.TmpResCenC)
                        w.Write(.RhAccCenPct)
                        w.Write(.RhResCenPct)
                        w.Write(.MinTmpCenC)
                        w.Write(.MaxTmpCenC)
                        w.Write(.MinRhCenPct)
                        w.Write(.MaxRhCenPct)

                    Case 512, 513
                        w.Write(.TmpAccCenC)
                        w.Write(.TmpResCenC)
                        w.Write(.RhAccCenPct)
                        w.Write(.RhResCenPct)
                        w.Write(.CO2AccPpm)
                        w.Write(.CO2ResPpm)
                        w.Write(.MinTmpCenC)
                        w.Write(.MaxTmpCenC)
                        w.Write(.MinRhCenPct)
                        w.Write(.MaxRhCenPct)
                        w.Write(.MinCO2Ppm)
                        w.Write(.MaxCO2Ppm)

                    Case 768
                        w.Write(.SensCfg)
                        w.Write(.TmpAccCenC)
                        w.Write(.TmpResCenC)
                        w.Write(.RhAccCenPct)
                        w.Write(.RhResCenPct)
                        w.Write(.Co2LmpDrvMv)
                        w.Write(.Co2LmpDrvMaxMv)
                        w.Write(.Co2LmpOnOffMs)
                        w.Write(.Co2FilterK)
                        w.Write(.CO2AccPpm)
                        w.Write(.CO2ResPpm)
                        w.Write(.VocLmpDrvMv)
                        w.Write(.VocLmpDrvMaxMv)
                        w.Write(.VocFilterK)
                        w.Write(.VocAccPpb)
                        w.Write(.VocResPpb)
                        w.Write(.MinTmpCenC)
                        w.Write(.MaxTmpCenC)
                        w.Write(.MinRhCenPct)
                        w.Write(.MaxRhCenPct)
                        w.Write(.MinCo2PP)
                        w.Write(.MinCO2Ppm)
                        w.Write(.MaxCO2Ppm)
                        w.Write(.MinVocPpb)
                        w.Write(.MaxVocPpb)
                        w.Write(.Co2Calb)
                        w.Write(.Co2Calc)
                        w.Write(.Co2CalBeta0)
                        w.Write(.Co2CalAlpha)
                        w.Write(.Co2CalBetaA)
                End Select
            End With
            ' Trims the array to exactly the bytes written. For DevType 256 the position is
            ' 1+1+2+16 = 20, so ReDim Preserve msgData(19) leaves 20 bytes; DevType 512 gives 28
            ' bytes and 768 gives 77.
            ReDim Preserve msgData(w.BaseStream.Position - 1)
            Return True
        End If


        ' Reached only when FromText failed; msgData keeps whatever the caller passed in.
        Return False

    End Function


End Module
