' Two tests: one sets choices in the settings dialog, raises the application framework's shutdown
' to save them, reloads and checks them, then restores the old values; the other loads the sample
' record file, adds summary statistics and checks the copied clipboard text.
Imports System.Reflection
Imports VELLENO

''' <summary>
''' Choices kept between starts, and Edit > Copy Data to Clipboard.
''' </summary>
Public Class SettingsClipboardTests

    <Fact>
    Public Sub SettingsChosen_AreSavedAtShutdownAndReadAtTheNextStart()
        ' Kept so the Finally block can put the user's own choices back.
        Dim units = Settings.TemperatureUnits, recent = Settings.LoadRecentFile
        Dim app = Global.VELLENO.My.MyProject.Application
        ' OnShutdown is not public, so it is reached by reflection.
        Dim shutdown = GetType(ApplicationServices.WindowsFormsApplicationBase).GetMethod("OnShutdown", BindingFlags.Instance Or BindingFlags.NonPublic)
        Try
            Using dlg As New FormSettings
                dlg.Show()
                dlg.RadioButtonTemperatureInF.Checked = True
                dlg.CheckBoxLoadRecent.Checked = True
                dlg.ButtonOK.PerformClick()
            End Using
            ' As the application framework ends the program, then a new start reads the file.
            shutdown.Invoke(app, Nothing)
            Settings.Reload()

            Assert.Equal(CInt(ClassLibrary.TemperatureUnit.InFahrenheit), Settings.TemperatureUnits)
            Assert.True(Settings.LoadRecentFile)
            Assert.Equal("127.0.0.1", Settings.RemoteServerName)
        Finally
            Settings.TemperatureUnits = units
            Settings.LoadRecentFile = recent
            ' Saves the restored values again so the settings file is left as before.
            shutdown.Invoke(app, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub CopyDataToClipboard_PutsTheTableOnTheClipboard()
        Dim f = MainForm
        f.ReadCsv(CsvFiles.WriteCsv(TempFolder()))
        f.AddSummaryStats()
        ' Emptied first so the asserted text can only come from the copy.
        Clipboard.Clear()

        f.CopyDataToClipboardToolStripMenuItem.PerformClick()

        Dim text = Clipboard.GetText()
        Assert.Contains("Room A", text)
        Assert.Contains("note", text)
        ' Checks that the summary statistics rows are copied along with the records.
        Assert.Contains("Avg", text)
    End Sub
End Class
