' Writes a DataTable out as a comma-separated text file: optional pre-header rows first, then an
' optional row of column names, then one line per data row. Each field is escaped by Array_To_CSV
' and joined with commas. The whole text is built in memory and written in one call at the end.
' Meanwhile the main form's status-bar progress bar is shown, advanced once per row, and hidden
' again in Finally whether the export succeeds or fails.
Imports System.IO
Imports System.Text
Imports System.Data
Module CsvHelpers

    Function Table_To_CSV(ByVal SourceTable As DataTable, ByVal FileName As String, _
     ByVal preHeader() As Object, Optional ByVal HasHeader As Boolean = True) As Boolean
        FormMainVELLENO.ToolStripProgressBar.Visible = True
        FormMainVELLENO.ToolStripStatusLabel.Visible = False
        Try
            Dim FileContent As New StringBuilder

            '''Pad the beginning of the file with the preheader values if need be.
            For Each temp As String() In preHeader
                FileContent.AppendLine(Join(Array_To_CSV(temp), ","))
            Next

            If HasHeader Then
                Dim headerValues(0 To SourceTable.Columns.Count - 1) As Object
                For i As Integer = 0 To SourceTable.Columns.Count - 1
                    headerValues(i) = SourceTable.Columns(i).ColumnName
                    ' An empty column name is only logged; the header row is still written, with
                    ' that field blank.
                    If String.IsNullOrEmpty(headerValues(i).ToString) Then
                        LogException(Nothing, "An uninitialized column heading was found in column (" + CStr(i) + ").", True)
                    End If
                Next
                FileContent.AppendLine(Join(Array_To_CSV(headerValues), ","))
            End If
            Dim loopIterator As Integer = 0
            For Each dr As DataRow In SourceTable.Rows
                FileContent.AppendLine(Join(Array_To_CSV(dr.ItemArray), ","))
                ' Progress is computed before the counter is incremented, so with 4 rows it steps
                ' 0, 25, 50, 75 and never shows 100. An empty table skips the loop, so this
                ' division never runs with a zero row count.
                FormMainVELLENO.ToolStripProgressBar.Value = CInt(loopIterator / SourceTable.Rows.Count * 100)
                ' Letting pending events run here gives the form a chance to repaint the progress
                ' bar during a long export.
                Application.DoEvents()
                loopIterator += 1
            Next
            File.WriteAllText(FileName, FileContent.ToString)
            Dim shortFileName As String = FileName.Substring(FileName.LastIndexOf("\"c) + 1)

            Application.DoEvents()
            Return True
        Catch exception1 As Exception
            LogException(exception1, "", True)
            Return False
        Finally
            FormMainVELLENO.ToolStripProgressBar.Visible = False
            FormMainVELLENO.ToolStripStatusLabel.Visible = False
        End Try
    End Function


    ''' <summary>
    ''' Prepare Record for CSV file
    ''' </summary>
    ''' <param name="ObjectArray">Array of Objects from Table Fields</param>
    ''' <returns>List of Strings from Fields</returns>
    Private Function Array_To_CSV(ByRef ObjectArray() As Object) As String()
        ' Quotes are doubled, and a field is wrapped in quotes if it holds a comma, LF, CR or quote.
        ' For example, a,"b becomes "a,""b".
        Dim ReturnString(0 To ObjectArray.GetLength(0) - 1) As String
        Dim cleanString As String

        Dim iPosComma, iPosNewLine, iPosReturn, iPosQuote As Integer
        For i As Integer = 0 To ObjectArray.GetLength(0) - 1
            ' Quotes are doubled before the checks below, so the quote test still finds any quote
            ' that was in the original value.
            cleanString = Replace(ObjectArray(i).ToString, """", """""")
            iPosComma = InStr(cleanString, ",")
            iPosNewLine = InStr(cleanString, vbLf)
            iPosReturn = InStr(cleanString, vbCr)
            iPosQuote = InStr(cleanString, """")
            If (iPosComma > 0) _
            Or (iPosNewLine > 0) _
            Or (iPosReturn > 0) _
            Or (iPosQuote > 0) Then
                ReturnString(i) = """" + cleanString + """"
            Else
                ReturnString(i) = cleanString
            End If
        Next
        Return ReturnString
    End Function

End Module
