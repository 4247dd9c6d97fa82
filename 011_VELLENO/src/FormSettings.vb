''' <summary>
''' Loads and edits the connection mode, IP address, recent-file flag and temperature unit kept in
''' My.Settings. Load copies each stored value into its control. OK writes the connection mode, IP
''' text and recent-file flag back and closes. The temperature unit is written by the radio buttons'
''' CheckedChanged handlers as soon as one becomes checked, so it does not wait for OK.
''' </summary>
Public Class FormSettings
    Dim comUSB As Boolean
    Dim ipAdr As String
    Dim restoreRecent As Boolean
    Private Sub FormSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CenterToParent()
        ' A False comUSB selects the IP button, so exactly one connection mode is shown as chosen.
        If My.Settings.comUSB = True Then
            RadioButtonUSB.Checked = My.Settings.comUSB
        Else
            RadioButtonIP.Checked = True
        End If
        MaskEdBoxIP.Text = My.Settings.ipAddress
        CheckBoxLoadRecent.Checked = My.Settings.LoadRecentFile
        ' Stored unit 0 selects Celsius; 1 and any other value, for example 7, fall through to
        ' Fahrenheit.
        Select Case My.Settings.TemperatureUnits
            Case 0
                RadioButtonTemperatureInC.Checked = True
            Case 1
                RadioButtonTemperatureInF.Checked = True
            Case Else
                RadioButtonTemperatureInF.Checked = True
        End Select
    End Sub
    Private Sub ButtonOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        ' Temperature units are not written here because the CheckedChanged handlers have already
        ' stored them.
        My.Settings.comUSB = RadioButtonUSB.Checked
        My.Settings.ipAddress = MaskEdBoxIP.Text
        My.Settings.LoadRecentFile = CheckBoxLoadRecent.Checked
        Close()
    End Sub
    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
    End Sub
    Private Sub RadioButtonTemperatureInC_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonTemperatureInC.CheckedChanged
        ' The Checked test lets only the newly selected button store its unit.
        If RadioButtonTemperatureInC.Checked Then
            My.Settings.TemperatureUnits = ClassLibrary.TemperatureUnit.InCelsius
        End If
    End Sub
    Private Sub RadioButtonTemperatureInF_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonTemperatureInF.CheckedChanged
        If RadioButtonTemperatureInF.Checked Then
            My.Settings.TemperatureUnits = ClassLibrary.TemperatureUnit.InFahrenheit
        End If
    End Sub
End Class
