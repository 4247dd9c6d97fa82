Public Class XfrReq
    ''' <summary>
    ''' These values go on the wire, so the members must keep their order: writeMem is 0 and readMem
    ''' is 1.
    ''' </summary>
    Public Enum Direction As Byte
        ' !< Write to memory
        ' !< Read from memory
        writeMem
        readMem
    End Enum

    ''' <summary>
    ''' Shifted left one bit above the direction in the first byte, so an encrypted read gives (1
    ''' &lt;&lt; 1) + 1 = 3.
    ''' </summary>
    Public Enum Encryption As Byte
        ' !< raw data
        ' !< encrypted data
        rawData
        Encryped
    End Enum

    ''' <summary>
    ''' Sent as one byte, from IntProg at 0 through ExtData2 at 3.
    ''' </summary>
    Public Enum TargetMem As Byte
        ' !< Internal Program Memory
        ' !< Internal Data Memory
        ' !< external Data Flash
        ' !< external Boot loader
        IntProg
        IntData
        ExtData1
        ExtData2
    End Enum

    Private _dir As Direction
    Private _enc As Encryption
    Private _StratAddr As UInt32
    Private _NumBytes As UInt32
    Private _targMem As TargetMem
    Private _serNum As ClassLibrary.GlobalData.serNum

    Public Sub New(ByVal dir As Direction, ByVal enc As Encryption, ByVal StartAdr As UInt32, ByVal NumBytes As UInt32, ByVal TargMem As TargetMem, ByVal SerialNumber As String)
        _dir = dir
        _enc = enc
        _StratAddr = StartAdr
        _NumBytes = NumBytes
        _targMem = TargMem
        ClassLibrary.GlobalData.SerNumString2SerNumStruct(SerialNumber, _serNum)
    End Sub

    Public Function ToMessageData(ByRef msgData() As Byte) As Byte()
        ' create a temp storage to build the message into
        ReDim msgData(256)
        ' find our data stream
        Dim dataStream As New System.IO.MemoryStream(msgData, 0, msgData.Length)
        ' create a writer to put info into byte array
        Dim binaryWriter As New System.IO.BinaryWriter(dataStream)
        ' First byte is the read/write flag and encryption flag
        ' the upper 7 bits are the encryption flag (0 = raw data, 1 = encrypted data)
        ' LSB is the Read/write flag (0 = write, 1 = read)
        binaryWriter.Write(CByte((_enc << 1) + _dir))
        ' The serial number fields follow the flag byte in this fixed order, ahead of the address.
        binaryWriter.Write(_serNum.DbDevTyp)
        binaryWriter.Write(_serNum.MfgYear)
        binaryWriter.Write(_serNum.MfgMonth)
        binaryWriter.Write(_serNum.MfgDay)
        binaryWriter.Write(_serNum.MfgLot)
        binaryWriter.Write(_serNum.MfgUnit)
        ' The start address and byte count are four bytes each, little endian.
        binaryWriter.Write(_StratAddr)
        binaryWriter.Write(_NumBytes)
        binaryWriter.Write(CByte(_targMem))

        ' trim the array to the correct size
        ReDim Preserve msgData(CInt(binaryWriter.BaseStream.Position - 1))

        ' The returned array is the same one left in msgData, trimmed from the 257-byte buffer to
        ' the bytes written.
        Return msgData
    End Function
End Class
