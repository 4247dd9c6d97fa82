' Decodes a fixed-layout binary status message into a ComStatusStruct that is kept at module
' level. FromMessageData wraps the bytes in a BinaryReader and skips a four-byte header. It then
' reads the four readings and passes the same reader to ReadButtonToggles and ReadNetSetup, so
' each consumes its block in turn. It finishes with the pressure fields, both MAC addresses and a
' check byte. Read order is the wire layout, so the sequence of reads must not change. Parsed
' values land in the shared _ComStatus that ComStat exposes.
Imports System.IO
Imports System.Windows.Forms
Imports ClassLibrary

Module ComStatus
    Private Const MAC_ADDR_ARY_LEN = 6
    Private Const WIFI_SSID_LEN = 34
    Private Const WIFI_PASSWORD_LEN = 34
    ''' <summary>
    ''' The last trailing byte read by FromMessageData; a message is accepted only when this is 237.
    ''' </summary>
    Private _CheckByte As Byte

    Public Structure NetSetup
        Public etIP As UInt32 ' Ethernet local IP address
        Public etMask As UInt32 ' Ethernet mask
        Public etGateway As UInt32 ' Ethernet gateway
        Public wfIP As UInt32 ' WiFi local IP address
        Public wfMask As UInt32 ' WiFi mask
        Public wfGateway As UInt32 ' WiFi gateway
        Public wfSSID As String ' WiFi SSID
        Public wfPassword As String ' WiFi Password
        Public modBusPort As UInt16 'user adjustable
        Public modBusConfigPort As UInt16
        Public useDHCP As Byte ' whether to set IP manually or through DHCP
    End Structure

    Public Structure ButtonToggles
        Public sampleToggle As Byte
        Public startSampling As Byte
        Public stopSampling As Byte
        Public speakerToggle As Byte
        Public printerToggle As Byte
        Public usbToggle As Byte
        Public displayUnitsToggle As Byte
        Public alarmToggle As Byte
        Public locPlus As Byte
        Public locMinus As Byte
        Public deltaCol As Byte
        Public sumCol As Byte
    End Structure

    ''' <summary>
    ''' Consumes exactly 12 bytes, one per toggle, in declaration order, and leaves the reader
    ''' positioned just after them for the next block.
    ''' </summary>
    Public Function ReadButtonToggles(br As BinaryReader) As ButtonToggles
        Dim buttonTogglesVar As ButtonToggles = Nothing

        buttonTogglesVar.sampleToggle = br.ReadByte
        buttonTogglesVar.startSampling = br.ReadByte
        buttonTogglesVar.stopSampling = br.ReadByte
        buttonTogglesVar.speakerToggle = br.ReadByte
        buttonTogglesVar.printerToggle = br.ReadByte
        buttonTogglesVar.usbToggle = br.ReadByte
        buttonTogglesVar.displayUnitsToggle = br.ReadByte
        buttonTogglesVar.alarmToggle = br.ReadByte
        buttonTogglesVar.locPlus = br.ReadByte
        buttonTogglesVar.locMinus = br.ReadByte
        buttonTogglesVar.deltaCol = br.ReadByte
        buttonTogglesVar.sumCol = br.ReadByte

        Return buttonTogglesVar
    End Function

    ''' <summary>
    ''' Consumes 97 bytes: six little-endian UInt32 addresses (24), two fixed 34-byte text fields
    ''' (68), two UInt16 ports (4) and one DHCP byte. The fixed text lengths keep later fields
    ''' aligned whatever the strings contain.
    ''' </summary>
    Public Function ReadNetSetup(br As BinaryReader) As NetSetup
        Dim netSetupVar As NetSetup = Nothing

        netSetupVar.etIP = br.ReadUInt32
        netSetupVar.etMask = br.ReadUInt32
        netSetupVar.etGateway = br.ReadUInt32

        netSetupVar.wfIP = br.ReadUInt32
        netSetupVar.wfMask = br.ReadUInt32
        netSetupVar.wfGateway = br.ReadUInt32

        netSetupVar.wfSSID = GlobalData.BytesToString(br.ReadBytes(WIFI_SSID_LEN))
        netSetupVar.wfPassword = GlobalData.BytesToString(br.ReadBytes(WIFI_PASSWORD_LEN))

        netSetupVar.modBusPort = br.ReadUInt16
        netSetupVar.modBusConfigPort = br.ReadUInt16

        netSetupVar.useDHCP = br.ReadByte
        Return netSetupVar
    End Function

    Public Structure ComStatusStruct
        Public tempDecC As UInt16 'in deciC
        Public rh As UInt16
        Public co2 As UInt16
        Public tvoc As UInt16
        Public buttonToggles As ButtonToggles
        Public netSetup As NetSetup
        Public bpOK As Byte ' whether we can trust the BP
        Public bpAbskPa As Single
        Public ethMac() As Byte ' 6 bytes, ethernet MAC address
        Public wfMac() As Byte ' 6 bytes, WiFi MAC address
    End Structure

    Private _ComStatus As ComStatusStruct
    Public Property ComStat() As ComStatusStruct
        Get
            Return _ComStatus
        End Get
        Set(ByVal value As ComStatusStruct)
            _ComStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Expects at least 139 bytes: 4 header, 8 readings, 12 toggles, 97 network, 1 flag, 4
    ''' pressure, 12 MAC and 1 check byte. A shorter message makes a read past the end throw, which
    ''' the Catch below handles.
    ''' </summary>
    Public Function FromMessageData(ByVal msg() As Byte) As ComStatusStruct

        Dim ms As New MemoryStream(msg, 0, msg.Length)
        Dim br As New BinaryReader(ms)
        Try
            ' Skips the header; its contents are not used.
            br.ReadBytes(4)

            ' Writes straight into the module field, so fields read before an error stay updated
            ' there even when Nothing is returned.
            With _ComStatus
                .tempDecC = br.ReadUInt16
                .rh = br.ReadUInt16
                .co2 = br.ReadUInt16
                .tvoc = br.ReadUInt16
                .buttonToggles = ReadButtonToggles(br)
                .netSetup = ReadNetSetup(br)
                .bpOK = br.ReadByte
                .bpAbskPa = br.ReadSingle
                ' A fresh six-byte array is allocated on each call, so a structure returned
                ' earlier keeps its own MAC bytes.
                ReDim .ethMac(MAC_ADDR_ARY_LEN - 1)
                For i As Integer = 0 To MAC_ADDR_ARY_LEN - 1
                    .ethMac(i) = br.ReadByte
                Next
                ReDim .wfMac(MAC_ADDR_ARY_LEN - 1)
                For i As Integer = 0 To MAC_ADDR_ARY_LEN - 1
                    .wfMac(i) = br.ReadByte
                Next
            End With

            _CheckByte = br.ReadByte
            ' A misaligned layout shows up here, because any byte other than 237 in this position
            ' rejects the whole message.
            If _CheckByte <> 237 Then Throw New ArgumentException("Invalid CheckByte in NVUserSetup")

        Catch ex As Exception
            ' Any failure, including a too-short message, shows the exception text to the user and
            ' returns a default structure instead of throwing.
            MessageBox.Show(String.Format("{0}", ex))

            Return Nothing
        End Try

        Return _ComStatus
    End Function

End Module
