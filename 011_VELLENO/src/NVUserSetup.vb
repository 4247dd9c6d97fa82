' Holds the instrument's user setup as one module-level structure and converts it to and from the
' byte layout exchanged with the device. FromMessageData parses a received reply into
' _NVUserSetup. NvUserSettings lets other code read or replace that structure. ToMessage
' serializes it back into a trimmed byte array. Each nested record (alarm limits, sleep timers,
' clock stamps, report room definitions) has a Read/Write pair that must consume and emit the same
' bytes, including explicit pad bytes that keep multi-byte fields on 4-byte boundaries. The first
' 16-bit word of the payload chooses between the older layout and the rev-265 layout, which has a
' 16-byte header instead of 4 bytes and a wider JSON host field.
Imports System.IO
Imports ClassLibrary

Module NVUserSetup
   ''' <summary>
   ''' Every per-channel array is ReDim'd to this size, and exactly this many elements are read or
   ''' written, so changing it shifts the offset of every later field in the message.
   ''' </summary>
   Private Const MAX_CHANNELS = 6
   ''' <summary>
   ''' These widths are the fixed on-wire byte counts of text fields: the reader consumes, and
   ''' WriteStr emits, exactly this many bytes per field whatever the string length, so each must
   ''' match the other side of the exchange.
   ''' </summary>
   Private Const UA_PASSWORD_LEN As Integer = 16
   Private Const IP_ADDR_LEN As Integer = 17
   Private Const WIFI_SSID_LEN As Integer = 34
   Private Const WIFI_PASSWORD_LEN As Integer = 34
   Private Const IP_PORT_LEN As Integer = 7
   ''' <summary>
   ''' FromMessageData reads the time zone with a literal 6 while ToMessage uses this constant, so
   ''' the two must stay equal or reading and writing fall out of step.
   ''' </summary>
   Private Const LOCAL_TIME_ZONE_LEN As Integer = 6
   Private Const JSON_HOSTSHORTNAME_LEN As Integer = 31
   ''' <summary>
   ''' Used only when structRev is 265 or more; older layouts keep the host name in JSON_PAGE_LEN
   ''' bytes, making that block 65 - 31 = 34 bytes narrower.
   ''' </summary>
   Private Const JSON_HOSTNAME_LEN As Integer = 65
   Private Const JSON_PAGE_LEN As Integer = 31
   Private Const JSON_TOKEN_LEN As Integer = 38     'Mystery Error Was 31
   Private Const CSI_CNT As Integer = 6


   ''' <summary>
   ''' Receives the byte that follows the last field in FromMessageData; anything other than
   ''' &amp;HED makes the parse fail, which catches a reply whose length or layout does not match
   ''' this reader.
   ''' </summary>
   Private _CheckByte As Byte

   ''' <summary>
   ''' Enum values travel on the wire as 32-bit integers equal to their position (MDY = 0 through
   ''' YMD_ISO8601 = 3), so reordering or inserting members changes what the device receives, here
   ''' and in the enums below.
   ''' </summary>
   Enum DateFormat As Integer
      MDY
      DMY
      YMD
      YMD_ISO8601
   End Enum

   ' rev 3.1	07/25/19	Remove SampleVolSCFM from enum SampleVolUnits
   Enum SampleVolUnits As Integer
      SVU_CUBIC_FEET
      SVU_CUBIC_METERS
      SVU_LITERS
   End Enum

   Enum DisplayUnits As Integer
      DU_RAW_COUNTS
      DU_CUBIC_FEET
      DU_CUBIC_METERS
      DU_UG_PER_CUBIC_METER
      DU_LAST
   End Enum

   Enum ConnectIFace As Integer
      CIF_NONE
      CIF_ETHERNET
      CIF_WIFI
      CIF_BOTH
   End Enum

   Enum ModbusXmitMode As Integer
      MBM_RTU
      MBM_ASCII
      MBM_TCP
   End Enum

   Enum ModbusParity As Integer
      MBP_NONE
      MBP_ODD
      MBP_EVEN
   End Enum

   Enum ModbusRegSet As Integer
      MBR_PPI
      MBR_HACH
      MBR_TSI
      MBR_LIGHTHOUSE
   End Enum

   Enum ReportUnits As Integer
      RU_ENG
      RU_SI
   End Enum

   Enum RoomAirFlow As Integer
      RAF_UNIDIRECTIONAL
      RAF_NON_UNIDIRECTINAL
   End Enum

   Enum RoomStatus As Integer
      RS_AS_BUILT
      RS_AT_REST
   End Enum

   ''' <summary>
   ''' LANG_NotSet is 0, so a zero-filled structure reads as no language chosen; LANG_English is 3.
   ''' </summary>
   Enum Language As Integer
      LANG_NotSet
      LANG_ChineseSimplified
      LANG_ChineseTraditional
      LANG_English
      LANG_French
      LANG_German
      LANG_Italian
      LANG_Japanese
      LANG_Korean
      LANG_Spanish
   End Enum

   Enum NumberFormat As Integer
      NF_COMMA
      NF_PERIOD
      NF_SPACE
   End Enum

   Enum PrintOn As Integer
      PO_Alarm
      PO_Sample

   End Enum

   Enum AlarmOn As Integer
      AO_Delta
      AO_DeltaFt3
      AO_DeltaM3
      AO_DeltaUg
      AO_Sum
      AO_SumFt3
      AO_SumM3
      AO_SumPM
      AO_Last
   End Enum

   ''' <summary>
   ''' Occupies 14 bytes in the message: each enable byte is followed by a pad byte and then its
   ''' 16-bit seconds value (4 bytes times 3), and displayBrightness is followed by one final pad
   ''' byte.
   ''' </summary>
   Structure SleepTime
      Dim enableSleepBetweenSamples As Byte
      Dim sleepBetweenSamplesSec As UInt16
      Dim enableSleepWhenIdle As Byte
      Dim sleepWhenIdleSec As UInt16
      Dim enableDimWhenIdle As Byte
      Dim dimWhenIdleSec As UInt16
      Dim displayBrightness As Byte
   End Structure

   ''' <summary>
   ''' Occupies 48 bytes: three enum Int32s, areaSQM, classEng and classSi (24 bytes), two 8-byte
   ''' clock stamps (16), six selection bytes, and two pad bytes that round the total to a multiple
   ''' of four.
   ''' </summary>
   Structure ReportRoomDef
      Dim reportUnits As ReportUnits
      Dim airFlow As RoomAirFlow
      Dim status As RoomStatus
      Dim areaSQM As Single
      Dim classEng As Integer
      Dim classSi As Integer
      Dim startTime As GlobalData.RtccMain
      Dim endTime As GlobalData.RtccMain
      Dim classSizeSelected() As Byte    ' selected channels to print in class size table
   End Structure

   ''' <summary>
   ''' Occupies 12 bytes: the two flag bytes, two pad bytes, then min and max as little-endian
   ''' Int32.
   ''' </summary>
   Structure AlarmSettings
      Dim enable As Byte
      Dim showOnHome As Byte
      Dim min As Integer
      Dim max As Integer
   End Structure

   ''' <summary>
   ''' Occupies 4 x 12 + MAX_CHANNELS x 4 = 72 bytes; channels must hold MAX_CHANNELS entries before
   ''' WriteAlarms is called.
   ''' </summary>
   Structure Alarms
      Dim tempDecC As AlarmSettings
      Dim rh As AlarmSettings
      Dim co2 As AlarmSettings
      Dim tvoc As AlarmSettings
      Dim channels() As UInt32    'Alarm set point counts for channel(n)
   End Structure

   ''' <summary>
   ''' The declaration order here does not define the wire layout; FromMessageData and ToMessage do,
   ''' so a new field must be added to both at the same position. JsonSendMSecs exists only in the
   ''' older layout, and JsonSendSecs, JsonAlarmSecs and JsonCfgMask exist only in rev 265 and
   ''' later.
   ''' </summary>
   Public Structure NVUserSetupStruct
      'REV 2.65
      Dim structRev As UInt16
      Dim structLen As UInt16
      Dim sysOptions As UInt32
      Dim usrOptions As UInt16
      'These variables Bitfields (3 bits) to select one image from one of 8 images to the selected image on a channel
      Dim calCfgImgNum As Byte
      ' CalCfgImgNum if 0 or 1 selects channel to channel 0 or 2; any other value results in selecting channel 1.
      Dim calCfgImgIdx As Byte

      ''' <summary>
      ''' In the older layout the first 16-bit word of the payload is this value itself, which is
      ''' how FromMessageData distinguishes the layouts: any word below 265 is taken as a date
      ''' format.
      ''' </summary>
      Dim dateFormat As DateFormat
      Dim hour24 As Byte
      Dim speakerVolume As Byte

      Dim enableRecipes As Byte
      Dim autoAdvance As Byte
      ''' <summary>
      ''' The array fields stay Nothing until FromMessageData ReDims them; ToMessage indexes them
      ''' directly, so it needs a structure that was parsed, or built with MAX_CHANNELS entries in
      ''' each array.
      ''' </summary>
      Dim densityFactor() As Single    ' size by sensor channel
      Dim refractiveIndex() As Single  ' size by sensor channel
      Dim displayUnits As DisplayUnits
      Dim sampleVolUnits As SampleVolUnits
      Dim showDeltaCol As Byte
      Dim showSumCol As Byte
      Dim enableMassMode As Byte
      Dim channelSizeUm() As Single    ' size by sensor channel
      Dim enableChannel() As Byte      ' size by sensor channel
      Dim useDegC As Byte

      Dim usekPa As Byte
      Dim alarms As Alarms
      Dim userPasswordEnable As Byte
      Dim adminPasswordEnable As Byte
      ''' <summary>
      ''' The passwords are held as strings here but occupy UA_PASSWORD_LEN (16) fixed bytes each on
      ''' the wire.
      ''' </summary>
      Dim userPassword As String
      Dim adminPassword As String
      Dim passwordTimeoutMin As Integer
      Dim cifConnectInterface As ConnectIFace
      Dim useDHCP As Byte
      Dim ethernetIP As String
      Dim ethernetMask As String
      Dim ethernetGateway As String
      Dim wiFiIP As String
      Dim wiFiMask As String
      Dim wiFiGateway As String
      Dim wiFiSSID As String
      Dim wiFiPassword As String
      ''' <summary>
      ''' The ports are carried as text in IP_PORT_LEN (7) bytes, not as numbers.
      ''' </summary>
      Dim mbTCPPort As String
      Dim mbTCPConfigPort As String
      Dim mbAddress As Byte
      Dim mbMode As ModbusXmitMode
      Dim mbBaud As UInt32
      Dim mbParity As ModbusParity
      Dim mbRegSet As ModbusRegSet
      Dim mbRS485 As Byte
      Dim language As Language
      Dim pumpStartDelaySec As Integer
      Dim pumpStartHoldSec As Integer
      Dim storePartials As Byte
      Dim alarmAck As Byte
      Dim enableAnnotations As Byte
      Dim numberFormat As NumberFormat
      Dim alarmOn As AlarmOn
      Dim beepOnChannel As Integer
      Dim beepSensitivity As Integer
      Dim sleepOnAC As SleepTime
      Dim sleepOnBat As SleepTime
      Dim locationIdx As Integer
      Dim printAuto As Byte

      Dim printOn As PrintOn
      Dim printModel As Byte
      Dim printSerialNum As Byte
      Dim printLastCal As Byte
      Dim printData As Byte
      Dim printStat As Byte
      Dim roomFS As ReportRoomDef
      Dim roomISO As ReportRoomDef
      Dim roomGMP As ReportRoomDef
      Dim reserved As UInt32
      Dim rtccCalDate As GlobalData.RtccMain
      Dim rtccCalDue As GlobalData.RtccMain
      Dim LocalTimeZone As String

      ' REV 2.65
      Dim JsonHostNameStr As String  ' Full host name, URL/IP address + shortname 
      Dim JsonPageStr As String      ' Method to be appended at end of URL
      Dim JsonTokenStr As String     ' Access ID Token

      Dim JsonSendSecs As UInt16     ' If token is associated with a host, send peridocly every X seconds
      ''' <summary>
      ''' Set only when the older layout is parsed; after a rev-265 parse it keeps whatever value
      ''' the shared structure already held. JsonSendSecs behaves the same way in reverse.
      ''' </summary>
      Dim JsonSendMSecs As UInt32     ' Firmware manages

      Dim JsonAlarmSecs As UInt16     ' Not Used
      Dim JsonCfgMask As UInt32       ' Not Used
      Dim mainScreen As Integer
      Dim PMChToDisplay As Integer
      Dim mbLinkTimeoutSec As UInt32 ' modbus tcp link timeout
      Dim idleWatts As Single
      Dim backlightWatts As Single
      Dim pumpLaserWatts As Single
      Dim co2VocWatts As Single
      Dim BiasEstBatteryTime As Single

   End Structure

   ''' <summary>
   ''' The single shared instance: FromMessageData overwrites its fields in place as it reads, and
   ''' ToMessage serializes whatever it currently holds.
   ''' </summary>
   Private _NVUserSetup As NVUserSetupStruct

   ''' <summary>
   ''' Consumes one 12-byte alarm record, discarding the two pad bytes so min and max are read from
   ''' their aligned offsets.
   ''' </summary>
   Function ReadAlarmSettings(ByVal br As BinaryReader) As AlarmSettings
      Dim alarmSettings As AlarmSettings

      alarmSettings.enable = br.ReadByte()
      alarmSettings.showOnHome = br.ReadByte()
      br.ReadBytes(2)
      alarmSettings.min = br.ReadInt32()
      alarmSettings.max = br.ReadInt32()

      Return alarmSettings
   End Function

   Sub WriteAlarmSettings(ByVal alarmSettings As AlarmSettings, ByVal bw As BinaryWriter)
      bw.Write(alarmSettings.enable)
      bw.Write(alarmSettings.showOnHome)
      ' A 16-bit zero emits the same two pad bytes that ReadAlarmSettings skips.
      bw.Write(CType(0, UShort))
      bw.Write(alarmSettings.min)
      bw.Write(alarmSettings.max)
   End Sub

   Function ReadAlarms(ByVal br As BinaryReader) As Alarms
      Dim alarms As Alarms

      alarms.tempDecC = ReadAlarmSettings(br)
      alarms.rh = ReadAlarmSettings(br)
      alarms.co2 = ReadAlarmSettings(br)
      alarms.tvoc = ReadAlarmSettings(br)
      ' Each read creates a fresh array, so the returned Alarms never shares its channel array
      ' with an earlier structure.
      ReDim alarms.channels(0 To MAX_CHANNELS - 1)
      For indx = 0 To MAX_CHANNELS - 1
         alarms.channels(indx) = br.ReadUInt32()
      Next
      Return alarms
   End Function

   Sub WriteAlarms(ByVal alarms As Alarms, ByVal bw As BinaryWriter)
      WriteAlarmSettings(alarms.tempDecC, bw)
      WriteAlarmSettings(alarms.rh, bw)
      WriteAlarmSettings(alarms.co2, bw)
      WriteAlarmSettings(alarms.tvoc, bw)
      ' Indexes channels up to MAX_CHANNELS - 1, so an array that is Nothing or shorter throws
      ' instead of writing a partial record.
      For indx = 0 To MAX_CHANNELS - 1
         bw.Write(alarms.channels(indx))
      Next
   End Sub

   ''' <summary>
   ''' Consumes exactly the 14 bytes written by WriteSleepTime, reading and dropping the pad byte
   ''' after each single-byte field.
   ''' </summary>
   Function ReadSleepTime(ByVal br As BinaryReader) As SleepTime
      Dim sleepTime As SleepTime
      sleepTime.enableSleepBetweenSamples = br.ReadByte()
      br.ReadByte()
      sleepTime.sleepBetweenSamplesSec = br.ReadUInt16()
      sleepTime.enableSleepWhenIdle = br.ReadByte()
      br.ReadByte()
      sleepTime.sleepWhenIdleSec = br.ReadUInt16()
      sleepTime.enableDimWhenIdle = br.ReadByte()
      br.ReadByte()
      sleepTime.dimWhenIdleSec = br.ReadUInt16()
      sleepTime.displayBrightness = br.ReadByte()
      br.ReadByte()

      Return sleepTime

   End Function

   Sub WriteSleepTime(ByVal st As SleepTime, ByVal bw As BinaryWriter)
      bw.Write(st.enableSleepBetweenSamples)
      bw.Write(CType(0, Byte))
      bw.Write(st.sleepBetweenSamplesSec)
      bw.Write(st.enableSleepWhenIdle)
      bw.Write(CType(0, Byte))
      bw.Write(st.sleepWhenIdleSec)
      bw.Write(st.enableDimWhenIdle)
      bw.Write(CType(0, Byte))
      bw.Write(st.dimWhenIdleSec)
      bw.Write(st.displayBrightness)
      bw.Write(CType(0, Byte))

   End Sub

   ''' <summary>
   ''' Copies the eight clock register bytes as raw values in wire order; no BCD conversion or
   ''' validation is done.
   ''' </summary>
   Function ReadRtccMain(ByVal br As BinaryReader) As GlobalData.RtccMain
      Dim temp As GlobalData.RtccMain

      With temp
         .XReg = br.ReadByte()
         .WeekdayBcd = br.ReadByte()
         .SecondsBcd = br.ReadByte()
         .MinutesBcd = br.ReadByte()
         .HoursBcd = br.ReadByte()
         .DateBcd = br.ReadByte()
         .MonthBcd = br.ReadByte()
         .YearBcd = br.ReadByte()
      End With
      Return temp
   End Function

   Sub WriteRtccMain(ByVal rtcc As GlobalData.RtccMain, ByVal bw As BinaryWriter)
      With rtcc
         bw.Write(.XReg)
         bw.Write(.WeekdayBcd)
         bw.Write(.SecondsBcd)
         bw.Write(.MinutesBcd)
         bw.Write(.HoursBcd)
         bw.Write(.DateBcd)
         bw.Write(.MonthBcd)
         bw.Write(.YearBcd)
      End With
   End Sub

   ''' <summary>
   ''' Consumes the 48-byte room record. The enum fields are assigned straight from Int32 values
   ''' with no range check, so an unknown value from the device is kept as is.
   ''' </summary>
   Function ReadReportRoomDef(ByVal br As BinaryReader) As ReportRoomDef
      Dim tmpReportRoomDef As ReportRoomDef

      With tmpReportRoomDef
         .reportUnits = br.ReadInt32()
         .airFlow = br.ReadInt32()
         .status = br.ReadInt32()
         .areaSQM = br.ReadSingle()
         .classEng = br.ReadInt32()
         .classSi = br.ReadInt32()
         .startTime = ReadRtccMain(br)
         .endTime = ReadRtccMain(br)
         ReDim .classSizeSelected(0 To MAX_CHANNELS - 1)
         For indx = 0 To MAX_CHANNELS - 1
            .classSizeSelected(indx) = br.ReadByte()
         Next
         ' These two pad bytes follow the six selection bytes; WriteReportRoomDef emits two zero
         ' bytes at the same place.
         br.ReadBytes(2)
      End With
      Return tmpReportRoomDef
   End Function

   Sub WriteReportRoomDef(ByVal rrd As ReportRoomDef, ByVal bw As BinaryWriter)
      bw.Write(rrd.reportUnits)
      bw.Write(rrd.airFlow)
      bw.Write(rrd.status)
      bw.Write(rrd.areaSQM)
      bw.Write(rrd.classEng)
      bw.Write(rrd.classSi)
      WriteRtccMain(rrd.startTime, bw)
      WriteRtccMain(rrd.endTime, bw)
      For indx = 0 To MAX_CHANNELS - 1
         bw.Write(rrd.classSizeSelected(indx))
      Next
      bw.Write(CType(0, Byte))
      bw.Write(CType(0, Byte))
   End Sub

   ''' <summary>
   ''' Writes a string as a field of exactly len bytes: the buffer starts as len zero bytes,
   ''' GlobalData.StringToBytes fills it, and all len bytes are written, so the field width on the
   ''' wire never depends on the string length.
   ''' </summary>
   Sub WriteStr(ByVal st As String, ByVal len As Integer, ByVal bw As BinaryWriter)
      Dim bytes(0 To len - 1) As Byte
      GlobalData.StringToBytes(st, bytes)
      For indx = 0 To len - 1
         bw.Write(bytes(indx))
      Next
   End Sub

   ''' <summary>
   ''' Get returns a copy of the structure, but its array fields still reference the same arrays, so
   ''' changing an element through the copy also changes the module state; Set replaces the shared
   ''' structure that ToMessage will serialize.
   ''' </summary>
   Property NvUserSettings() As NVUserSetupStruct
      Get
         Return _NVUserSetup
      End Get
      Set(ByVal value As NVUserSetupStruct)
         _NVUserSetup = value
      End Set
   End Property

   ''' <summary>
   ''' Parses a reply field by field, in the exact order ToMessage writes them, directly into
   ''' _NVUserSetup. A message that is too short (EndOfStreamException) or has a wrong check byte is
   ''' caught, reported in a message box, and answered with Nothing, a zero-filled structure with
   ''' null arrays. In that case _NVUserSetup keeps whatever fields were read before the failure.
   ''' </summary>
   Function FromMessageData(ByVal msg() As Byte) As NVUserSetupStruct
      Dim ms = New MemoryStream(msg, 0, msg.Length)
      Dim br = New BinaryReader(ms)

      With _NVUserSetup
         Try
            ' Skip the addr, length and function code
            br.ReadBytes(4)
            ' structRev set to 0 is not equal to or greater than 265
            ' or can it be more than one byte value of 0xff.
            Dim x As UInt16 = br.ReadUInt16()
            ' Example: a first word of 2 means the older layout with dateFormat = YMD and
            ' structRev forced to 0, which later selects the older JSON block; a first word of 265
            ' or more is kept as structRev, and the full rev-265 header follows.
            If x < 265 Then
               .structRev = 0
               .structLen = 0
               .sysOptions = 0
               .usrOptions = 0
               .calCfgImgNum = 0
               .calCfgImgIdx = 0
               .dateFormat = x
               ' The following two bytes are discarded so that the older date format takes 4
               ' bytes, as it does in the new layout, keeping hour24 at the same relative offset.
               x = br.ReadUInt16() ' for alignment, this is a waste of code

            Else
               .structRev = x
               .structLen = br.ReadUInt16()
               .sysOptions = br.ReadUInt32()
               .usrOptions = br.ReadUInt16()
               .calCfgImgNum = br.ReadByte()
               .calCfgImgIdx = br.ReadByte()
               ' Read as UInt32 and stored in the enum field without a range check.
               .dateFormat = br.ReadUInt32()
            End If

            .hour24 = br.ReadByte()
            .speakerVolume = br.ReadByte()
            .enableRecipes = br.ReadByte()
            .autoAdvance = br.ReadByte()
            ReDim .densityFactor(0 To MAX_CHANNELS - 1)
            For indx = 0 To MAX_CHANNELS - 1
               .densityFactor(indx) = br.ReadSingle()
            Next
            ReDim .refractiveIndex(0 To MAX_CHANNELS - 1)
            For indx = 0 To MAX_CHANNELS - 1
               .refractiveIndex(indx) = br.ReadSingle()
            Next
            .displayUnits = br.ReadInt32()
            .sampleVolUnits = br.ReadInt32()
            .showDeltaCol = br.ReadByte()
            .showSumCol = br.ReadByte()
            .enableMassMode = br.ReadByte()
            ' This pad byte follows the three column and mass-mode flags, so channelSizeUm starts
            ' on a 4-byte boundary.
            br.ReadByte()
            ReDim .channelSizeUm(0 To MAX_CHANNELS - 1)
            For indx = 0 To MAX_CHANNELS - 1
               .channelSizeUm(indx) = br.ReadSingle()
            Next
            ReDim .enableChannel(0 To MAX_CHANNELS - 1)
            For indx = 0 To MAX_CHANNELS - 1
               .enableChannel(indx) = br.ReadByte()
            Next
            .useDegC = br.ReadByte()
            .usekPa = br.ReadByte()
            .alarms = ReadAlarms(br)
            .userPasswordEnable = br.ReadByte()
            .adminPasswordEnable = br.ReadByte()
            .userPassword = GlobalData.BytesToString(br.ReadBytes(UA_PASSWORD_LEN))            ' max len 16
            .adminPassword = GlobalData.BytesToString(br.ReadBytes(UA_PASSWORD_LEN))           ' max len 16
            ' These two pad bytes follow the two enable flags and the 32 bytes of password text
            ' (34 bytes in all), so passwordTimeoutMin starts aligned.
            br.ReadBytes(2)
            .passwordTimeoutMin = br.ReadInt32()
            .cifConnectInterface = br.ReadInt32()
            .useDHCP = br.ReadByte()
            .ethernetIP = GlobalData.BytesToString(br.ReadBytes(IP_ADDR_LEN))                 ' max len 17
            .ethernetMask = GlobalData.BytesToString(br.ReadBytes(IP_ADDR_LEN))               ' max len 17
            .ethernetGateway = GlobalData.BytesToString(br.ReadBytes(IP_ADDR_LEN))            ' max len 17
            .wiFiIP = GlobalData.BytesToString(br.ReadBytes(IP_ADDR_LEN))                     ' max len 17
            .wiFiMask = GlobalData.BytesToString(br.ReadBytes(IP_ADDR_LEN))                   ' max len 17
            .wiFiGateway = GlobalData.BytesToString(br.ReadBytes(IP_ADDR_LEN))                ' max len 17
            .wiFiSSID = GlobalData.BytesToString(br.ReadBytes(WIFI_SSID_LEN))                 ' max length 33
            .wiFiPassword = GlobalData.BytesToString(br.ReadBytes(WIFI_PASSWORD_LEN))         ' max length 33
            .mbTCPPort = GlobalData.BytesToString(br.ReadBytes(IP_PORT_LEN))                  ' max len 6
            .mbTCPConfigPort = GlobalData.BytesToString(br.ReadBytes(IP_PORT_LEN))            ' max len 6
            .mbAddress = br.ReadByte()
            ' useDHCP through mbAddress take 1 + 102 + 68 + 14 + 1 = 186 bytes; these two pad
            ' bytes make 188, a multiple of four, so mbMode starts aligned.
            br.ReadBytes(2)
            .mbMode = br.ReadInt32()
            .mbBaud = br.ReadUInt32()
            .mbParity = br.ReadInt32()
            .mbRegSet = br.ReadInt32()
            .mbRS485 = br.ReadByte()
            ' These three pad bytes follow mbRS485 to reach the next 4-byte boundary.
            br.ReadBytes(3)

            ' note: no start least time - it is optional printed as a comment
            .language = br.ReadInt32()
            .pumpStartDelaySec = br.ReadInt32()
            .pumpStartHoldSec = br.ReadInt32()
            .storePartials = br.ReadByte()
            .alarmAck = br.ReadByte()
            .enableAnnotations = br.ReadByte()
            br.ReadBytes(1)
            .numberFormat = br.ReadInt32()
            .alarmOn = br.ReadInt32()
            .beepOnChannel = br.ReadInt32()
            .beepSensitivity = br.ReadInt32()
            .sleepOnAC = ReadSleepTime(br)
            .sleepOnBat = ReadSleepTime(br)
            .locationIdx = br.ReadInt32()
            .printAuto = br.ReadByte()
            br.ReadBytes(3)
            .printOn = br.ReadInt32()
            .printModel = br.ReadByte()
            .printSerialNum = br.ReadByte()
            .printLastCal = br.ReadByte()
            .printData = br.ReadByte()
            .printStat = br.ReadByte()
            br.ReadBytes(3)
            .roomFS = ReadReportRoomDef(br)
            .roomISO = ReadReportRoomDef(br)
            .roomGMP = ReadReportRoomDef(br)
            .reserved = br.ReadUInt32()
            .rtccCalDate = ReadRtccMain(br)
            .rtccCalDue = ReadRtccMain(br)
            ' The literal 6 must stay equal to LOCAL_TIME_ZONE_LEN, which ToMessage uses for the
            ' same field.
            .LocalTimeZone = GlobalData.BytesToString(br.ReadBytes(6))
            ' An older-layout message always has structRev 0 here, set by the branch above, so it
            ' always takes the Else path.
            If .structRev >= 265 Then  'REV 2.65
               .JsonHostNameStr = GlobalData.BytesToString(br.ReadBytes(JSON_HOSTNAME_LEN))
               .JsonPageStr = GlobalData.BytesToString(br.ReadBytes(JSON_PAGE_LEN))
               .JsonTokenStr = GlobalData.BytesToString(br.ReadBytes(JSON_TOKEN_LEN))
               .JsonSendSecs = br.ReadUInt16()
               .JsonAlarmSecs = br.ReadUInt16()
               .JsonCfgMask = br.ReadUInt32()
            Else
               ' The older JSON block is 31 + 31 + 38 + 2 + 4 = 106 bytes, against 65 + 31 + 38 +
               ' 2 + 2 + 4 = 142 bytes for rev 265, so every later field shifts by 36 bytes
               ' between the layouts.
               .JsonHostNameStr = GlobalData.BytesToString(br.ReadBytes(JSON_PAGE_LEN))
               .JsonPageStr = GlobalData.BytesToString(br.ReadBytes(JSON_PAGE_LEN))
               .JsonTokenStr = GlobalData.BytesToString(br.ReadBytes(JSON_TOKEN_LEN))
               br.ReadBytes(2)                  ' Two Optional Pad Bytes
               .JsonSendMSecs = br.ReadUInt32()
               .JsonAlarmSecs = 0
               .JsonCfgMask = 0
            End If
            .mainScreen = br.ReadInt32()
            .PMChToDisplay = br.ReadInt32()    ' particulate sensor channel to display
            .mbLinkTimeoutSec = br.ReadUInt32()
            .idleWatts = br.ReadSingle()
            .backlightWatts = br.ReadSingle()
            .pumpLaserWatts = br.ReadSingle()
            .co2VocWatts = br.ReadSingle()
            .BiasEstBatteryTime = br.ReadSingle()
            ' The check byte comes after BiasEstBatteryTime; a reply cut short before this point
            ' throws EndOfStreamException and goes to the same handler.
            _CheckByte = br.ReadByte()
            If _CheckByte <> &HED Then
               Throw New ArgumentException("Invalid CheckByte in NVUserSetup")
            End If
         Catch ex As Exception
            ' Shows the full exception text, including the stack trace, to the user.
            MessageBox.Show($"{ex}")
            Return Nothing
         End Try

      End With
      ' Returns a copy of the shared structure; its arrays are the same instances that
      ' _NVUserSetup holds.
      Return _NVUserSetup
   End Function

   ' Convert from description to a command message
   ' The resulting command will be the message length so be wary of data
   '   that includes nulls before the actual end of the message.
   Function ToMessage(ByRef msgData() As Byte) As Boolean
      ' Builds the payload in a 1025-byte buffer. A MemoryStream over a fixed array cannot grow,
      ' so a layout longer than that throws NotSupportedException. The leading addr, length and
      ' function bytes, and the check byte that FromMessageData consumes, are not written here.
      ReDim msgData(0 To 1024)
      Dim ms = New MemoryStream(msgData, 0, msgData.Length)
      Dim bw = New BinaryWriter(ms)
      Dim chk(0 To 0) As Byte

      With _NVUserSetup
         ' The 12-byte header is written only for rev 265 and later, so output for the older
         ' layout begins directly with dateFormat.
         If .structRev >= 265 Then  'Rev2.65 Start
            bw.Write(.structRev)
            bw.Write(.structLen)
            bw.Write(.sysOptions)
            bw.Write(.usrOptions)
            bw.Write(.calCfgImgNum)
            bw.Write(.calCfgImgIdx)
         End If
         ' The enum is written as 4 bytes, which matches both the older 2-byte value plus 2
         ' skipped bytes and the rev-265 UInt32.
         bw.Write(.dateFormat)
         bw.Write(.hour24)
         bw.Write(.speakerVolume)
         bw.Write(.enableRecipes)
         bw.Write(.autoAdvance)
         For indx = 0 To MAX_CHANNELS - 1
            bw.Write(_NVUserSetup.densityFactor(indx))
         Next
         For indx = 0 To MAX_CHANNELS - 1
            bw.Write(_NVUserSetup.refractiveIndex(indx))
         Next
         bw.Write(.displayUnits)
         bw.Write(.sampleVolUnits)
         bw.Write(.showDeltaCol)
         bw.Write(.showSumCol)
         bw.Write(.enableMassMode)
         bw.Write(CType(0, Byte))
         For indx = 0 To MAX_CHANNELS - 1
            bw.Write(.channelSizeUm(indx))
         Next
         ' Writes every byte of the array, which is MAX_CHANNELS bytes only if the array was
         ' ReDim'd to that size, as FromMessageData does.
         bw.Write(.enableChannel)
         bw.Write(.useDegC)
         bw.Write(.usekPa)
         WriteAlarms(.alarms, bw)
         bw.Write(.userPasswordEnable)
         bw.Write(.adminPasswordEnable)
         WriteStr(.userPassword, UA_PASSWORD_LEN, bw)
         WriteStr(.adminPassword, UA_PASSWORD_LEN, bw)
         bw.Write(CType(0, Byte))
         bw.Write(CType(0, Byte))
         bw.Write(.passwordTimeoutMin)
         bw.Write(.cifConnectInterface)
         bw.Write(.useDHCP)
         WriteStr(.ethernetIP, IP_ADDR_LEN, bw)
         WriteStr(.ethernetMask, IP_ADDR_LEN, bw)
         WriteStr(.ethernetGateway, IP_ADDR_LEN, bw)
         WriteStr(.wiFiIP, IP_ADDR_LEN, bw)
         WriteStr(.wiFiMask, IP_ADDR_LEN, bw)
         WriteStr(.wiFiGateway, IP_ADDR_LEN, bw)
         WriteStr(.wiFiSSID, WIFI_SSID_LEN, bw)
         WriteStr(.wiFiPassword, WIFI_PASSWORD_LEN, bw)
         WriteStr(.mbTCPPort, IP_PORT_LEN, bw)
         WriteStr(.mbTCPConfigPort, IP_PORT_LEN, bw)
         bw.Write(.mbAddress)
         ' A 16-bit zero supplies the two pad bytes that FromMessageData skips after mbAddress.
         bw.Write(CType(0, UInt16))
         bw.Write(.mbMode)
         bw.Write(.mbBaud)
         bw.Write(.mbParity)
         bw.Write(.mbRegSet)
         bw.Write(.mbRS485)
         bw.Write(CType(0, Byte))
         bw.Write(CType(0, Byte))
         bw.Write(CType(0, Byte))
         bw.Write(.language)
         bw.Write(.pumpStartDelaySec)
         bw.Write(.pumpStartHoldSec)
         bw.Write(.storePartials)
         bw.Write(.alarmAck)
         bw.Write(.enableAnnotations)
         bw.Write(CType(0, Byte))
         bw.Write(.numberFormat)
         bw.Write(.alarmOn)
         bw.Write(.beepOnChannel)
         bw.Write(.beepSensitivity)
         WriteSleepTime(.sleepOnAC, bw)
         WriteSleepTime(.sleepOnBat, bw)
         bw.Write(.locationIdx)
         bw.Write(.printAuto)
         bw.Write(CType(0, Byte))
         bw.Write(CType(0, Byte))
         bw.Write(CType(0, Byte))
         bw.Write(.printOn)
         bw.Write(.printModel)
         bw.Write(.printSerialNum)
         bw.Write(.printLastCal)
         bw.Write(.printData)
         bw.Write(.printStat)
         bw.Write(CType(0, Byte))
         bw.Write(CType(0, Byte))
         bw.Write(CType(0, Byte))
         WriteReportRoomDef(.roomFS, bw)
         WriteReportRoomDef(.roomISO, bw)
         WriteReportRoomDef(.roomGMP, bw)
         bw.Write(.reserved)
         WriteRtccMain(.rtccCalDate, bw)
         WriteRtccMain(.rtccCalDue, bw)
         WriteStr(.LocalTimeZone, LOCAL_TIME_ZONE_LEN, bw)
         If .structRev >= 265 Then
            ' REV 2.65
            WriteStr(.JsonHostNameStr, JSON_HOSTNAME_LEN, bw)
            WriteStr(.JsonPageStr, JSON_PAGE_LEN, bw)
            WriteStr(.JsonTokenStr, JSON_TOKEN_LEN, bw)
            bw.Write(.JsonSendSecs)
            bw.Write(.JsonAlarmSecs)
            bw.Write(.JsonCfgMask)
         Else
            ' The older layout stores the host name in JSON_PAGE_LEN (31) bytes, matching the Else
            ' branch of FromMessageData.
            WriteStr(.JsonHostNameStr, JSON_PAGE_LEN, bw)
            WriteStr(.JsonPageStr, JSON_PAGE_LEN, bw)
            WriteStr(.JsonTokenStr, JSON_TOKEN_LEN, bw)
            bw.Write(CType(0, Byte))   ' Two Optional Pad Bytes
            bw.Write(CType(0, Byte))
            bw.Write(.JsonSendMSecs)
         End If ' end REV 2.65
         bw.Write(.mainScreen)
         bw.Write(.PMChToDisplay)
         bw.Write(.mbLinkTimeoutSec)
         bw.Write(.idleWatts)
         bw.Write(.backlightWatts)
         bw.Write(.pumpLaserWatts)
         bw.Write(.co2VocWatts)
         bw.Write(.BiasEstBatteryTime)

         ' prepare to send only the data needed
         ReDim Preserve msgData(0 To CInt(bw.BaseStream.Position - 1))

      End With
      ' msgData has already been cut to bw.BaseStream.Position bytes; for example, a position of
      ' 400 gives indices 0 to 399, so the caller receives exactly the bytes written. The function
      ' returns True on every path that completes, and failures surface only as exceptions.
      Return True
   End Function

End Module
