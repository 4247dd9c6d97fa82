Public Class XfrPkt
    ''' <summary>
    ''' Replaces imgData with a new array of len + 4 bytes: the sequence number, then len as UInt16,
    ''' then the data, both numbers little endian. For example, len 100 gives 104 bytes.
    ''' </summary>
    Public Shared Sub ToMessageData(ByVal seqNumber As UInt16, ByRef imgData() As Byte, ByVal len As Integer)
        ' Create memory and writer to build message data as an array of bytes.
        ' Convert the file at the sequence number.  Add the size of the packet sequ num (uint16) and length (uint16)
        Dim data = New Byte(len + 4 - 1) {}
        ' The stream cannot grow past data's size, so imgData must hold no more than len bytes or
        ' the write fails.
        Dim datastream As New System.IO.MemoryStream(data, 0, data.Length)
        Dim bw As New System.IO.BinaryWriter(datastream)
        ' Write sequence number (in little endian)
        bw.Write(seqNumber)
        ' Write length
        bw.Write(CType(len, UInt16))
        ' Write file Data
        If len > 0 Then bw.Write(imgData)
        imgData = data
    End Sub

    ''' <summary>
    ''' Expects four leading bytes before the sequence number, so the data starts at offset 8.
    ''' </summary>
    Public Sub FromMessageData(ByVal msg() As Byte, ByRef seqNum As UInt16, ByRef dataLen As UInt16, ByRef imgData() As Byte)
        ' Create memory and reader to extract data from the message array.
        Dim datastream As New System.IO.MemoryStream(msg, 0, msg.Length)
        Dim br As New System.IO.BinaryReader(datastream)
        ' throw the four bytes at the start of an Firrmware Packet Image data
        ' This data is only used when control the bootloader, Not when communicating with the runtime software
        br.ReadBytes(4)
        seqNum = br.ReadUInt16()
        dataLen = br.ReadUInt16()
        ReDim imgData(dataLen - 1)
        ' ReadBytes returns fewer than dataLen bytes if msg ends early.
        imgData = br.ReadBytes(dataLen)
    End Sub
End Class
