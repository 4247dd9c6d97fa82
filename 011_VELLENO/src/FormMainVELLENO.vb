' Loads particle-count records from a comma-separated file into a grid and shows the selected
' record's per-channel details and derived values. The window also launches the USB instrument
' dialogs. ReadCsv fills the shared DataRecords.DataTableRecords and binds it to DataGridFile.
' AddSummaryStats then rebinds the grid to a copy with four extra Min/Max/Avg/SD rows. Entering a
' row runs DataRecordUpdate, which fills DataGridRecord and the labels from that grid row. USB
' traffic enters through WndProc and the UsbDevice events, and a timer drives transmission.
' LockButtons, UnlockButtons and the canceled flag coordinate long operations with CancelAll, and
' ppdLock is taken at load and released on closing.
Imports System.IO
Imports UsbLibrary

Public Class FormMainVELLENO

    ''' <summary>
    ''' Firmware image read from XML in the upload handler; its runtime type picks the
    ''' XmlSerializer, and the deserialized object replaces it.
    ''' </summary>
    Public img As New ClassLibrary.PpImg
    ''' <summary>
    ''' Created in Load, where Locked() must return True or the form closes; released in
    ''' FormClosing.
    ''' </summary>
    Private ppdLock As PpDLock
    ''' <summary>
    ''' Cleared by LockButtons and set by CancelAll; ReadCsv checks it every 100 rows to stop
    ''' loading, and while it is set the progress bar stays visible afterwards.
    ''' </summary>
    Dim canceled As Boolean
    ''' <summary>
    ''' Copy of the records table plus four statistics rows; after AddSummaryStats the grid shows
    ''' this copy rather than DataTableRecords.
    ''' </summary>
    Dim drStats As DataTable

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Stops a running transfer, then restores the UI. It pumps messages until txBusy clears before
    ''' and after each command, so the transfer-cancel command to the GUI node and the
    ''' service-disable command to the COM node go out one at a time, in that order. The waits have
    ''' no limit and last as long as txBusy stays set. DoEvents keeps timer ticks and USB events
    ''' running meanwhile.
    ''' </summary>
    Public Sub CancelAll()
        If xferInProcess Then
            xferCancel = True
            While (txBusy)
                Application.DoEvents()
            End While

            SendCommand(MESSAGES.ACMD_GUI_DATA_XFER_CANCEL, NET_NODES.UCID_HHGUI, 10, 500)
            While (txBusy)
                Application.DoEvents()
            End While

            SendCommand(MESSAGES.ACMD_COM_SERVICE_DISABLE, NET_NODES.UCID_HHCOM, 10, 500)
            While (txBusy)
                Application.DoEvents()
            End While
        End If

        ' These resets run whether or not a transfer was active, so CancelAll also works as the
        ' cancel path for a file load.
        UnlockButtons()
        StopRetries()
        xferCancel = False
        ' Setting canceled makes a ReadCsv in progress leave its loop at its next 100-row check.
        canceled = True
        Application.DoEvents()
        xferInProcess = False

    End Sub

    ''' <summary>
    ''' Disables the menus and action buttons for a long operation and shows Cancel. It clears
    ''' canceled so an earlier cancel cannot stop the new operation.
    ''' </summary>
    Public Sub LockButtons()

        FileToolStripMenuItem.Enabled = False
        EditToolStripMenuItem.Enabled = False
        InstrumentInterfaceToolStripMenuItem.Enabled = False

        ButtonRealTimeGraph.Enabled = False
        ButtonDownloadData.Enabled = False
        ButtonSelectColumns.Enabled = False

        ButtonCancel.Visible = True

        canceled = False

    End Sub

    ''' <summary>
    ''' Reverses LockButtons but leaves canceled as it is, so ReadCsv can still read it after
    ''' unlocking.
    ''' </summary>
    Public Sub UnlockButtons()
        FileToolStripMenuItem.Enabled = True
        EditToolStripMenuItem.Enabled = True
        InstrumentInterfaceToolStripMenuItem.Enabled = True

        ButtonRealTimeGraph.Enabled = True
        ButtonDownloadData.Enabled = True
        ButtonSelectColumns.Enabled = True

        ButtonCancel.Visible = False

    End Sub


    ''' <summary>
    ''' On first run it creates the column-visibility table and takes the instrument lock. It then
    ''' sets the title and binds the grids. Next it either runs one tool named on the command line
    ''' or reopens the last file.
    ''' </summary>
    Private Sub FormMainVELLENO_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Debug.AutoFlush = True

        Me.Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)

        ' ApplySelectedColumns finds rows by the ColumnName primary key and reads field 0 as the
        ' visibility flag, so the column order here must stay.
        If My.Settings.SelectedColumns Is Nothing Then

            My.Settings.SelectedColumns = New DataTable
            My.Settings.SelectedColumns.TableName = "Colstoview"
            My.Settings.SelectedColumns.Columns.AddRange(New DataColumn() {New DataColumn("Show Column", GetType(Boolean)), New DataColumn("ColumnName", GetType(String))})
            My.Settings.SelectedColumns.PrimaryKey = New DataColumn() {My.Settings.SelectedColumns.Columns("ColumnName")}
            My.Settings.SelectedColumns.Columns(1).ReadOnly = True
        End If

        ppdLock = New PpDLock
        ' Without the lock the form closes at once, and none of the setup below runs.
        If Not (ppdLock.Locked()) Then
            MsgBox("Another process is accessing the instrument", vbOKOnly, "Exiting")
            Me.Close()

        Else
            Dim myText As String = "Instrument Management Software "

            ' System.Deployment (ClickOnce) cannot be loaded under Mono; the title then says so.
            Try
                ' DeploymentText can throw, and the catch gives the same suffix as a non-deployed
                ' run.
                myText += DeploymentText()
            Catch ex As Exception
                myText += "- Not Deployed"
            End Try
            Me.Text = myText


            ' Adds one blank record-grid row per channel; DataRecordUpdate later rebuilds these
            ' rows for each record.
            DataGridRecord.Rows.Add(DataRecords.channelCnt)
            DataGridRecord.CurrentCell = Nothing
            DataGridFile.DataSource = DataRecords.DataTableRecords

            ClearFileInfo()
            ' The first argument is matched case-insensitively. Each case opens one dialog
            ' modally, and the Finally closes the main form afterwards, even after an unknown
            ' argument or an exception. Exceptions are discarded here.
            If My.Application.CommandLineArgs.Count > 0 Then
                Try
                    Select Case My.Application.CommandLineArgs.Item(0).ToUpper
                        Case "CAL"
                            SensorCalibrationToolStripMenuItem_Click(New Object, New System.EventArgs)

                        Case "REMOTE"
                            RemoteDiagnosticToolStripMenuItem_Click(New Object, New System.EventArgs)

                        Case "UPLOAD"
                            UploadFirmwareToolStripMenuItem_Click(New Object, New System.EventArgs)

                        Case "COMM"
                            CommunicationSetupToolStripMenuItem_Click(Nothing, New System.EventArgs)

                        Case "CLOCK"
                            DateTimeClockCalibrationToolStripMenuItem_Click(Nothing, New System.EventArgs)

                        Case Else
                            MessageBox.Show("Invalid Argument")
                    End Select
                Catch ex As Exception
                Finally
                    Me.Close()
                End Try
            Else
                ' Both conditions are evaluated because And does not short-circuit. Show comes
                ' first so the window is visible while ReadCsv updates its progress.
                If My.Settings.LoadRecentFile And File.Exists(My.Settings.lastOpenedFile) Then
                    Me.Show()
                    ReadCsv(My.Settings.lastOpenedFile)
                    AddSummaryStats()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the ClickOnce version when network-deployed, plus "- Engineering Version" when the
    ''' update location contains "VELLENOENG" in any letter case. For example, a location containing
    ''' "VellenoEng" matches. Otherwise it returns "- Not Deployed".
    ''' </summary>
    Private Function DeploymentText() As String
        Dim myText As String = ""
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Then
            myText += System.Deployment.Application.ApplicationDeployment.CurrentDeployment.CurrentVersion.ToString
            Dim updateSourcePath As String = System.Deployment.Application.ApplicationDeployment.CurrentDeployment.UpdateLocation.ToString
            If (updateSourcePath.ToUpper().Contains("VELLENO".ToUpper() + "ENG")) Then
                myText += "- Engineering Version"
            End If

        Else
            myText += "- Not Deployed"
        End If
        Return myText
    End Function

    ''' <summary>
    ''' Asks before discarding rows that have no file name shown. ReadCsv and a successful save set
    ''' LabelFilename, and ClearFileInfo empties it. AndAlso shows the message box only when that
    ''' condition holds. Cancel keeps the form open. Otherwise any transfer is stopped and the
    ''' instrument lock is released.
    ''' </summary>
    Private Sub FormMainPpLd_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If (DataGridFile.Rows.Count > 0 And LabelFilename.Text = "") AndAlso MsgBox("Exit Without Saving?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Exclamation, "Data has not been Saved") = vbCancel Then
            e.Cancel = True
            Return
        End If

        CancelAll()

        ppdLock.Release()
    End Sub

    Private Sub VELLENOMainForm_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Sets the shared Shutdown flag once the form has been disposed.
        Shutdown = True
    End Sub


    ''' <summary>
    ''' Registers the window handle with UsbDevice after the base call has created it. This override
    ''' runs again whenever the handle is recreated.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
        MyBase.OnHandleCreated(e)
        UsbDevice.RegisterHandle(Me.Handle)
    End Sub


    ''' <summary>
    ''' Every window message goes to UsbDevice.ParseMessages before normal processing. An exception
    ''' from either call is discarded, and one from ParseMessages also skips the base processing of
    ''' that message.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Try

            UsbDevice.ParseMessages(m)
            MyBase.WndProc(m)

        Catch ex As Exception
        End Try
    End Sub


    Private Sub UsbDevice_OnDataSend(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UsbDevice.OnDataSend
    End Sub


    Private Sub UsbDevice_OnDeviceArrived(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UsbDevice.OnDeviceArrived
    End Sub


    Private Sub UsbDevice_OnDeviceRemoved(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UsbDevice.OnDeviceRemoved
    End Sub

    ''' <summary>
    ''' Status bar turns green with "USB Connection" when the configured device appears.
    ''' </summary>
    Private Sub UsbDevice_OnSpecifiedDeviceArrived(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UsbDevice.OnSpecifiedDeviceArrived
        ToolStripStatusLabelConnect.Text = "USB Connection"
        ToolStripStatusLabelConnect.ForeColor = Color.Black
        ToolStripStatusLabelConnect.BackColor = Color.Lime

    End Sub

    ''' <summary>
    ''' Status bar turns red with "No Connection" when the configured device goes away.
    ''' </summary>
    Private Sub UsbDevice_OnSpecifiedDeviceRemoved(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UsbDevice.OnSpecifiedDeviceRemoved
        ToolStripStatusLabelConnect.Text = "No Connection"
        ToolStripStatusLabelConnect.ForeColor = Color.White
        ToolStripStatusLabelConnect.BackColor = Color.Red

    End Sub

    ''' <summary>
    ''' Delegate used to run the receive handler on the UI thread.
    ''' </summary>
    Private Delegate Sub OnUSBDataReceivedDelegate(ByVal sender As Object, ByVal args As DataRecievedEventArgs)
    ''' <summary>
    ''' Incoming data may arrive off the UI thread. Invoke calls this handler again on the UI thread
    ''' and waits for it, and there ReceiveTask consumes args.data. Failures while invoking are
    ''' logged.
    ''' </summary>
    Public Sub UsbDevice_OnDataRecieved(ByVal sender As System.Object, ByVal args As UsbLibrary.DataRecievedEventArgs) Handles UsbDevice.OnDataRecieved
        If Me.InvokeRequired Then
            Try
                Invoke(New OnUSBDataReceivedDelegate(AddressOf UsbDevice_OnDataRecieved), sender, args)
            Catch ex As Exception
                LogException(ex, "", True)
            End Try
        Else
            ReceiveTask(args.data)
        End If
    End Sub

    ''' <summary>
    ''' Each tick runs the outgoing USB task on the UI thread.
    ''' </summary>
    Private Sub TimerUsbTransmit_Tick(sender As System.Object, e As System.EventArgs) Handles TimerUsbTransmit.Tick
        TransmitUSBTask()
    End Sub

    ''' <summary>
    ''' Blanks the record labels and every record-grid cell, including alarm colouring, but keeps
    ''' the rows. Label background colours set by DataRecordUpdate are not reset here.
    ''' </summary>
    Public Sub ClearDataRecord()
        LabelLocation.Text = Nothing
        LabelDate.Text = Nothing
        LabelTime.Text = Nothing
        LabelSampleTime.Text = Nothing
        LabelSampleVolume.Text = Nothing
        LabelLaserOk.Text = Nothing
        LabelFlowOk.Text = Nothing
        LabelTemp.Text = Nothing
        LabelRh.Text = Nothing
        LabelBp.Text = Nothing
        LabelAnnotation.Text = Nothing

        For Each row As DataGridViewRow In DataGridRecord.Rows
            For Each cell As DataGridViewCell In row.Cells
                cell.Value = Nothing
                cell.Style.BackColor = Color.Empty
            Next
        Next


    End Sub

    ''' <summary>
    ''' Besides clearing labels and the record view, it empties the rows and columns of the shared
    ''' records table, so the next TableAddHeader starts from no columns. drStats is not touched.
    ''' </summary>
    Public Sub ClearFileInfo()
        LabelFilename.Text = Nothing
        LabelModel.Text = Nothing
        LabelSerialNum.Text = Nothing
        LabelLastCal.Text = Nothing
        LabelChannelCnt.Text = Nothing
        LabelRecordCount.Text = Nothing
        ClearDataRecord()

        DataRecords.DataTableRecords.Rows.Clear()
        DataRecords.DataTableRecords.Columns.Clear()

    End Sub
    ''' <summary>
    ''' Expects four name/value header lines (model, serial number, last calibration, channel count,
    ''' each value in the second field), then one line of column names, then one record per line.
    ''' Any exception clears everything. Cancel keeps the rows loaded so far. The grid is rebound
    ''' and column visibility reapplied at the end in every case.
    ''' </summary>
    Public Sub ReadCsv(ByVal filename As String)

        Dim totalLineCount As Integer
        Dim rowIdx As Integer
        Dim currentFields() As String
        Dim columnDataType As Type

        Dim lineSize As Integer

        Dim channelIndex As Integer


        Dim newRow As DataRow
        Dim rec1 As DataRecords.DataRecord
        Dim col As DataColumn


        rowIdx = 0
        LockButtons()

        ClearFileInfo()

        LabelFilename.Text = System.IO.Path.GetFileName(filename)
        ' The grid is unbound while rows are added and rebound after the loop.
        DataGridFile.DataSource = Nothing


        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(filename)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(New String() {","})
            Try

                ' The file is read once up front only to count lines for the progress bar and the
                ' minimum-length check.
                totalLineCount = File.ReadAllLines(filename).Length

                If (totalLineCount < 5) Then
                    Throw New ArgumentException("File has too few lines")
                End If

                currentFields = MyReader.ReadFields
                LabelModel.Text = currentFields(1)

                currentFields = MyReader.ReadFields
                LabelSerialNum.Text = currentFields(1)

                currentFields = MyReader.ReadFields
                LabelLastCal.Text = currentFields(1)


                currentFields = MyReader.ReadFields
                ' TryParse leaves channelCnt at 0 on failure, which also fails the range check.
                ' Only 1 to 16 passes, so "8" is accepted and "0" or "17" throws.
                If (Not Integer.TryParse(currentFields(1), channelCnt)) Or channelCnt < 1 Or channelCnt > 16 Then
                    Throw New ArgumentException("Invalid File Header, missing or invalid channel count")
                End If
                LabelChannelCnt.Text = channelCnt.ToString


                currentFields = MyReader.ReadFields
                ' The fifth line supplies the column names; a repeated name raises
                ' DuplicateNameException, which the first Catch handles.
                DataRecords.TableAddHeader(DataRecords.DataTableRecords, currentFields)

                ' Every line after the five header lines counts as a record, so a 1005-line file
                ' gives 1000.
                totalRecordCount = totalLineCount - 5
                LabelRecordCount.Text = totalRecordCount
                ToolStripProgressBar.Visible = True
                ToolStripStatusLabel.Visible = False

                While Not MyReader.EndOfData
                    currentFields = MyReader.ReadFields()

                    ' Extra fields beyond the header's column count are dropped so Rows.Add does
                    ' not reject the line.
                    If (currentFields.Length > DataRecords.DataTableRecords.Columns.Count) Then
                        ReDim Preserve currentFields(DataRecords.DataTableRecords.Columns.Count - 1)
                    End If

                    newRow = DataRecords.DataTableRecords.Rows.Add(currentFields)

                    rec1 = New DataRecords.DataRecord

                    ' Both columns must exist and convert to Single; otherwise the general Catch
                    ' ends the whole load.
                    rec1.sampleTimeSec = CSng(newRow("Sample Duration"))
                    rec1.sampleFlowRateCFM = CSng(newRow("Flow Rate"))

                    ' Channel slots are filled in column order. A non-empty "Size" column grows
                    ' channelData to channelIndex and sets its size, and the next non-empty
                    ' "Count" column fills the same slot and advances the index. For example, Ch1
                    ' Size, Ch1 Count, Ch2 Size, Ch2 Count fill slots 0 and 1. A Count column that
                    ' comes before any Size finds channelData empty and throws.
                    channelIndex = 0
                    For Each col In newRow.Table.Columns
                        If col.ColumnName.Contains("Size") Then
                            If Not (newRow(col.ColumnName) = "") Then

                                ReDim Preserve rec1.channelData(channelIndex)
                                rec1.channelData(channelIndex).chSizeUm = CSng(newRow(col.ColumnName))
                            End If
                        End If

                        If col.ColumnName.Contains("Count") Then
                            If Not (newRow(col.ColumnName) = "") Then
                                rec1.channelData(channelIndex).chDeltaCount = CSng(newRow(col.ColumnName))
                                channelIndex += 1
                            End If
                        End If

                        If col.ColumnName = "Temp" Then
                            If Not (newRow("Temp") = "") Then
                                rec1.tempC = CSng(newRow(col.ColumnName))
                            End If
                        End If

                    Next

                    DataRecords.AddCountUnits(newRow, rec1)

                    ' Every 100 rows it updates the progress bar. For example, 300 of 1000 records
                    ' gives 30. DoEvents then lets a Cancel click run, and if canceled is set the
                    ' GoTo leaves the Using, which disposes the parser.
                    If (DataRecords.DataTableRecords.Rows.Count() Mod 100 = 0) Then
                        ToolStripProgressBar.Value = (DataRecords.DataTableRecords.Rows.Count / totalRecordCount) * 100

                        LabelRecordCount.Text = DataRecords.DataTableRecords.Rows.Count().ToString & " / " & totalRecordCount.ToString
                        ToolStripProgressBar.ProgressBar.Refresh()
                        Application.DoEvents()
                        If canceled Then
                            GoTo exit_here
                        End If
                    End If
                End While

            Catch ex As System.Data.DuplicateNameException
                ' Both handlers clear the table, so the code after exit_here sees no rows and
                ' blanks the record view.
                LogException(Nothing, "Invalid File Header, duplicte column name", True)
                ClearFileInfo()
                UnlockButtons()
            Catch ex As Exception
                LogException(ex, "", True)
                ClearFileInfo()
                UnlockButtons()
            End Try
        End Using 'close mtReader
' Reached after a full load, a cancel or an error. The file is remembered as the last one only if
' at least one row was loaded.
exit_here:
        If DataRecords.DataTableRecords.Rows.Count > 0 Then
            My.Settings.lastOpenedFile = filename
        Else
            ClearDataRecord()
        End If


        LabelRecordCount.Text = DataRecords.DataTableRecords.Rows.Count().ToString & " / " & totalRecordCount.ToString

        UnlockButtons()
        If Not canceled Then
            ToolStripProgressBar.Visible = False
            ToolStripStatusLabel.Visible = False
        End If

        DataGridFile.DataSource = DataRecords.DataTableRecords
        DataGridFile.Focus()

        ' Rebinding creates the grid columns again, so the saved visibility must be reapplied.
        ApplySelectedColumns()
        DataGridFile.Update()
        ' Selects the first visible cell of row 0, which fires RowEnter and shows that record.
        ' rowIdx serves here as a column index.
        If DataGridFile.Columns.Count > 0 And DataGridFile.Rows.Count > 1 Then
            For rowIdx = 0 To DataGridFile.Columns.Count - 1
                If DataGridFile.Rows(0).Cells(rowIdx).Visible Then
                    DataGridFile.CurrentCell = DataGridFile.Rows(0).Cells(rowIdx)
                    Exit For

                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Shows one file-grid row in the record grid and labels. Rows at Rows.Count - 4 or later count
    ''' as the statistics rows and only clear the display. Any conversion or lookup failure clears
    ''' the display, marks the row "Invalid Record" and logs the row index.
    ''' </summary>
    Public Sub DataRecordUpdate(ByVal rowIdx As Integer)
        Dim chsize As Object
        Dim delta As Single
        Dim alarm As Integer
        Dim temp, rh As Object
        Dim sum As Integer
        Dim sampletime As Double
        Dim sampleFlowRateCFm As Double
        Dim sampleTimeMin As Object
        Dim sampleFlowRateM3 As Single
        Const CFMtoM3 As Double = 28.3168
        Dim p As Single


        Dim i As Integer
        Dim Cn, poissonP As Single
        Dim chsize2run As Single
        Dim first As Boolean
        Dim chHigh, chLow As Single


        If rowIdx >= DataGridFile.Rows.Count - 4 Then
            ClearDataRecord()
            Exit Sub
        End If

        sum = 0

        ' Rebuilt with channelCnt rows from the last loaded header, so the loop below reads
        ' columns Ch1 through ChN.
        DataGridRecord.Rows.Clear()
        If channelCnt > 0 Then
            DataGridRecord.Rows.Add(channelCnt)
        End If

        Try
            'Update the Record Grid using the current file row
            For i = DataGridRecord.Rows.Count - 1 To 0 Step -1
                chsize = "Ch" & (i + 1).ToString
                With DataGridRecord.Rows(i)
                    .Cells("Particlesize").Value = DataGridFile.Rows(rowIdx).Cells(chsize + " Size").Value
                    delta = DataGridFile.Rows(rowIdx).Cells(chsize + " Count").Value
                    .Cells("delta").Value = delta
                    sum += delta
                    .Cells("sum").Value = sum
                    alarm = DataGridFile.Rows(rowIdx).Cells(chsize + " Alarm").Value

                    If alarm <> 0 Then
                        .Cells("ParticleSize").Style.BackColor = Color.OrangeRed
                        .Cells("delta").Style.BackColor = Color.OrangeRed
                        .Cells("sum").Style.BackColor = Color.OrangeRed
                    Else
                        .Cells("ParticleSize").Style.BackColor = Color.Empty
                        .Cells("delta").Style.BackColor = Color.Empty
                        .Cells("sum").Style.BackColor = Color.Empty

                    End If


                End With

            Next

            first = True

            ' "Sample Duration" is in seconds and is divided by 60, so 120 gives 2 minutes.
            sampleTimeMin = DataGridFile.Rows(rowIdx).Cells("Sample Duration").Value / 60 'convert to minutes

            For i = 0 To DataGridRecord.Rows.Count - 1
                With DataGridRecord.Rows(i)
                    ' Each channel spans from its own size to the next channel's size, and the
                    ' last channel's upper bound is fixed at 20.0. The midpoint is used as the
                    ' particle diameter, so sizes 0.3 and 0.5 give 0.4.
                    chLow = .Cells("ParticleSize").Value
                    If (i < DataGridRecord.Rows.Count - 1) Then
                        chHigh = DataGridRecord.Rows(i + 1).Cells("ParticleSize").Value
                    Else
                        chHigh = 20.0
                    End If

                    chsize2run = (chLow + chHigh) / 2

                    delta = .Cells("delta").Value

                    ' Cn is the count divided by sampled volume. With delta 120, 2 minutes and a
                    ' flow rate of 0.1 scaled by CFMtoM3 to 2.83168, Cn = 120 / (2 × 2.83168) ≈
                    ' 21.19. A zero or negative duration gives 0 instead of dividing.
                    sampleFlowRateM3 = CSng(DataGridFile.Rows(rowIdx).Cells("Flow Rate").Value * CFMtoM3) 'convert to M3
                    If sampleTimeMin > 0 Then
                        Cn = delta / (sampleTimeMin * sampleFlowRateM3)
                    Else
                        Cn = 0
                    End If

                    ' PM shows the running total of poissonP from the channels below this one,
                    ' since poissonP is added before it is recomputed for the current row. The
                    ' first row, and any row whose lower size is 0.01 or less, shows "-----".
                    If i = 0 Then
                        first = False
                        .Cells("PM").Value = "-----"
                        p = 0.0
                    Else
                        p += poissonP

                        If chLow > 0.01 Then
                            .Cells("PM").Value = p.ToString
                        Else
                            .Cells("PM").Value = "-----"
                        End If

                    End If

                    ' poissonP = π/6 × d³ × 2.5 × Cn / 1000, rounded half-up to two decimals. With
                    ' d=0.4 and Cn=21.19 the raw value is about 0.0018, which rounds to 0.
                    poissonP = CSng((Math.PI / 6) * (chsize2run ^ 3) * (2.5) * Cn / 1000)

                    poissonP = CSng(Int(poissonP * 100.0 + 0.5) / 100)

                End With
            Next

            LabelLocation.Text = DataGridFile.Rows(rowIdx).Cells("Location").Value
            LabelDate.Text = DataGridFile.Rows(rowIdx).Cells("Date").Value
            LabelTime.Text = DataGridFile.Rows(rowIdx).Cells("Time").Value

            sampletime = CDbl(DataGridFile.Rows(rowIdx).Cells("Sample Duration").Value)
            sampleFlowRateCFm = CDbl(DataGridFile.Rows(rowIdx).Cells("Flow Rate").Value)


            LabelSampleTime.Text = sampletime.ToString
            ' Volume is duration times flow rate. With 60 and 0.1 the label reads "6 ft^3".
            LabelSampleVolume.Text = (sampletime * sampleFlowRateCFm).ToString & " ft^3"

            ' The OK flags count as healthy only when the cell equals "1"; any other value, blank
            ' included, shows the warning colour.
            If (DataGridFile.Rows(rowIdx).Cells("Laser OK").Value = "1") Then
                LabelLaserOk.Text = "OK"
                LabelLaserOk.BackColor = Color.Empty
            Else
                LabelLaserOk.Text = "Service"
                LabelLaserOk.BackColor = Color.OrangeRed
            End If

            If (DataGridFile.Rows(rowIdx).Cells("Flow OK").Value = "1") Then
                LabelFlowOk.Text = "OK"
                LabelFlowOk.BackColor = Color.Empty
            Else
                LabelFlowOk.Text = "Alarm"
                LabelFlowOk.BackColor = Color.OrangeRed
            End If


            temp = DataGridFile.Rows(rowIdx).Cells("Temp").Value

            ' An empty or null temperature shows nothing. Otherwise it is formatted in the user's
            ' chosen units, while the grid itself always formats in Celsius.
            If IsDBNull(temp) OrElse temp = "" Then
                LabelTemp.Text = ""
            Else
                LabelTemp.Text = TempFormat(CSng(temp), My.Settings.TemperatureUnits)
            End If

            If (DataGridFile.Rows(rowIdx).Cells("Temp OK").Value = "1") Then
                LabelTemp.BackColor = Color.Empty
            Else
                LabelTemp.BackColor = Color.OrangeRed
            End If

            rh = DataGridFile.Rows(rowIdx).Cells("RH").Value
            ' RH values 0 and 1 mean "No Sensor" and "Sensor Error"; any other value is shown as a
            ' percentage.
            If rh = 0 Then
                LabelRh.Text = "No Sensor"
            ElseIf rh = 1 Then
                LabelRh.Text = "Sensor Error"
            Else
                LabelRh.Text = (rh.ToString() & " %")
            End If

            If (DataGridFile.Rows(rowIdx).Cells("RH OK").Value = "1") Then
                LabelRh.BackColor = Color.Empty
            Else
                LabelRh.BackColor = Color.OrangeRed
            End If

            LabelBp.Text = (DataGridFile.Rows(rowIdx).Cells("BP").Value.ToString & " kPa")
            LabelAnnotation.Text = DataGridFile.Rows(rowIdx).Cells("Annotation").Value
        Catch ex As Exception
            ClearDataRecord()
            DataGridFile.Rows(rowIdx).ErrorText = "Invalid Record"
            LogException(ex, "Invalid record at row number:  " & rowIdx.ToString, True)
        End Try
        ' Clearing the current cell leaves no record-grid cell selected.
        DataGridRecord.CurrentCell = Nothing
    End Sub

    ''' <summary>
    ''' Runs only when the grid has a current row, and uses the index of the row being entered.
    ''' </summary>
    Private Sub DataGridView_RowEnter(ByVal sender As Object, _
         ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridFile.RowEnter

        If Not IsNothing(DataGridFile.CurrentRow) Then

            'Update the Record Grid using the current file row
            DataRecordUpdate(e.RowIndex)
        End If

    End Sub

    ''' <summary>
    ''' Scrolling returns focus to the grid.
    ''' </summary>
    Private Sub DataGridFile_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles DataGridFile.Scroll
        DataGridFile.Focus()
    End Sub

    Private Sub ButtonSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FormSettings.ShowDialog()

    End Sub

    Private Sub ButtonDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        CancelAll()

        xferInProcess = False
    End Sub

    Private Sub ButtonUploadFirmware_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub


    Private Sub ToolStripStatusLabel_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripStatusLabel.Click

    End Sub

    Private Sub ButtonDTConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub


    ''' <summary>
    ''' Sets each grid column's visibility from the settings row with the same name, using field 0.
    ''' Columns with no settings row keep their current visibility. Call it after every rebinding.
    ''' </summary>
    Public Sub ApplySelectedColumns()
        For Each col As DataGridViewColumn In DataGridFile.Columns
            Dim res As DataRow
            res = My.Settings.SelectedColumns.Rows.Find(col.Name)
            If Not (res Is Nothing) Then
                col.Visible = res(0)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Visibility is reapplied once the dialog closes, whatever it returns, and the dialog is
    ''' disposed afterwards.
    ''' </summary>
    Private Sub ButtonSelectColumns_Click(sender As System.Object, e As System.EventArgs) Handles ButtonSelectColumns.Click

        Dim frmColSelect As New formDisplayColumns(DataGridFile)
        Try
            frmColSelect.ShowDialog()
            ApplySelectedColumns()
        Catch ex As Exception
        Finally
            frmColSelect.Dispose()
        End Try

    End Sub


    Private Sub ButtonCalibration_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)



    End Sub

    Private Sub ButtonRTChart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub


    Private Sub ButtonCalibration_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)


    End Sub


    ''' <summary>
    ''' Formats display values only for rows before the four statistics rows. Temp is always shown
    ''' in Celsius here. RH, CO2 and VOC values are converted to unsigned shorts before formatting.
    ''' </summary>
    Private Sub DataGridFile_CellFormatting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles DataGridFile.CellFormatting
        If e.ColumnIndex >= 0 And e.RowIndex < DataGridFile.Rows.Count - 4 Then

            Select Case DataGridFile.Columns(e.ColumnIndex).Name
                Case "Temp"
                    If Not (IsDBNull(e.Value) OrElse e.Value = "") Then
                        e.Value = TempFormat(CSng(e.Value), TempUnits.TU_C)
                    End If
                Case "RH"
                    e.Value = RhFormat(CUShort(e.Value))
                Case "CO2"
                    e.Value = Co2Format(CUShort(e.Value))
                Case "VOC"
                    e.Value = TvocFormat(CUShort(e.Value))
            End Select
        End If

    End Sub
    ''' <summary>
    ''' The dialog opens in the last file's folder when that file still exists. Loading is always
    ''' followed by AddSummaryStats, which appends the statistics rows.
    ''' </summary>
    Private Sub OpenDataFileToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles OpenDataFileToolStripMenuItem.Click

        If File.Exists(My.Settings.lastOpenedFile) Then
            OpenFileDialog1.InitialDirectory = Path.GetDirectoryName(My.Settings.lastOpenedFile)
        End If
        OpenFileDialog1.FileName = My.Settings.lastOpenedFile
        OpenFileDialog1.CheckFileExists = True
        OpenFileDialog1.Filter = "cvs files (*.csv)|*.csv|All files (*.*)|*.*"
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ReadCsv(OpenFileDialog1.FileName)
            AddSummaryStats()
        End If
    End Sub

    ''' <summary>
    ''' Writes the four name/value header lines that ReadCsv reads, followed by DataTableRecords.
    ''' Because the grid shows drStats, the statistics rows are not saved. The last-file setting is
    ''' updated before the write runs. LabelFilename is set only after a successful write, which the
    ''' closing check treats as saved.
    ''' </summary>
    Private Sub SaveDataFileToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles SaveDataFileToolStripMenuItem.Click

        If File.Exists(My.Settings.lastOpenedFile) Then
            SaveFileDialog1.InitialDirectory = Path.GetDirectoryName(My.Settings.lastOpenedFile)
        End If

        SaveFileDialog1.CheckFileExists = False

        SaveFileDialog1.FileName = ""

        SaveFileDialog1.Filter = "cvs files (*.csv)|*.csv|All files (*.*)|*.*"

        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim filename As String = SaveFileDialog1.FileName

            LogText(filename)
            My.Settings.lastOpenedFile = filename

            Dim newLines As New List(Of String())

            newLines.Add({"Model", LabelModel.Text})
            newLines.Add({"Serial #", LabelSerialNum.Text})
            newLines.Add({"Last Cal", LabelLastCal.Text})
            newLines.Add({"Channel Count", LabelChannelCnt.Text})
            If Not CsvHelpers.Table_To_CSV(DataRecords.DataTableRecords, SaveFileDialog1.FileName, newLines.ToArray, True) Then
                LogText("Error writting file")
            Else
                LabelFilename.Text = System.IO.Path.GetFileName(filename)

            End If
        End If

    End Sub
    ''' <summary>
    ''' Close runs FormClosing, so the unsaved-data prompt still applies.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Control plus right-click is a separate path for setting calibration dates. The dialog's
    ''' values go into the shared calDate and calDue before the set command is sent through
    ''' FormUploadFirmware.SendCommandWait.
    ''' </summary>
    Private Sub SensorCalibrationToolStripMenuItem_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SensorCalibrationToolStripMenuItem.MouseUp
        If (e.Button = Windows.Forms.MouseButtons.Right And Control.ModifierKeys = Keys.Control) Then
            If (UsbDevice.SpecifiedDevice Is Nothing) Then
                MessageBox.Show("Connect USB cable to device", "Device Not Connected")
            Else
                Using newCalDates As New FormCalDatesSet()
                    If (newCalDates.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                        calDate = newCalDates.CalDate
                        calDue = newCalDates.CalDue
                        FormUploadFirmware.SendCommandWait(MESSAGES.ACMD_GUI_CAL_DATES_SET, NET_NODES.UCID_HHGUI, 10, 220)
                    End If
                End Using
            End If

        End If

    End Sub
    ''' <summary>
    ''' The calibration dialog opens only when the configured USB device is present. Its errors are
    ''' shown in a message box, and it is disposed afterwards.
    ''' </summary>
    Private Sub SensorCalibrationToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SensorCalibrationToolStripMenuItem.Click

        If (UsbDevice.SpecifiedDevice Is Nothing) Then
            MessageBox.Show("Connect USB cable to device", "Device Not Connected")
        Else
            Dim newcalForm As New FormCalibration
            Try
                newcalForm.ShowDialog()
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            Finally
                newcalForm.Dispose()
            End Try
        End If
    End Sub


    Private Sub RemoteDiagnosticToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoteDiagnosticToolStripMenuItem.Click
        Dim frm As RemoteDiag


        ' Test whether instrument connected by asking its serial number to display on the remote diagnostic form
        If (UsbDevice.SpecifiedDevice Is Nothing) Then
            MessageBox.Show("Connect USB cable to device", "Device Not Connected")
            Exit Sub
        Else
            ' The form opens only when SendCommandWait returns True; otherwise nothing is shown.
            If FormUploadFirmware.SendCommandWait(MESSAGES.ACMD_GUI_CAL_DATES_GET, NET_NODES.UCID_HHGUI, 10, 500) = True Then
                frm = New RemoteDiag(guiSerialNum)
                frm.ShowDialog()
            End If
        End If




    End Sub

    ''' <summary>
    ''' This opens without checking for a device, and focus returns to the file grid afterwards.
    ''' </summary>
    Private Sub RealTimeGraphToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles RealTimeGraphToolStripMenuItem.Click
        Dim realTimeChart As New FormRTChart()
        Try
            realTimeChart.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            realTimeChart.Dispose()
        End Try

        DataGridFile.Focus()

    End Sub

    ''' <summary>
    ''' Needs a connected device and a confirmation. The chosen file is deserialized from XML into
    ''' img, and only then is the upload dialog shown, still inside the Using. A read or format
    ''' error is logged and the dialog is not shown.
    ''' </summary>
    Private Sub UploadFirmwareToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UploadFirmwareToolStripMenuItem.Click

        If (UsbDevice.SpecifiedDevice Is Nothing) Then
            MessageBox.Show("Connect USB cable to device", "Device Not Connected")
        Else
            If (MsgBox("You are about to upload a new version of firmware to your instrument" & vbNewLine & _
                     "The process may take several minutes and should not be interrupted", MsgBoxStyle.OkCancel, _
                     "Firmware Upload") = vbCancel) Then
                Return
            Else

                If File.Exists(My.Settings.lastImageFile) Then
                    OpenFileDialog1.InitialDirectory = Path.GetDirectoryName(My.Settings.lastImageFile)
                End If
                OpenFileDialog1.FileName = Path.GetFileName(My.Settings.lastImageFile)
                OpenFileDialog1.CheckFileExists = True
                OpenFileDialog1.Filter = "Image files (*.PpImg)|*.PpImg|All files (*.*)|*.*"

                If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    ' The chosen image path is stored only when a file was chosen.
                    My.Settings.lastImageFile = OpenFileDialog1.FileName
                    Try
                        Using reader As StreamReader = New StreamReader(OpenFileDialog1.FileName)
                            ' The serializer is built from the type of the current img.
                            Dim x As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(img.GetType)

                            img = CType(x.Deserialize(reader), ClassLibrary.PpImg)
                            reader.Close()
                            FormUploadFirmware.ShowDialog()
                        End Using
                    Catch ex As Exception
                        LogException(ex, "", True)
                    End Try
                End If
            End If
        End If
    End Sub

    Private Sub DownloadDataToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DownloadDataToolStripMenuItem.Click
        If (UsbDevice.SpecifiedDevice Is Nothing) Then
            MessageBox.Show("Connect USB cable to device", "Device Not Connected")

        Else
            FormDownloadData.ShowDialog()
            DataGridFile.Focus()

        End If

    End Sub

    Private Sub SettingsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SettingsToolStripMenuItem.Click
        FormSettings.ShowDialog()
    End Sub

    ''' <summary>
    ''' Selects the whole grid, statistics rows included, and copies it to the clipboard, then
    ''' clears the selection. Errors are discarded and the cursor is always restored.
    ''' </summary>
    Private Sub CopyDataToClipboardToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyDataToClipboardToolStripMenuItem.Click

        Try
            Me.Cursor = Windows.Forms.Cursors.WaitCursor
            DataGridFile.SelectAll()
            ' Copy to clipboard

            If DataGridFile.SelectedRows.Count > 0 Then
                Clipboard.SetDataObject(DataGridFile.GetClipboardContent())
            End If

            'Unselect the select rows 
            DataGridFile.ClearSelection()

        Catch ex As Exception
        Finally
            Me.Cursor = Windows.Forms.Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Starts Excel through NetOffice, adds a workbook and pastes the grid at A1 through the
    ''' clipboard. The clipboard is cleared first, so the ContainsText check shows whether the copy
    ''' put anything there. Excel is made visible before the Using disposes the wrapper.
    ''' </summary>
    Private Sub ExportDataToExcelToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ExportDataToExcelToolStripMenuItem.Click

        If DataGridFile.Rows.Count > 0 Then

            Try
                Using xlApp As New NetOffice.ExcelApi.Application
                    xlApp.Application.Workbooks.Add()
                    Clipboard.Clear()
                    CopyDataToClipboardToolStripMenuItem_Click(Nothing, Nothing)
                    If Not Clipboard.ContainsText() Then
                        Throw New InvalidOperationException("Clipboard copy failed")
                    End If
                    Me.Cursor = Windows.Forms.Cursors.WaitCursor
                    xlApp.Range("A1").PasteSpecial(NetOffice.ExcelApi.Enums.XlPasteType.xlPasteAll)
                    xlApp.Columns.AutoFit()
                    xlApp.Range("A1").Select()
                    xlApp.Visible = True
                End Using
            Catch ex As Exception
                MessageBox.Show("Error creating Excel Workbook", "Error Starting Application")
            Finally
                Me.Cursor = Windows.Forms.Cursors.Default
            End Try
        Else
            MessageBox.Show("No Data to Export", "No Data")
        End If
    End Sub

    ''' <summary>
    ''' Toolbar button reuses the menu handler, including its device check.
    ''' </summary>
    Private Sub ButtonDownloadData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDownloadData.Click
        DownloadDataToolStripMenuItem_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Toolbar button reuses the menu handler.
    ''' </summary>
    Private Sub ButtonRealTimeGraph_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRealTimeGraph.Click
        RealTimeGraphToolStripMenuItem_Click(Nothing, Nothing)

    End Sub

    Private Sub ReleaseNotesToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ReleaseNotesToolStripMenuItem.Click
        FormVELLENOReleaseNotes.ShowDialog()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        FormAboutBox.ShowDialog()
    End Sub


    ''' <summary>
    ''' Sample standard deviation with an n - 1 divisor. For {2, 4, 6} the mean is 4, the squared
    ''' deviations sum to 8, 8 / 2 = 4, and the result is 2. One value gives 0. Average throws on an
    ''' empty list, so callers pass at least one value.
    ''' </summary>
    Private Function CalculateStandardDeviation(ByVal data As List(Of Double)) As Double
        Dim mean As Double = data.Average()
        Dim sum As Double = 0.0
        Dim result As Double

        If data.Count > 1 Then

            For Each d As Double In data
                sum += Math.Pow(d - mean, 2.0)
            Next

            sum /= (data.Count - 1)

            result = Math.Sqrt(sum)

        Else
            result = 0
        End If

        Return result
    End Function

    ''' <summary>
    ''' Copies the records, appends four rows and binds the grid to the copy. For each column it
    ''' gathers the numeric values of the data rows, formatted as CellFormatting does, and writes
    ''' Min, Max, Avg and SD as two-decimal strings. For example, "1", "2" and "x" give 1.00, 2.00,
    ''' 1.50 and 0.71.
    ''' </summary>
    Public Sub AddSummaryStats()

        If DataGridFile.Rows.Count > 0 Then
            drStats = DataRecords.DataTableRecords.Copy()


            drStats.Rows.Add(New Object)
            drStats.Rows.Add(New Object)
            drStats.Rows.Add(New Object)
            drStats.Rows.Add(New Object)

            DataGridFile.DataSource = drStats
            ' Under Mono the new binding makes new columns, shown again whatever was hidden.
            ApplySelectedColumns()

            ' The labels depend on the last four grid rows being the rows just added.
            DataGridFile.Rows(DataGridFile.Rows.Count - 4).HeaderCell.Value = "Min"
            DataGridFile.Rows(DataGridFile.Rows.Count - 3).HeaderCell.Value = "Max"
            DataGridFile.Rows(DataGridFile.Rows.Count - 2).HeaderCell.Value = "Avg"
            DataGridFile.Rows(DataGridFile.Rows.Count - 1).HeaderCell.Value = "SD"

            DataGridFile.RowHeadersWidth = 65
            For Each column As DataColumn In drStats.Columns
                Dim values As New List(Of Double)

                ' Rows.Count - 5 excludes the four statistics rows, so 10 records giving 14 rows
                ' reads rows 0 to 9.
                For i As Integer = 0 To drStats.Rows.Count - 5
                    ' Values are read through the grid, now bound to drStats, and a row index is
                    ' taken as the same row in drStats.
                    Dim inputString As Object = DataGridFile.Item(column.ColumnName, i).Value

                    Dim result As Single

                    Select Case column.ColumnName
                        Case "Temp"
                            If Not (IsDBNull(inputString) OrElse inputString = "") Then
                                inputString = TempFormat(CSng(inputString), TempUnits.TU_C)
                            End If
                        Case "RH"
                            inputString = RhFormat(CUShort(inputString))
                        Case "CO2"
                            inputString = Co2Format(CUShort(inputString))
                        Case "VOC"
                            inputString = TvocFormat(CUShort(inputString))
                    End Select

                    ' Values that are null or do not parse as Single are skipped, so text columns
                    ' get empty statistics.
                    If Not (IsDBNull(inputString) OrElse Not Single.TryParse(inputString, result)) Then
                        values.Add(result)
                    End If
                Next

                If (values.Count > 0) Then
                    drStats.Rows(drStats.Rows.Count - 4).Item(column.ColumnName) = values.Min().ToString("F2")
                    drStats.Rows(drStats.Rows.Count - 3).Item(column.ColumnName) = values.Max().ToString("F2")
                    drStats.Rows(drStats.Rows.Count - 2).Item(column.ColumnName) = values.Average().ToString("F2")
                    drStats.Rows(drStats.Rows.Count - 1).Item(column.ColumnName) = CalculateStandardDeviation(values).ToString("F2")
                Else
                    drStats.Rows(drStats.Rows.Count - 4).Item(column.ColumnName) = Nothing
                    drStats.Rows(drStats.Rows.Count - 3).Item(column.ColumnName) = Nothing
                    drStats.Rows(drStats.Rows.Count - 2).Item(column.ColumnName) = Nothing
                    drStats.Rows(drStats.Rows.Count - 1).Item(column.ColumnName) = Nothing
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The communication setup dialog opens only when the device is present. Its errors are shown
    ''' in a message box, and it is disposed afterwards.
    ''' </summary>
    Private Sub CommunicationSetupToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles CommunicationSetupToolStripMenuItem.Click

        If (UsbDevice.SpecifiedDevice Is Nothing) Then
            MessageBox.Show("Connect USB cable to device", "Device Not Connected")
        Else

            Dim newcommForm As New FormCommunicationSetup
            Try
                newcommForm.ShowDialog()
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            Finally
                newcommForm.Dispose()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The clock dialog opens modally only when the configured USB device is present.
    ''' </summary>
    Private Sub DateTimeClockCalibrationToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles DateTimeClockCalibrationToolStripMenuItem.Click
        If (UsbDevice.SpecifiedDevice Is Nothing) Then
            MessageBox.Show("Connect USB cable to device", "Device Not Connected")
        Else
            FormClockAdjust.ShowDialog()
        End If

    End Sub

End Class
