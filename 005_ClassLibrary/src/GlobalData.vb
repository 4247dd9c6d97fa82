''' <summary>
''' Values shared by the instrument messages: the RTCC clock layout with its BCD conversions, the
''' serial number layout, and the fixed-width text helpers.
''' </summary>
Public Module GlobalData

    ''' <summary>
    ''' Clock bytes in wire order. Each value is BCD: 0x59 is 59. XReg carries no date or time.
    ''' </summary>
    Public Structure RtccMain
        Public XReg As Byte
        Public WeekdayBcd As Byte
        Public SecondsBcd As Byte
        Public MinutesBcd As Byte
        Public HoursBcd As Byte
        Public DateBcd As Byte
        Public MonthBcd As Byte
        Public YearBcd As Byte
    End Structure

    ''' <summary>
    ''' In 12-hour form, bit 6 of HoursBcd marks the 12-hour mode and bit 5 the afternoon.
    ''' </summary>
    Private Const HOUR12_MODE As Byte = &H40
    Private Const HOUR12_PM As Byte = &H20

    Public mainRtcc As RtccMain

    ''' <summary>
    ''' Serial number fields, two digits each: "010211030512" is type 1, made 2002-11-03, lot 5, unit 12.
    ''' </summary>
    Public Structure serNum
        Public DbDevTyp As Byte
        Public MfgYear As Byte
        Public MfgMonth As Byte
        Public MfgDay As Byte
        Public MfgLot As Byte
        Public MfgUnit As Byte
    End Structure

    Private Function ToBcd(ByVal value As Integer) As Byte
        Return CByte(((value \ 10) << 4) Or (value Mod 10))
    End Function

    Private Function FromBcd(ByVal bcd As Byte) As Integer
        Return ((bcd >> 4) And &HF) * 10 + (bcd And &HF)
    End Function

    ''' <summary>
    ''' The date part comes from dateIn and the time of day from timeIn.
    ''' </summary>
    Public Function DateTimeToRtcc(ByVal dateIn As Date, ByVal timeIn As Date, ByVal hour24 As Boolean) As RtccMain
        Return DateTimeToRtcc(dateIn.Date + timeIn.TimeOfDay, hour24)
    End Function

    Public Function DateTimeToRtcc(ByVal dateTimeIn As Date, ByVal hour24 As Boolean) As RtccMain
        Dim r As RtccMain
        r.XReg = 0
        r.WeekdayBcd = ToBcd(dateTimeIn.DayOfWeek)
        r.SecondsBcd = ToBcd(dateTimeIn.Second)
        r.MinutesBcd = ToBcd(dateTimeIn.Minute)
        If hour24 Then
            r.HoursBcd = ToBcd(dateTimeIn.Hour)
        Else
            Dim h As Integer = dateTimeIn.Hour Mod 12
            If h = 0 Then h = 12
            r.HoursBcd = ToBcd(h) Or HOUR12_MODE
            If dateTimeIn.Hour >= 12 Then r.HoursBcd = r.HoursBcd Or HOUR12_PM
        End If
        r.DateBcd = ToBcd(dateTimeIn.Day)
        r.MonthBcd = ToBcd(dateTimeIn.Month)
        r.YearBcd = ToBcd(dateTimeIn.Year Mod 100)
        Return r
    End Function

    ''' <summary>
    ''' The two-digit year is taken as 20yy. Bytes that are no valid date throw.
    ''' </summary>
    Public Function RtccToDateTime(ByVal r As RtccMain, ByVal hour24 As Boolean) As Date
        Dim hour As Integer
        If hour24 Then
            hour = FromBcd(r.HoursBcd And &H3F)
        Else
            hour = FromBcd(r.HoursBcd And &H1F) Mod 12
            If (r.HoursBcd And HOUR12_PM) <> 0 Then hour += 12
        End If
        Return New Date(2000 + FromBcd(r.YearBcd), FromBcd(r.MonthBcd And &H1F), FromBcd(r.DateBcd And &H3F),
                        hour, FromBcd(r.MinutesBcd And &H7F), FromBcd(r.SecondsBcd And &H7F))
    End Function

    Public Function BytesToString(ByVal bytes As Byte()) As String
        Return ModBusUtilities.BytesToString(bytes)
    End Function

    ''' <summary>
    ''' Copies the ASCII text into bytes, leaving at least the last byte for the terminating zero.
    ''' </summary>
    Public Sub StringToBytes(ByVal s As String, ByRef bytes As Byte())
        If s Is Nothing Then Exit Sub
        Dim src As Byte() = Text.Encoding.ASCII.GetBytes(s)
        Array.Copy(src, bytes, Math.Min(src.Length, bytes.Length - 1))
    End Sub

    ''' <summary>
    ''' Reads the six two-digit fields in order; a missing or non-numeric field stays 0.
    ''' </summary>
    Public Sub SerNumString2SerNumStruct(ByVal s As String, ByRef sn As serNum)
        Dim f(5) As Byte
        For i As Integer = 0 To 5
            Dim v As Byte
            If s IsNot Nothing AndAlso s.Length >= i * 2 + 2 AndAlso Byte.TryParse(s.Substring(i * 2, 2), v) Then f(i) = v
        Next
        sn.DbDevTyp = f(0)
        sn.MfgYear = f(1)
        sn.MfgMonth = f(2)
        sn.MfgDay = f(3)
        sn.MfgLot = f(4)
        sn.MfgUnit = f(5)
    End Sub
End Module

''' <summary>
''' Temperature unit kept in the program settings: 0 is Celsius, as DataRecords.TempUnits.TU_C.
''' Not the same numbering as TemperatureUnits.
''' </summary>
Public Enum TemperatureUnit
    InCelsius = 0
    InFahrenheit = 1
End Enum
