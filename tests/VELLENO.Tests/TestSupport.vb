Imports VELLENO

' The program keeps its state in modules and default form instances, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared test plumbing: the program's running main form, instrument replies as the HID port
''' delivers them, and temporary files.
''' </summary>
Module TestSupport

    Public ReadOnly Property MainForm As FormMainVELLENO
        Get
            Dim f = Global.VELLENO.My.MyProject.Forms.FormMainVELLENO
            ' The grid binds its table only once the form has a window.
            If Not f.IsHandleCreated Then f.CreateControl()
            Dim h = f.Handle
            ' As the main form's Load binds it.
            If f.DataGridFile.DataSource Is Nothing Then f.DataGridFile.DataSource = DataRecords.DataTableRecords
            If Settings.SelectedColumns Is Nothing Then
                ' As the main form's Load makes it.
                Dim t As New DataTable("Colstoview")
                t.Columns.AddRange(New DataColumn() {New DataColumn("Show Column", GetType(Boolean)), New DataColumn("ColumnName", GetType(String))})
                t.PrimaryKey = New DataColumn() {t.Columns("ColumnName")}
                Settings.SelectedColumns = t
            End If
            Return f
        End Get
    End Property

    ''' <summary>
    ''' The program's user settings (My.Settings inside the program).
    ''' </summary>
    Public ReadOnly Property Settings As Global.VELLENO.My.MySettings
        Get
            Return Global.VELLENO.My.MySettings.Default
        End Get
    End Property

    ''' <summary>
    ''' Sends one reply frame (node, length, function, payload) to NetUsb in 64-byte HID reports.
    ''' </summary>
    Public Sub Feed(ByVal node As NetUsb.NET_NODES, ByVal cmd As NetUsb.MESSAGES, Optional ByVal payload As Byte() = Nothing)
        If payload Is Nothing Then payload = New Byte() {}
        Dim frame As New List(Of Byte) From {CByte(node), CByte((payload.Length + 4) And &HFF), CByte((payload.Length + 4) >> 8), CByte(cmd)}
        frame.AddRange(payload)
        For offset As Integer = 0 To frame.Count - 1 Step 64
            Dim report(64) As Byte
            frame.CopyTo(offset, report, 1, Math.Min(64, frame.Count - offset))
            NetUsb.ReceiveTask(report)
        Next
    End Sub

    Public Function TempFolder() As String
        Dim d = Path.Combine(Path.GetTempPath(), "velleno-tests-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Fixed-width ASCII field, zero padded.
    ''' </summary>
    Public Function Ascii(ByVal s As String, ByVal len As Integer) As Byte()
        Dim b(len - 1) As Byte
        Dim src = Text.Encoding.ASCII.GetBytes(s)
        Array.Copy(src, b, Math.Min(src.Length, len))
        Return b
    End Function
End Module

''' <summary>
''' An instrument on the USB port for a test: it keeps every frame the program sends and answers
''' the commands it was given an answer for, as the HID port would deliver the reply.
''' </summary>
Public Class FakeInstrument
    Inherits UsbLibrary.SpecifiedDevice
    Implements IDisposable

    Public ReadOnly Frames As New List(Of Byte())
    Private ReadOnly answers As New Dictionary(Of Integer, Byte())
    Private ReadOnly pending As New List(Of Byte)

    Public Sub New()
        MainForm.UsbDevice.SpecifiedDevice = Me
    End Sub

    Public Sub Answer(ByVal node As NetUsb.NET_NODES, ByVal cmd As NetUsb.MESSAGES, Optional ByVal payload As Byte() = Nothing)
        answers(CInt(node) * 256 + cmd) = If(payload, New Byte() {})
    End Sub

    Public Function LastFrame(ByVal cmd As NetUsb.MESSAGES) As Byte()
        Return Frames.Last(Function(f) f(3) = cmd)
    End Function

    Public Overrides Sub SendData(ByVal data As Byte())
        pending.AddRange(data.Skip(1))
        Dim len As Integer = pending(1) Or (CInt(pending(2)) << 8)
        If pending.Count < len Then Exit Sub
        Dim frame = pending.Take(len).ToArray
        pending.Clear()
        Frames.Add(frame)
        Dim reply As Byte() = Nothing
        If answers.TryGetValue(CInt(frame(0)) * 256 + frame(3), reply) Then Feed(frame(0), frame(3), reply)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        MainForm.UsbDevice.SpecifiedDevice = Nothing
    End Sub
End Class

''' <summary>
''' A record file as the instrument writes it.
''' </summary>
Public Module CsvFiles
    Public Const Header As String = "Date,Time,Location,Annotation,Sample Duration,Flow Rate,Laser OK,Flow OK,Temp OK,RH OK,Temp,RH,CO2,VOC,BP,Ch1 Size,Ch1 Count,Ch1 Alarm,Ch2 Size,Ch2 Count,Ch2 Alarm"

    ''' <summary>
    ''' Two channels (0.3 and 0.5 um), one minute at 0.1 CFM per record.
    ''' </summary>
    Public Function WriteCsv(ByVal folder As String) As String
        Dim file = Path.Combine(folder, "records.csv")
        IO.File.WriteAllLines(file, {
            "Model,PX-2",
            "Serial #,0102110305",
            "Last Cal,1/2/2024",
            "Channel Count,2",
            Header,
            "1/3/2024,10:00:00,Room A,,60,0.1,1,1,1,1,23.5,45,800,100,101.3,0.3,1000000,0,0.5,2000,1",
            "1/3/2024,10:01:00,Room A,note,60,0.1,1,1,1,1,24.5,47,900,120,101.2,0.3,3000000,0,0.5,4000,0"})
        Return file
    End Function
End Module

''' <summary>
''' Answers the program's message boxes with their first button (OK or Yes) while a test runs, and
''' keeps their texts.
''' </summary>
Public Class MessageBoxAnswerer
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private WithEvents timer As New Timer With {.Interval = 100}

    Public Sub New()
        timer.Start()
    End Sub

    Private Sub timer_Tick(sender As Object, e As EventArgs) Handles timer.Tick
        For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible AndAlso x.GetType.Name = "MessageBoxForm").ToList
            Texts.Add(CStr(f.GetType.GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(f)))
            f.Controls.OfType(Of Button).First.PerformClick()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
