Imports ClassLibrary
Imports VELLENO

''' <summary>
''' Downloading the instrument's records: the reply chain as the HID port delivers it.
''' </summary>
Public Class DownloadTests

    Private Function Rtcc(ByVal d As Date) As Byte()
        Dim r = GlobalData.DateTimeToRtcc(d, True)
        Return {r.XReg, r.WeekdayBcd, r.SecondsBcd, r.MinutesBcd, r.HoursBcd, r.DateBcd, r.MonthBcd, r.YearBcd}
    End Function

    Private Function HeaderReply() As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(Rtcc(New Date(2024, 1, 2, 8, 0, 0)))
        w.Write(CUShort(2))
        w.Write(CByte(2))
        w.Write(Ascii("PX-2", 11))
        w.Write(Ascii("0102110305", 13))
        w.Write(Ascii("Date,Time,Location,Annotation,Sample Duration,Flow Rate,Laser OK,Flow OK,Temp OK,RH OK,Temp,RH,CO2,VOC,BP,Ch1 Size,Ch1 Count,Ch1 Alarm,Ch2 Size,Ch2 Count,Ch2 Alarm", 601))
        Return ms.ToArray
    End Function

    Private Function RecordReply(ByVal seq As UInteger, ByVal time As Date, ByVal count1 As Single, ByVal count2 As Single) As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(seq)
        w.Write(Rtcc(time))
        w.Write(Ascii("Room B", 22))
        w.Write(Ascii("", 32))
        w.Write(60.0F)
        w.Write(0.1F)
        w.Write(CUShort(&HF))
        w.Write(CUShort(235))
        w.Write(CUShort(45))
        w.Write(CUShort(800))
        w.Write(CUShort(100))
        w.Write(101.3F)
        For Each ch In {New Object() {0.3F, count1}, New Object() {0.5F, count2}}
            w.Write(CSng(ch(0)))
            w.Write(CSng(ch(1)))
            w.Write(CByte(0))
        Next
        Return ms.ToArray
    End Function

    <Fact>
    Public Sub DownloadReplies_FillTheDataTableAndRecordPanel()
        Dim f = MainForm
        NetUsb.xferInProcess = True

        Feed(NetUsb.NET_NODES.UCID_HHGUI, NetUsb.MESSAGES.ACMD_GUI_DATA_XFER_STARTUP)
        Feed(NetUsb.NET_NODES.UCID_HHGUI, NetUsb.MESSAGES.ACMD_GUI_DATA_XFER_REQ, HeaderReply())
        Assert.Equal("0102110305", f.LabelSerialNum.Text)
        Assert.False(f.ButtonDownloadData.Enabled)
        Feed(NetUsb.NET_NODES.UCID_HHGUI, NetUsb.MESSAGES.ACMD_GUI_DATA_XFER_DATA, RecordReply(1, New Date(2024, 3, 1, 9, 30, 0), 1000000, 2000))
        Feed(NetUsb.NET_NODES.UCID_HHGUI, NetUsb.MESSAGES.ACMD_GUI_DATA_XFER_DATA, RecordReply(2, New Date(2024, 3, 1, 9, 31, 0), 3000000, 4000))
        ' An empty reply ends the transfer.
        Feed(NetUsb.NET_NODES.UCID_HHGUI, NetUsb.MESSAGES.ACMD_GUI_DATA_XFER_DATA)

        Dim t = DataRecords.DataTableRecords
        Assert.Equal(2, t.Rows.Count)
        Assert.Equal(New Date(2024, 3, 1).ToShortDateString, t.Rows(0)("Date"))
        Assert.Equal("Room B", t.Rows(1)("Location"))
        Assert.Equal("23.5", t.Rows(0)("Temp"))
        Assert.Equal("3,004,000", t.Rows(1)("CntsCumRaw Ch1"))
        Assert.False(NetUsb.xferInProcess)
        Assert.True(f.ButtonDownloadData.Enabled)
        ' Two records plus the four summary rows; the record panel shows the first record.
        Assert.Equal(6, f.DataGridFile.Rows.Count)
        Assert.Equal("Room B", f.LabelLocation.Text)
    End Sub

    <Fact>
    Public Sub DownloadReplies_ACutRecordEndsTheTransferWithoutARow()
        NetUsb.xferInProcess = True
        Using boxes As New MessageBoxAnswerer
            Feed(NetUsb.NET_NODES.UCID_HHGUI, NetUsb.MESSAGES.ACMD_GUI_DATA_XFER_REQ, HeaderReply())
            Feed(NetUsb.NET_NODES.UCID_HHGUI, NetUsb.MESSAGES.ACMD_GUI_DATA_XFER_DATA, RecordReply(1, New Date(2024, 3, 1, 9, 30, 0), 1000000, 2000))
            Feed(NetUsb.NET_NODES.UCID_HHGUI, NetUsb.MESSAGES.ACMD_GUI_DATA_XFER_DATA, RecordReply(2, New Date(2024, 3, 1, 9, 31, 0), 3000000, 4000).Take(80).ToArray)
        End Using

        Assert.Equal(1, DataRecords.DataTableRecords.Rows.Count)
        Assert.False(NetUsb.xferInProcess)
    End Sub

    <Fact>
    Public Sub ClockMessage_BcdBytesRoundTrip()
        Dim msg As Byte() = Nothing
        Dim t = New Date(2031, 12, 25, 23, 59, 58)
        PwrData.MsgSetRtcc(msg, t, True)

        ' Wire order: XReg, weekday, seconds, minutes, hours, date, month, year, each BCD.
        Assert.Equal(New Byte() {0, &H4, &H58, &H59, &H23, &H25, &H12, &H31}, msg)
        Dim back = NVUserSetup.ReadRtccMain(New BinaryReader(New MemoryStream(msg)))
        Assert.Equal(t, GlobalData.RtccToDateTime(back, True))
        ' The 12-hour form keeps the afternoon.
        Assert.Equal(t, GlobalData.RtccToDateTime(GlobalData.DateTimeToRtcc(t, False), False))
    End Sub
End Class
