Imports System.Net
Imports System.Net.Sockets

Public Class TcpClientConnect
    ''' <summary>
    ''' Created in the constructor and set to Nothing by ClosePort; IsConnected treats Nothing as
    ''' disconnected.
    ''' </summary>
    Public tcpClient As TcpClient
    Const ConnectTimeoutMs As Integer = 2000

    ''' <summary>
    ''' The connect attempt waits at most ConnectTimeoutMs and the constructor returns either way,
    ''' so callers must check IsConnected. Text that does not parse as an IP address is passed to
    ''' BeginConnect as a host name.
    ''' </summary>
    Public Sub New(IPString As String, port As Integer)
        Dim strArray As String()
        Dim IP_By As Byte
        Dim s As String = Nothing
        Dim ipAddr As IPAddress

        ClosePort()
        ' The client exists before validation, so an invalid address leaves it unconnected and
        ' IsConnected returns False.
        tcpClient = New TcpClient

        ipAddr = New IPAddress(0)
        If Not (IPAddress.TryParse(IPString, ipAddr)) Then
            Dim result As IAsyncResult = tcpClient.BeginConnect(IPString, port, Nothing, Nothing)
            result.AsyncWaitHandle.WaitOne(ConnectTimeoutMs, False)
        Else
            ' Only four dotted parts are accepted; other text that parses as an address shows the
            ' message and never connects.
            strArray = IPString.Split(".")
            If strArray.Length <> 4 Then
                MessageBox.Show("Invalid IP Address")
                Exit Sub
            End If
            For Each val As String In strArray
                If Not Byte.TryParse(val, IP_By) Then
                    MessageBox.Show("Invalid IP Address")
                    Exit Sub
                End If
                s = s + IP_By.ToString + "."
            Next
            s = Mid(s, 1, s.Length - 1)
            If Not (IPAddress.TryParse(s, ipAddr)) Then
                MessageBox.Show("Invalid IP Address")
                Exit Sub
            End If

            Dim result As IAsyncResult = tcpClient.BeginConnect(ipAddr, port, Nothing, Nothing)
            ' The wait result is ignored; the connect may still finish after the timeout.
            result.AsyncWaitHandle.WaitOne(ConnectTimeoutMs, False)
        End If
    End Sub

    Public Function IsConnected() As Boolean
        If tcpClient Is Nothing Then
            Return (False)
        End If
        ' Connected reports the state as of the client's last operation, not a live probe.
        If Not tcpClient.Connected Then
            Return (False)
        End If
        Return (True)
    End Function

    Public Sub ClosePort()
        If tcpClient IsNot Nothing Then
            tcpClient.Close()
            ' Clearing the field makes repeat calls do nothing.
            tcpClient = Nothing
        End If
    End Sub

End Class
