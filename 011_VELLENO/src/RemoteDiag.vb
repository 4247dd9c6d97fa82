Imports System.Net.Sockets
Imports ClassLibrary

''' <summary>
''' Remote diagnostic session: registers the instrument's serial number with the remote server
''' (RemoteCommon) and exchanges text with it. The server may also set the calibration dates.
''' Its address comes from My.Settings.RemoteServerName.
''' </summary>
Public Class RemoteDiag
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sent in ASCII as the MT_RegisterSN payload, both on connect and whenever the server asks
    ''' with MT_RequestSN.
    ''' </summary>
    Private serialNum As String
    Private client As TcpClient
    ''' <summary>
    ''' Received bytes not yet forming a whole message. TimerReceive_Tick appends to it and removes
    ''' each message it handles.
    ''' </summary>
    Private rxBuffer As New List(Of Byte)

    Friend WithEvents LabelStatus As New Label
    Friend WithEvents TextBoxLog As New TextBox
    Friend WithEvents TextBoxSend As New TextBox
    Friend WithEvents ButtonSend As New Button
    Friend WithEvents ButtonClose As New Button
    ''' <summary>
    ''' Polls the socket every 100 ms. It is enabled only after registration is sent and disabled by
    ''' Disconnected.
    ''' </summary>
    Friend WithEvents TimerReceive As New Timer

    Public Sub New(ByVal serial As String)
        serialNum = serial
        Text = "Remote Diagnostic - " & serial
        ClientSize = New Size(460, 340)
        StartPosition = FormStartPosition.CenterParent
        LabelStatus.SetBounds(12, 10, 436, 20)
        TextBoxLog.Multiline = True
        TextBoxLog.ReadOnly = True
        TextBoxLog.ScrollBars = ScrollBars.Vertical
        TextBoxLog.SetBounds(12, 36, 436, 220)
        TextBoxSend.SetBounds(12, 266, 346, 22)
        ButtonSend.Text = "Send"
        ButtonSend.SetBounds(368, 264, 80, 26)
        ButtonClose.Text = "Close"
        ButtonClose.SetBounds(368, 302, 80, 28)
        AcceptButton = ButtonSend
        Controls.AddRange(New Control() {LabelStatus, TextBoxLog, TextBoxSend, ButtonSend, ButtonClose})
        TimerReceive.Interval = 100
    End Sub

    Private Sub RemoteDiag_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' ServerName is set before connecting, and the status texts below read it too.
        RemoteCommon.ServerName = My.Settings.RemoteServerName
        client = RemoteCommon.ConnectRemoteServer(RemoteCommon.VELLENOPort)
        ' On a failed connect the timer is never started and Send is disabled, so the form only
        ' shows the status.
        If client.Connected Then
            LabelStatus.Text = "Connected to " & RemoteCommon.ServerName
            ' Receiving starts only if the registration write succeeded; a failed write has
            ' already run Disconnected.
            If Send(RemoteCommon.MessageTypes.MT_RegisterSN, System.Text.Encoding.ASCII.GetBytes(serialNum)) Then TimerReceive.Enabled = True
        Else
            LabelStatus.Text = "Could not connect to " & RemoteCommon.ServerName
            ButtonSend.Enabled = False
        End If
    End Sub

    Private Sub ButtonSend_Click(sender As Object, e As EventArgs) Handles ButtonSend.Click
        If client Is Nothing OrElse Not client.Connected Then Exit Sub
        ' Text goes out as UTF-8. The log line is written only after a successful send, prefixed
        ' with "> " to tell it from received lines.
        If Not Send(RemoteCommon.MessageTypes.MT_Data, System.Text.Encoding.UTF8.GetBytes(TextBoxSend.Text)) Then Exit Sub
        TextBoxLog.AppendText("> " & TextBoxSend.Text & vbCrLf)
        TextBoxSend.Clear()
    End Sub

    ''' <summary>
    ''' Collects the stream and handles each whole message: a 4-byte length, the type byte, the
    ''' payload.
    ''' </summary>
    Private Sub TimerReceive_Tick(sender As Object, e As EventArgs) Handles TimerReceive.Tick
        Try
            ' Drains everything the socket holds right now. Any read error ends the session and
            ' skips parsing for this tick.
            While client.Available > 0
                Dim buf(client.Available - 1) As Byte
                Dim n As Integer = client.GetStream.Read(buf, 0, buf.Length)
                rxBuffer.AddRange(buf.Take(n))
            End While
        Catch ex As Exception
            Disconnected()
            Exit Sub
        End Try
        While rxBuffer.Count >= 4
            ' The length is read from the first 4 bytes in the machine's byte order and counts the
            ' type byte plus payload. Example: 05 00 00 00, then a type byte and 4 payload bytes,
            ' needs 9 bytes in the buffer.
            Dim len As Integer = BitConverter.ToInt32(rxBuffer.ToArray, 0)
            ' A partly received message stays in rxBuffer for the next tick.
            If rxBuffer.Count < 4 + len Then Exit While
            Dim msg As Byte() = rxBuffer.GetRange(4, len).ToArray
            rxBuffer.RemoveRange(0, 4 + len)
            ' A zero-length message is removed but not handled. Otherwise the first byte is the
            ' type and the rest is the payload.
            If len > 0 Then HandleMessage(msg(0), msg.Skip(1).ToArray)
        End While
    End Sub

    Private Sub HandleMessage(ByVal type As RemoteCommon.MessageTypes, ByVal payload As Byte())
        Select Case type
            Case RemoteCommon.MessageTypes.MT_Data
                TextBoxLog.AppendText(System.Text.Encoding.UTF8.GetString(payload) & vbCrLf)
            Case RemoteCommon.MessageTypes.MT_RequestSN
                Send(RemoteCommon.MessageTypes.MT_RegisterSN, System.Text.Encoding.ASCII.GetBytes(serialNum))
            Case RemoteCommon.MessageTypes.MT_CAL_DATE_SET_REQ
                ' Two RTCC values: calibration date, then due date.
                Dim br As New IO.BinaryReader(New IO.MemoryStream(payload))
                ' Both dates are read before the instrument is asked, so calDate and calDue hold
                ' the new values when ACMD_GUI_CAL_DATES_SET is sent.
                calDate = RtccToDateTime(NVUserSetup.ReadRtccMain(br), True)
                calDue = RtccToDateTime(NVUserSetup.ReadRtccMain(br), True)
                If FormUploadFirmware.SendCommandWait(MESSAGES.ACMD_GUI_CAL_DATES_SET, NET_NODES.UCID_HHGUI, 10, 220) Then
                    TextBoxLog.AppendText("Calibration dates set: " & calDate.ToShortDateString & " - " & calDue.ToShortDateString & vbCrLf)
                Else
                    TextBoxLog.AppendText("Calibration dates not set: no response from instrument" & vbCrLf)
                End If
            Case RemoteCommon.MessageTypes.MT_Close_ALL
                ' The server closing all sessions ends this one the same way a socket error does.
                Disconnected()
        End Select
    End Sub

    ''' <summary>
    ''' A failed write ends the session as a failed read does.
    ''' </summary>
    Private Function Send(ByVal type As RemoteCommon.MessageTypes, ByVal payload As Byte()) As Boolean
        ' Any exception from the write ends the session and reports False to the caller.
        Try
            RemoteCommon.SendTcpMsg(client, type, payload)
            Return True
        Catch ex As Exception
            Disconnected()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' May run more than once, for example after a failed send and again on closing. Each run only
    ''' disables, sets the status and closes the client.
    ''' </summary>
    Private Sub Disconnected()
        TimerReceive.Enabled = False
        ButtonSend.Enabled = False
        LabelStatus.Text = "Disconnected"
        If client IsNot Nothing Then client.Close()
    End Sub

    Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonClose.Click
        Close()
    End Sub

    Private Sub RemoteDiag_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The server is told with an empty MT_Close_ALL before the socket is closed. If that write
        ' fails, Send has already called Disconnected.
        If client IsNot Nothing AndAlso client.Connected Then Send(RemoteCommon.MessageTypes.MT_Close_ALL, Nothing)
        Disconnected()
    End Sub
End Class
