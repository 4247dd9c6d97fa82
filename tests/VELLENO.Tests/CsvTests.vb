Imports VELLENO

''' <summary>
''' Reviewing a CSV file in the main window: open, record panel, save.
''' </summary>
Public Class CsvTests

    <Fact>
    Public Sub OpenCsv_FillsTableWithDerivedCountsAndSummaryRows()
        Dim f = MainForm
        f.ReadCsv(CsvFiles.WriteCsv(TempFolder()))
        f.AddSummaryStats()

        Dim t = DataRecords.DataTableRecords
        Assert.Equal(2, t.Rows.Count)
        Assert.Equal("PX-2", f.LabelModel.Text)
        Assert.Equal("2", f.LabelChannelCnt.Text)
        ' Cumulative raw counts run from the largest channel down.
        Assert.Equal("1,002,000", t.Rows(0)("CntsCumRaw Ch1"))
        Assert.Equal("2,000", t.Rows(0)("CntsCumRaw Ch2"))
        Assert.True(t.Columns.Contains("TPM"))
        Assert.True(t.Columns.Contains("TempF"))

        ' Min, Max, Avg and SD follow the two records in the grid.
        Assert.Equal(6, f.DataGridFile.Rows.Count)
        Assert.Equal("Avg", f.DataGridFile.Rows(4).HeaderCell.Value)
        Assert.Equal("2000000.00", f.DataGridFile.Rows(4).Cells("Ch1 Count").Value)
        Assert.Equal("1414213.56", f.DataGridFile.Rows(5).Cells("Ch1 Count").Value)
    End Sub

    <Fact>
    Public Sub OpenCsv_TakesARecordWithoutTemperature()
        Dim f = MainForm
        Dim file = CsvFiles.WriteCsv(TempFolder())
        IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace(",24.5,", ",,"))
        f.ReadCsv(file)
        f.AddSummaryStats()

        Assert.Equal(2, DataRecords.DataTableRecords.Rows.Count)
        ' The empty cell is left out of the statistics, so the average is the one temperature.
        Assert.Equal(f.DataGridFile.Rows(2).Cells("Temp").Value, f.DataGridFile.Rows(4).Cells("Temp").Value)
        Assert.NotNull(f.DataGridFile.Rows(4).Cells("Temp").Value)
        Assert.Equal("", f.DataGridFile.Rows(1).Cells("Temp").FormattedValue)
    End Sub

    <Fact>
    Public Sub RecordPanel_ShowsPmOfLowerChannels()
        Dim f = MainForm
        f.ReadCsv(CsvFiles.WriteCsv(TempFolder()))
        f.AddSummaryStats()
        f.DataRecordUpdate(0)

        ' Sums run from the largest channel down. Channel 1 holds 1e6 counts in 1 min at 0.1 CFM, midpoint 0.4 um: 29.59 ug/m3 below 0.5 um.
        Assert.Equal("-----", f.DataGridRecord.Rows(0).Cells("PM").Value)
        Assert.Equal("29.59", f.DataGridRecord.Rows(1).Cells("PM").Value)
        Assert.Equal(1002000, CInt(f.DataGridRecord.Rows(0).Cells("sum").Value))
        Assert.Equal("Room A", f.LabelLocation.Text)
        Assert.Equal("OK", f.LabelLaserOk.Text)
        ' The second channel's alarm colours its row.
        Assert.Equal(Color.OrangeRed, f.DataGridRecord.Rows(1).Cells("delta").Style.BackColor)
    End Sub

    <Fact>
    Public Sub SaveCsv_WritesHeaderLinesColumnsAndRows()
        Dim f = MainForm
        Dim folder = TempFolder()
        f.ReadCsv(CsvFiles.WriteCsv(folder))
        DataRecords.DataTableRecords.Rows(0)("Annotation") = "6"" duct"
        Dim saved = Path.Combine(folder, "saved.csv")

        Assert.True(CsvHelpers.Table_To_CSV(DataRecords.DataTableRecords, saved, {New String() {"Model", "PX-2"}, New String() {"Serial #", "0102110305"}, New String() {"Last Cal", "1/2/2024"}, New String() {"Channel Count", "2"}}, True))

        Dim lines = IO.File.ReadAllLines(saved)
        Assert.Equal(7, lines.Length)
        Assert.Equal("Channel Count,2", lines(3))
        Assert.StartsWith(CsvFiles.Header, lines(4))
        Assert.StartsWith("1/3/2024,10:01:00,Room A,note,60,0.1,", lines(6))
        ' The saved file opens again with the same records.
        f.ReadCsv(saved)
        Assert.Equal(2, DataRecords.DataTableRecords.Rows.Count)
        Assert.Equal("3000000", DataRecords.DataTableRecords.Rows(1)("Ch1 Count"))
        ' A note that holds a quote is quoted, so it reads back as written.
        Assert.Equal("6"" duct", DataRecords.DataTableRecords.Rows(0)("Annotation"))
    End Sub
End Class
