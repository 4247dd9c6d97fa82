''' <summary>
''' Holds the latest device readings in the shared _DevValue, filled from a received message by
''' FromMessageData, which then returns the ToText rendering. Both routines handle a common block of
''' eight 16-bit values and then branch on DevType for the extra readings, so the two branches must
''' list the same fields in the same order. Temperatures and humidities arrive as scaled integers
''' and are stored already divided, so ToText prints the divided values.
''' </summary>
Module DevValue

    ''' <summary>
    ''' Shared by both routines; as a Structure it is copied by assignment, which the rollback in
    ''' FromMessageData relies on.
    ''' </summary>
    Public _DevValue As DevValueStruct
    ''' <summary>
    ''' This module's own check byte, separate from the one in DevStats.
    ''' </summary>
    Private _CheckByte As Byte
    Private Const colWidth As Integer = 12
    Public Structure DevValueStruct
        Public DevType As UInt16
        Public ErrMask As UInt16
        Public UcVRef As UInt16
        Public UcVddMv As UInt16

        Public CrsTmpC As Single
        Public FinTmpC As Single
        Public CrsRhPct As Single
        Public FinRhPct As Single

        Public RawCo2Ppm As Single
        Public TmpCo2Ppm As Single
        Public GasCo2Ppm As Single
        Public CrsCo2Ppm As Single
        Public FinCo2Ppm As Single
        Public CrsVocPpb As Single
        Public FinVocPpb As Single

        Public V50Mv As UInt16
        Public VBiasMv As UInt16
        Public V2048Mv As UInt16
        Public Co2ActPP As Single
        Public Co2RefPP As Single
        Public Co2TempC As Single
        Public Co2LmpMv As Single
        Public Co2LmpDrvMv As Single
        Public VocLmpMv As Single
        Public VocLmpDrvMv As Single
        Public VocActV As Single

    End Structure

    ''' <summary>
    ''' Layout, read little-endian: 4 skipped bytes, 16 header bytes, the DevType block (PTH 0
    ''' bytes, the Co2 types 4, Sai 38, any other 0), then the check byte, so a PTH message needs 21
    ''' bytes, a Co2 message 25 and a Sai message 59. Trailing bytes are ignored.
    ''' </summary>
    Public Function FromMessageData(ByVal msg() As Byte) As String
        Dim msStruct As New IO.MemoryStream(msg, 0, msg.Length)
        Dim brStruct As New IO.BinaryReader(msStruct)
        Dim savedValue As DevValueStruct = _DevValue
        Dim savedCheck As Byte = _CheckByte

        Try
            With _DevValue
                brStruct.ReadBytes(4) 'Keep
                .DevType = brStruct.ReadUInt16
                .ErrMask = brStruct.ReadUInt16
                .UcVRef = brStruct.ReadUInt16
                .UcVddMv = brStruct.ReadUInt16

                ' Scaled by 100: a raw 2345 becomes 23.45 and -150 becomes -1.5.
                .CrsTmpC = brStruct.ReadInt16 / 100.0
                .FinTmpC = brStruct.ReadInt16 / 100.0
                .CrsRhPct = brStruct.ReadInt16 / 100.0
                .FinRhPct = brStruct.ReadInt16 / 100.0

                Select Case .DevType
                    ' The CO2 and VOC fields keep values from any earlier message; ToText shows
                    ' none of them for PTH.
                    Case DevType.PTH
                        'Nothing additional to do


                    Case DevType.Co2, DevType.Co2Welrabex
                        ' Whole 16-bit counts stored in Singles with no scaling.
                        .CrsCo2Ppm = brStruct.ReadUInt16
                        .FinCo2Ppm = brStruct.ReadUInt16

                    Case DevType.Sai
                        .RawCo2Ppm = brStruct.ReadUInt16
                        .TmpCo2Ppm = brStruct.ReadUInt16
                        .GasCo2Ppm = brStruct.ReadUInt16
                        .CrsCo2Ppm = brStruct.ReadUInt16
                        .FinCo2Ppm = brStruct.ReadUInt16
                        .CrsVocPpb = brStruct.ReadUInt16
                        .FinVocPpb = brStruct.ReadUInt16

                        .V50Mv = brStruct.ReadUInt16
                        .VBiasMv = brStruct.ReadUInt16
                        .V2048Mv = brStruct.ReadUInt16
                        .Co2ActPP = brStruct.ReadUInt16
                        .Co2RefPP = brStruct.ReadUInt16
                        ' The one Sai reading scaled by 10: a raw 305 becomes 30.5.
                        .Co2TempC = brStruct.ReadInt16 / 10.0
                        .Co2LmpMv = brStruct.ReadUInt16
                        .Co2LmpDrvMv = brStruct.ReadUInt16
                        .VocLmpMv = brStruct.ReadUInt16
                        .VocLmpDrvMv = brStruct.ReadUInt16
                        ' A 4-byte Single, the only float in the layout.
                        .VocActV = brStruct.ReadSingle

                    ' Cleared so no reading from an earlier device remains; the check byte follows
                    ' the header directly.
                    Case Else
                        .RawCo2Ppm = 0
                        .TmpCo2Ppm = 0
                        .GasCo2Ppm = 0
                        .CrsCo2Ppm = 0
                        .FinCo2Ppm = 0
                        .CrsVocPpb = 0
                        .FinVocPpb = 0

                        .V50Mv = 0
                        .VBiasMv = 0
                        .V2048Mv = 0
                        .Co2ActPP = 0.0!
                        .Co2RefPP = 0.0!
                        .Co2TempC = 0.0!
                        .Co2LmpMv = 0.0!
                        .Co2LmpDrvMv = 0.0!
                        .VocLmpMv = 0.0!
                        .VocLmpDrvMv = 0.0!
                        .VocActV = 0.0!

                End Select

                _CheckByte = brStruct.ReadByte

            End With


        Catch ex As Exception
            ' A short message leaves the values as they were before it, and no text is built.
            MsgBox(ex.Message)
            _DevValue = savedValue
            _CheckByte = savedCheck
            Return String.Empty
        End Try

        Return (ToText)

    End Function

    Private Function ToText() As String
        Dim sb As New System.Text.StringBuilder
        Dim fmt As String = "{0," & colWidth.ToString & "} {1}" & vbCrLf
        With _DevValue
            sb.AppendFormat(fmt, "DevType", .DevType)
            ' Printed as four hex digits, so 10 shows as 000A.
            sb.AppendFormat(fmt, "ErrMask", .ErrMask.ToString("X4"))
            sb.AppendFormat(fmt, "UcVRef", .UcVRef)
            sb.AppendFormat(fmt, "UcVddMv", .UcVddMv)
            ' The labels keep the Cen suffix, but the values were already divided by 100 on read,
            ' so a raw 2345 prints as 23.45.
            sb.AppendFormat(fmt, "CrsTmpCenC", .CrsTmpC)
            sb.AppendFormat(fmt, "FinTmpCenC", .FinTmpC)
            sb.AppendFormat(fmt, "CrsRhCenPct", .CrsRhPct)
            sb.AppendFormat(fmt, "FinRhCenPct", .FinRhPct)

            Select Case .DevType
                Case DevType.PTH
                    'Nothing additional to do


                Case DevType.Co2, DevType.Co2Welrabex
                    sb.AppendFormat(fmt, "CrsCO2Ppm", .CrsCo2Ppm)
                    sb.AppendFormat(fmt, "FinCO2Ppm", .FinCo2Ppm)

                Case DevType.Sai
                    sb.AppendFormat(fmt, "RawCo2Ppm", .RawCo2Ppm)
                    sb.AppendFormat(fmt, "TmpCo2Ppm", .TmpCo2Ppm)
                    sb.AppendFormat(fmt, "GasCo2Ppm", .GasCo2Ppm)
                    sb.AppendFormat(fmt, "CrsCo2Ppm", .CrsCo2Ppm)
                    sb.AppendFormat(fmt, "FinCo2Ppm", .FinCo2Ppm)
                    sb.AppendFormat(fmt, "CrsVocPpb", .CrsVocPpb)
                    sb.AppendFormat(fmt, "FinVocPpb", .FinVocPpb)

                    sb.AppendFormat(fmt, "V50Mv", .V50Mv)
                    sb.AppendFormat(fmt, "VBiasMv", .VBiasMv)
                    sb.AppendFormat(fmt, "V2048Mv", .V2048Mv)
                    sb.AppendFormat(fmt, "Co2ActPP", .Co2ActPP)
                    sb.AppendFormat(fmt, "Co2RefPP", .Co2RefPP)
                    ' Already divided by 10 on read.
                    sb.AppendFormat(fmt, "Co2TempDecC", .Co2TempC)
                    sb.AppendFormat(fmt, "Co2LmpMv", .Co2LmpMv)
                    sb.AppendFormat(fmt, "Co2LmpDrvMv", .Co2LmpDrvMv)
                    sb.AppendFormat(fmt, "VocLmpMv", .VocLmpMv)
                    sb.AppendFormat(fmt, "VocLmpDrvMv", .VocLmpDrvMv)
                    sb.AppendFormat(fmt, "VocActV", .VocActV)

                Case Else
                    sb.AppendLine("Bad DevType")
            End Select
            sb.AppendFormat(fmt, "Check Byte", "0x" & _CheckByte.ToString("X2"))

        End With


        Return sb.ToString
    End Function

End Module
