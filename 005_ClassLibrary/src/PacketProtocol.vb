Namespace PacketProto
    ''' <summary>
    ''' Message framing on a TCP stream: each message is preceded by its length as a 4-byte
    ''' little-endian integer.
    ''' </summary>
    Public Class PacketProtocol
        Public Shared Function WrapMessage(ByVal message As Byte()) As Byte()
            Dim lengthPrefix As Byte() = BitConverter.GetBytes(message.Length)
            Dim ret(lengthPrefix.Length + message.Length - 1) As Byte
            lengthPrefix.CopyTo(ret, 0)
            message.CopyTo(ret, lengthPrefix.Length)
            Return ret
        End Function
    End Class
End Namespace
