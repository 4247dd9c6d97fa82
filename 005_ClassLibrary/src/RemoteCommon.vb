' Holds shared connection settings and helpers for a remote TCP server. ConnectRemoteServer opens
' a client to ServerName on a given port, and SendTcpMsg prefixes a message-type byte to a payload
' and writes the framed bytes to that client's stream.
Imports System.Net.Sockets
Public Class RemoteCommon
    Public Enum MessageTypes As Integer
        MT_RegisterSN = 0
        MT_RequestSN = 1
        MT_Data = 2
        MT_Close_ALL = 3
        MT_CAL_DATE_SET_REQ = 4
        MT_PPS_AUTH_REQ = 5

    End Enum
    ''' <summary>
    ''' Host of the remote server; the program sets it from its settings before connecting.
    ''' </summary>
    Public Shared ServerName As String = "remote.example"
    Public Const VELLENOPort As Integer = 51500
    Public Const PPDPort As Integer = 51501
    Public Const PPSPort As Integer = 51502
    Public Const ConnectTimeoutSeconds As Integer = 5
    Public Const KeepAliveMS As Integer = 4000

    Public Shared Function ConnectRemoteServer(ByVal port As Integer) As TcpClient
        Dim client As New TcpClient
        ' Blocks for up to ConnectTimeoutSeconds (5 s); the wait's result is not checked, so the
        ' caller sees the connection state through the returned client.
        client.BeginConnect(ServerName, port, Nothing, Nothing).AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(ConnectTimeoutSeconds))
        Return client
    End Function
    Public Shared Sub SendTcpMsg(ByVal client As TcpClient, ByVal cmd As MessageTypes, ByVal Msg As Byte())
        Dim bts As Byte()
        If Not Msg Is Nothing Then
            ' ReDim with Msg.Length makes Msg.Length+1 elements: byte 0 holds the type and the
            ' payload starts at index 1, e.g. a 3-byte Msg gives 4 bytes.
            ReDim bts(Msg.Length)
            bts(0) = CByte(cmd)
            Msg.CopyTo(bts, 1)
        Else
            ReDim bts(0)
            bts(0) = CByte(cmd)
        End If
        ' What gets written is the output of WrapMessage, not the raw type-plus-payload array.
        bts = PacketProto.PacketProtocol.WrapMessage(bts)
        client.GetStream.Write(bts, 0, bts.Length)
    End Sub
End Class
