''' <summary>
''' A firmware image file (*.PpImg): XML holding one memory image per target processor.
''' </summary>
<Serializable()>
Public Class PpImg
    Public memories As New List(Of MemoryClass)
End Class

<Serializable()>
Public Class MemoryClass
    ''' <summary>
    ''' Target of the image. The values are the USB network node addresses, so a NodeId converts
    ''' straight to the program's node enum.
    ''' </summary>
    Public Enum NodeId As Byte
        UCID_HHGUI = 1
        UCID_HHCOM = 2
        UCID_HHPWR = 3
        UCID_EXT = 4
        UCID_MSP430 = 5
        UCID_FORMAT = 6
    End Enum

    Public node As NodeId
    Public img As Byte()
    Public srcFile As String
End Class
