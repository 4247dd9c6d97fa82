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
