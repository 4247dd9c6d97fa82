' Converts between Modbus register arrays and numbers or strings. Values that span two registers
' use the low word first: element 0 holds the low 16 bits and element 1 the high 16 bits. Strings
' pack either as two ASCII bytes per register, low byte first, or as one UTF-16 unit per register,
' each with a terminating null.
Imports System.Runtime.InteropServices
Imports Modbus.Utility

Public Module ModBusUtilities

    ''' <summary>
    ''' Both fields share offset 0, so writing UIntValue 4294967295 reads back as IntValue -1.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> _
    Structure UnionInt32
        <FieldOffset(0)> Public IntValue As Integer
        <FieldOffset(0)> Public UIntValue As UInteger
    End Structure


    ''' <summary>
    ''' GetSingle takes the high word first, so regs(1) is passed first, and regs needs at least two
    ''' elements. Likewise, {1, 2} through RegsToUint32 gives 2 * 65536 + 1 = 131073.
    ''' </summary>
    Public Function RegsToSingle(ByVal regs As UShort()) As Single
        Return ModbusUtility.GetSingle(regs(1), regs(0))
    End Function

    Public Function RegsToUint32(ByVal regs As UShort()) As UInteger
        Return ModbusUtility.GetUInt32(regs(1), regs(0))
    End Function

    Public Function RegsToint32(ByVal regs As UShort()) As Integer
        Dim u32 As UnionInt32
        u32.UIntValue = RegsToUint32(regs)
        Return u32.IntValue
    End Function

    ''' <summary>
    ''' The two little-endian bytes of each register decode as one UTF-16 character. Reading stops
    ''' after the first zero register and the nulls are trimmed, so {72, 105, 0} gives "Hi".
    ''' </summary>
    Public Function RegsToUnicodeString(ByVal regs As UShort()) As String
        Dim strLen As Integer
        Dim str As String = Nothing
        Dim b() As Byte
        strLen = regs.Length
        For cnt = 0 To strLen - 1
            Dim tmp As String
            b = BitConverter.GetBytes(regs(cnt))
            tmp = System.Text.Encoding.Unicode.GetString(b)
            str = str & tmp
            If regs(cnt) = 0 Then
                Exit For
            End If
        Next
        Return str.Trim(Chr(0))
    End Function

    ''' <summary>
    ''' Register &amp;H6948 yields "Hi", low byte first. The text is cut at the first null, and a
    ''' null in the first position gives Nothing rather than an empty string.
    ''' </summary>
    Public Function RegsToAsciiString(ByVal regs As UShort()) As String
        Dim str1 As String = Nothing
        Dim bytes() As Byte
        Dim strLen As Integer
        Dim str As String = Nothing

        strLen = regs.Length
        For cnt = 0 To strLen - 1
            Dim tmp As String
            bytes = BitConverter.GetBytes(regs(cnt))
            tmp = System.Text.Encoding.ASCII.GetString(bytes)
            str = str & tmp
        Next
        If str(0) = Chr(0) Then
            str1 = Nothing
        Else
            str1 = str
            For i = 1 To str.Length - 1
                If str(i) = Chr(0) Then
                    str1 = str.Substring(0, i)
                    Exit For
                End If
            Next
        End If
        RegsToAsciiString = str1
    End Function

    ''' <summary>
    ''' BitConverter.GetBytes is bound at run time to the argument's actual type. An Integer or a
    ''' Single therefore gives two registers, low word first, which is the layout RegsToUint32 and
    ''' RegsToSingle read.
    ''' </summary>
    Public Function ToRegs(ByVal val As Object) As UShort()
        Dim bytes() As Byte
        Dim regList = New List(Of UShort)

        bytes = BitConverter.GetBytes(val)
        For cnt = 0 To bytes.Length - 1 Step 2
            regList.Add(BitConverter.ToUInt16(bytes, cnt))
        Next
        Return regList.ToArray
    End Function

    ''' <summary>
    ''' A null is appended, plus a second one when needed to make the length even. "ABC" gives
    ''' &amp;H4241 and &amp;H43, and "AB" gives &amp;H4241 and 0.
    ''' </summary>
    Public Function ToRegs(ByVal str As String) As UShort()
        Dim regList = New List(Of UShort)
        Dim strBytes() As Byte

        str = str + vbNullChar
        If str.Length Mod 2 = 1 Then
            str = str + vbNullChar
        End If
        strBytes = Text.Encoding.ASCII.GetBytes(str)
        For index = 0 To strBytes.Length - 1 Step 2
            regList.Add(BitConverter.ToUInt16(strBytes, index))
        Next
        Return regList.ToArray
    End Function

    ''' <summary>
    ''' Unlike ToRegs, each character gets a register of its own, the null included: "AB" gives 65, 66,
    ''' 0.
    ''' </summary>
    Public Function UnicodeToRegs(ByVal str As String) As UShort()
        Dim regList = New List(Of UShort)
        Dim strBytes() As Byte

        str = str + vbNullChar
        strBytes = Text.Encoding.Unicode.GetBytes(str)
        For index = 0 To strBytes.Length - 1 Step 2
            regList.Add(BitConverter.ToUInt16(strBytes, index))
        Next
        Return regList.ToArray
    End Function

    ''' <summary>
    ''' Zeroes the caller's array in place from the first zero byte onward, so bytes after a
    ''' terminator never reach the result.
    ''' </summary>
    Public Function BytesToString(ByVal bytes As Byte()) As String
        Dim index As Integer
        index = 0
        Do While index < bytes.Length - 1 AndAlso bytes(index) <> 0
            index = index + 1
        Loop
        Do While index < bytes.Length
            bytes(index) = 0
            index = index + 1
        Loop
        Return Text.Encoding.ASCII.GetString(bytes).Trim(Chr(0))
    End Function
End Module
