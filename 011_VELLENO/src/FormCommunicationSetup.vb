''' <summary>
''' Instrument communication settings. Read reads the user setup (NVUserSetup) and the network
''' status (ComStatus); Write sends the edited setup back and waits while the instrument applies
''' it. The JSON log shows the messages the instrument posts while listening is on.
''' </summary>
Public Class FormCommunicationSetup
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' JsonDebugLog writes to the window held here. It is set in Load and cleared in FormClosing,
    ''' so only the open window receives log text.
    ''' </summary>
    Private Shared openForm As FormCommunicationSetup
    ''' <summary>
    ''' Milliseconds the instrument takes to restart its network after a write.
    ''' </summary>
    Private Const APPLY_WAIT_MS As Integer = 5000

    Friend WithEvents ComboBoxInterface As New ComboBox
    Friend WithEvents CheckBoxDHCP As New CheckBox
    Friend WithEvents TextBoxEthernetIP As New TextBox
    Friend WithEvents TextBoxEthernetMask As New TextBox
    Friend WithEvents TextBoxEthernetGateway As New TextBox
    Friend WithEvents TextBoxWiFiSSID As New TextBox
    Friend WithEvents TextBoxWiFiPassword As New TextBox
    Friend WithEvents TextBoxModbusPort As New TextBox
    Friend WithEvents NumericUpDownModbusAddress As New NumericUpDown
    Friend WithEvents ComboBoxModbusMode As New ComboBox
    Friend WithEvents TextBoxJsonHost As New TextBox
    Friend WithEvents LedEthernet As New Led
    Friend WithEvents LabelStatus As New Label
    Friend WithEvents CheckBoxJsonListen As New CheckBox
    Friend WithEvents TextBoxJsonLog As New TextBox
    Friend WithEvents ButtonRead As New Button
    Friend WithEvents ButtonWrite As New Button
    Friend WithEvents ButtonClose As New Button

    Public Sub New()
        Text = "Communication Setup"
        ClientSize = New Size(640, 420)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ComboBoxInterface.DropDownStyle = ComboBoxStyle.DropDownList
        ' Both combo lists hold enum names. ShowSettings can therefore select an item by ToString,
        ' and TakeSettings can turn the selection back into the enum with Enum.Parse.
        ComboBoxInterface.Items.AddRange([Enum].GetNames(GetType(NVUserSetup.ConnectIFace)))
        ComboBoxModbusMode.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxModbusMode.Items.AddRange([Enum].GetNames(GetType(NVUserSetup.ModbusXmitMode)))
        ' 247 is the highest Modbus slave address. ShowSettings clamps to this Maximum because
        ' setting a larger Value would throw.
        NumericUpDownModbusAddress.Maximum = 247
        TextBoxWiFiPassword.UseSystemPasswordChar = True
        CheckBoxDHCP.Text = "Use DHCP"
        Dim y As Integer = 10
        ' The array alternates caption text and control, and the loop below reads it two items at
        ' a time. The empty caption leaves the DHCP check box without a label beside it.
        Dim items As Object() = {"Interface", ComboBoxInterface, "", CheckBoxDHCP, "Ethernet IP", TextBoxEthernetIP,
                                 "Ethernet Mask", TextBoxEthernetMask, "Ethernet Gateway", TextBoxEthernetGateway,
                                 "WiFi SSID", TextBoxWiFiSSID, "WiFi Password", TextBoxWiFiPassword,
                                 "Modbus TCP Port", TextBoxModbusPort, "Modbus Address", NumericUpDownModbusAddress,
                                 "Modbus Mode", ComboBoxModbusMode, "JSON Host", TextBoxJsonHost}
        ' Each pair takes a 28-pixel row starting at y = 10. With 11 pairs, y ends at 10 + 11 × 28
        ' = 318, which is where the LED and the status line are placed.
        For i As Integer = 0 To items.Length - 1 Step 2
            Dim lbl As New Label
            lbl.Text = items(i)
            lbl.SetBounds(10, y + 3, 110, 20)
            Dim ctl As Control = items(i + 1)
            ctl.SetBounds(125, y, 180, 22)
            Controls.Add(lbl)
            Controls.Add(ctl)
            y += 28
        Next
        LedEthernet.SetBounds(10, y + 4, 18, 18)
        LabelStatus.SetBounds(35, y + 4, 270, 20)
        CheckBoxJsonListen.Text = "Listen to JSON messages"
        CheckBoxJsonListen.SetBounds(320, 10, 300, 22)
        TextBoxJsonLog.Multiline = True
        TextBoxJsonLog.ReadOnly = True
        TextBoxJsonLog.ScrollBars = ScrollBars.Both
        TextBoxJsonLog.SetBounds(320, 38, 310, 330)
        ButtonRead.Text = "Read"
        ButtonRead.SetBounds(320, 380, 90, 28)
        ButtonWrite.Text = "Write"
        ButtonWrite.SetBounds(430, 380, 90, 28)
        ButtonClose.Text = "Close"
        ButtonClose.SetBounds(540, 380, 90, 28)
        ButtonClose.DialogResult = DialogResult.Cancel
        CancelButton = ButtonClose
        Controls.AddRange(New Control() {LedEthernet, LabelStatus, CheckBoxJsonListen, TextBoxJsonLog, ButtonRead, ButtonWrite, ButtonClose})
    End Sub

    ''' <summary>
    ''' Appends a JSON message to the log of the open window.
    ''' </summary>
    Public Shared Sub JsonDebugLog(ByVal msg As String)
        ' Messages that arrive while no window is open, or after it has been disposed, are dropped
        ' instead of being written to a dead control.
        If openForm Is Nothing OrElse openForm.IsDisposed Then Exit Sub
        openForm.TextBoxJsonLog.AppendText(msg & vbCrLf)
    End Sub

    Private Sub FormCommunicationSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        openForm = Me
        ' Load reads the instrument straight away so the fields open with its current settings.
        ButtonRead_Click(Nothing, Nothing)
    End Sub

    Private Sub FormCommunicationSetup_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Unchecking raises CheckedChanged, which sends ACMD_COM_JSON_IGNORE to the communication
        ' node before the window goes away.
        If CheckBoxJsonListen.Checked Then CheckBoxJsonListen.Checked = False
        openForm = Nothing
    End Sub

    Private Sub ButtonRead_Click(sender As Object, e As EventArgs) Handles ButtonRead.Click
        ' The two requests are independent. Each display updates only when its own request gets an
        ' answer, so a failed read leaves the earlier values on screen.
        If FormUploadFirmware.SendCommandWait(MESSAGES.ACMD_GUI_NVUSERSETTINGS_GET, NET_NODES.UCID_HHGUI, 10, 500) Then ShowSettings()
        If FormUploadFirmware.SendCommandWait(MESSAGES.ACMD_GUI_COMSTATUS_GET, NET_NODES.UCID_HHGUI, 10, 500) Then ShowStatus()
    End Sub

    ''' <summary>
    ''' Fills the fields from the last user setup read.
    ''' </summary>
    Public Sub ShowSettings()
        With NVUserSetup.NvUserSettings
            ComboBoxInterface.SelectedItem = .cifConnectInterface.ToString
            CheckBoxDHCP.Checked = (.useDHCP <> 0)
            TextBoxEthernetIP.Text = .ethernetIP
            TextBoxEthernetMask.Text = .ethernetMask
            TextBoxEthernetGateway.Text = .ethernetGateway
            TextBoxWiFiSSID.Text = .wiFiSSID
            TextBoxWiFiPassword.Text = .wiFiPassword
            TextBoxModbusPort.Text = .mbTCPPort
            ' A stored address above the limit is shown as 247; for example, 250 shows as 247.
            NumericUpDownModbusAddress.Value = Math.Min(.mbAddress, NumericUpDownModbusAddress.Maximum)
            ComboBoxModbusMode.SelectedItem = .mbMode.ToString
            TextBoxJsonHost.Text = .JsonHostNameStr
        End With
    End Sub

    ''' <summary>
    ''' Shows the last network status read: the LED is green when the Ethernet link has an address.
    ''' </summary>
    Public Sub ShowStatus()
        Dim ns = ComStatus.ComStat.netSetup
        ' A non-zero etIP means the Ethernet link has an address. It is turned into dotted text
        ' through the IPAddress constructor that takes a Long.
        LedEthernet.Color = If(ns.etIP <> 0, Color.Lime, Color.Red)
        LabelStatus.Text = If(ns.etIP <> 0, "Ethernet " & New Net.IPAddress(ns.etIP).ToString, "No Ethernet link")
    End Sub

    ''' <summary>
    ''' Puts the edited fields into the user setup, which ACMD_GUI_NVUSERSETTINGS_SET sends.
    ''' </summary>
    Public Sub TakeSettings()
        ' The edits go into the local s and are stored back by the last line. That keeps them
        ' whether the setup is a structure or a class.
        Dim s = NVUserSetup.NvUserSettings
        ' With no selection the interface keeps its earlier value; the Modbus mode below works the
        ' same way.
        If ComboBoxInterface.SelectedItem IsNot Nothing Then s.cifConnectInterface = [Enum].Parse(GetType(NVUserSetup.ConnectIFace), ComboBoxInterface.SelectedItem)
        s.useDHCP = If(CheckBoxDHCP.Checked, 1, 0)
        s.ethernetIP = TextBoxEthernetIP.Text
        s.ethernetMask = TextBoxEthernetMask.Text
        s.ethernetGateway = TextBoxEthernetGateway.Text
        s.wiFiSSID = TextBoxWiFiSSID.Text
        s.wiFiPassword = TextBoxWiFiPassword.Text
        s.mbTCPPort = TextBoxModbusPort.Text
        s.mbAddress = NumericUpDownModbusAddress.Value
        If ComboBoxModbusMode.SelectedItem IsNot Nothing Then s.mbMode = [Enum].Parse(GetType(NVUserSetup.ModbusXmitMode), ComboBoxModbusMode.SelectedItem)
        s.JsonHostNameStr = TextBoxJsonHost.Text
        NVUserSetup.NvUserSettings = s
    End Sub

    Private Sub ButtonWrite_Click(sender As Object, e As EventArgs) Handles ButtonWrite.Click
        TakeSettings()
        ' The wait and the re-read run only after the instrument acknowledges the write. The
        ' re-read then shows what the instrument holds once its network has restarted.
        If FormUploadFirmware.SendCommandWait(MESSAGES.ACMD_GUI_NVUSERSETTINGS_SET, NET_NODES.UCID_HHGUI, 10, 500) Then
            Using wait As New FormWait(APPLY_WAIT_MS, "Applying settings...")
                wait.ShowDialog(Me)
            End Using
            ButtonRead_Click(Nothing, Nothing)
        Else
            LabelStatus.Text = "No Response from Instrument"
        End If
    End Sub

    Private Sub CheckBoxJsonListen_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxJsonListen.CheckedChanged
        ' Checking the box sends ACMD_COM_JSON_LISTEN and unchecking it sends
        ' ACMD_COM_JSON_IGNORE, both to UCID_HHCOM. This includes the uncheck done in FormClosing.
        FormUploadFirmware.SendCommandWait(If(CheckBoxJsonListen.Checked, MESSAGES.ACMD_COM_JSON_LISTEN, MESSAGES.ACMD_COM_JSON_IGNORE), NET_NODES.UCID_HHCOM, 10, 500)
    End Sub
End Class
