Imports System.IO

''' <summary>
''' Holds one decoded power and clock calibration record for the whole application. Each decode
''' overwrites it in place.
''' </summary>
Module PwrCal
   Private _PwrCal As PowerCalStruct
   Private _CheckByte As Byte

   Structure PowerCalStruct
      Dim StructRev As Byte
      Dim StructLen As Byte
      Dim Flag As Byte
      Dim ICalSlope As Int16
      Dim ICalOffset As Int16
      Dim IdlMj As Int16
      Dim SmpMj As Int16
      Dim RtccCntsMin As UInt32
      Dim RtccCalDecC As Int16
      ' Rev 1.1	2020-12-05	Add RtccCalReg and change this structure to align with firmware ClassLibraryC.h struct FLASH_PWR_CAL
      ' rtccCalReg usage from firmware comments
      'Small change to the RTC crystal cap can cause a significant change to the oscillator frequency. To calibrate the RTC
      'the firmware measures the change to the RTC_OSC_HI input from driving either the RTC_OSC_LO or the
      'RTC_OSC_LO_BAR input high. The result is expressed as a change in clock counts per minute stored in the field
      'rtccCntsMin that was once part of rtccCalDecC.
      'Low Jitter Clock Generator is sourced from the main reference oscillator. After programming the LJJC to a known
      'configuration the firmware measures the change to RTC_OSC_HI allowing the XO frequency and RTC OSC
      'frequency to be calibrated.
      'rtccCalReg is a three bit field.
      'Bit 7 RW-0 Reserved.
      'Bits 6:5 RW-00 Crystal cap load capacitance.
      ' 00 6.0pf
      ' 01 12.5pf (default)
      ' 10 ~19pf
      ' 11 ~23pf
      'Bit 4 RW-0 1 = specifies deep loading of RTC_OSC_LO; 0 = shallow loading of RTC_OSC_LO_BAR.
      'Bits 3:0 RW-0000 RTC_OSC LJCG calibration value.
      'If bits <6:0> = 0 then all inputs to the LJCG are set to high impedance.If bits<0:6> are non-zero, the value will be
      'added to the crystal cap load capacitance field.
      Dim RtccCalReg As Byte
   End Structure

   Function GetCalRegValue() As Byte
      Return _PwrCal.RtccCalReg
   End Function

   Function SetCalRegValue(CalReg As Byte)
      _PwrCal.RtccCalReg = CalReg
      Return False
   End Function

   ' Rev 1.1  2021-03-10  Add check for version and display error message
   Function FromMessageData(ByVal msg() As Byte) As Boolean
      ' A message shorter than the fields its revision calls for makes the reader throw
      ' EndOfStreamException, which is not caught here.
      Dim ms = New MemoryStream(msg, 0, msg.Length)
      Dim br = New BinaryReader(ms)
      Dim rtcctotalinsec As Single = 0

      With _PwrCal
         ' Skips the four bytes that come before the structure.
         br.ReadBytes(4)
         .StructRev = br.ReadByte()
         .StructLen = br.ReadByte()
         .Flag = br.ReadByte()
         .ICalSlope = br.ReadInt16()
         .ICalOffset = br.ReadInt16()

         ' Revisions 0 and 1 end after ICalOffset, so the check byte follows directly. The clock
         ' fields and the form keep their earlier values.
         If (.StructRev > 1) Then
            .IdlMj = br.ReadInt16()
            .SmpMj = br.ReadInt16()
            .RtccCntsMin = br.ReadUInt32()
            .RtccCalDecC = br.ReadInt16()
            .RtccCalReg = br.ReadByte()

            rtcctotalinsec = CType(.RtccCntsMin / 60.0, Single)

            ' Bit 7 drives the checkbox and bits 6:0 the number. For example, 133 shows checked
            ' with 5, while 5 shows unchecked with 5. The number must lie within the control's
            ' Minimum and Maximum, or the assignment throws.
            If Not (.RtccCalReg < 128) Then
               FormClockAdjust.CheckBoxCalSub.Checked = True
               FormClockAdjust.NumericUpDownCalValue.Value = (.RtccCalReg) - 128
            Else
               FormClockAdjust.CheckBoxCalSub.Checked = False
               FormClockAdjust.NumericUpDownCalValue.Value = .RtccCalReg
            End If

         Else
            MessageBox.Show("Function not supported in firwmare version", "Contact manufacturer for upgrade")
         End If
      End With

      _CheckByte = br.ReadByte()

      Return True
   End Function

   ''' <summary>
   ''' Sends only RtccCalReg. The 257-byte buffer is trimmed to the single byte written, and the
   ''' result replaces the caller's array.
   ''' </summary>
   Function ToMessage(ByRef msgData() As Byte) As Boolean
      ReDim msgData(0 To 256)
      Dim ms = New MemoryStream(msgData, 0, msgData.Length)
      Dim bw = New BinaryWriter(ms)

      bw.Write(_PwrCal.RtccCalReg)

      ' prepare to send only the data needed
      ReDim Preserve msgData(0 To CInt(bw.BaseStream.Position - 1))

      Return True

   End Function

End Module
