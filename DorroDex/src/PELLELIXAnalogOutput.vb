Option Explicit On 

''' <summary>
''' Represents a family of devices that contain an PELLELIX 12-bit analog
''' output module that has been outfitted with a Dallas Semiconductor 
''' 1-wire front-end. By implementing this configuration, Embedded Data
''' Systems is able to put a 1-Wire front end on a wide variety of
''' output devices that would not otherwise be accessible to the 1-Wire bus.
''' In this fashion, you only have to implement the interface once in
''' your software in order to communicate to a wide variety of analog output devices.
''' </summary>
''' <remarks>
''' The PELLELIX analog outputs incorproate a DS2406 Addressable Switch which sits on the 1-Wire
''' bus and provides a 1-Wire gateway to the 12-bit analog subsystem. The DS2406 is also used 
''' to provide each device with unique identification, and storage for calibration information
''' and other usage information. 
''' <br>
''' Unique device identification and calibration information is stored in the OTP memory of
''' the DS2406.  This information can include, among other things: 
''' <ul>
''' <li> Device ID - Used to determine the type of device</li>
''' <li> PollTime - Desired Polltime</li>
''' <li> LabelName - Label name of the device Ex.: "Z2TEN"</li>
''' <li> Units Label - Units label Ex.: "Volts" </li>
''' <li> Calibration Table - Provides enough data to allow the application to 
''' convert from the raw binary units returned by the analog subsystem to engineering
''' units.</li>
''' </ul>
''' All of this data is written to the DS2406's OTP memory during the manufacturing process
''' of the device. 
''' <br>
''' General usage is as follows: 
''' <br>
''' To set the analog output: The DS2406 is addressed and then setup to manipulated the PIO_A pin. Data is then
''' written to the DAC (digital-to-analog power) using PIO_A.  The value sent to the analog 
''' output is a 16 bit signed (2's complement) value.
''' <br>
''' To read the analog output: The DS2406 is addressed and then setup to manipulate the PIO_A channel 
''' in order to read information from the ADC (analog-to-digital converter). The value received from 
''' the analog output is a 16 bit signed (2's complement) value.  
''' <br>
''' The bus master can use the calibration information contained in the OTP to 
''' convert the 12-bit analog reading to a calibrated engineering unit.
''' </remarks>
''' 
Public Class PELLELIXAnalogOutput
    Public PrimaryDS2406 As DS2406   ' This is the primary onboard DS2406 that will do all of the control.
    Private pollTime As Integer             ' Desired Polltime
    Private labelName As String             ' Label name of the device 
    Private unitsLabel As String            ' Units label
    Private reservedLabel As String         ' Reserved label
    Private engrScale As Decimal        ' Engineering Scale
    Private engrOffset As Decimal       ' Engineering Offset 
    Private lastEngineeringValue As Double  ' The last engineering value read from this device
    ''' <summary>
    ''' Raw page strings from the most recent initialization. They are replaced whenever
    ''' initializeAnalogOutput runs again, including from createDocumentation.
    ''' </summary>
    Private ds2406MemoryPages As ArrayList
    ''' <summary>
    ''' While this is False, log discards everything, so normal reads and writes build no text.
    ''' Only createDocumentation turns it on.
    ''' </summary>
    Private creatingDocumentation As Boolean = False

    ''' <summary>
    ''' Reads and parses the device memory over the bus before returning, so a failed read or
    ''' malformed configuration surfaces as an exception from the constructor.
    ''' </summary>
    Public Sub New(ByVal primaryDS2406 As DS2406)
        Me.PrimaryDS2406 = primaryDS2406
        initializeAnalogOutput()
    End Sub

    ''' <summary>
    ''' Flattens memory pages 0-3 into one buffer so configuration fields can be addressed by
    ''' absolute byte offset (page * 32 + byte). createDocumentation reruns this, which
    ''' refreshes every parsed field.
    ''' </summary>
    Private Sub initializeAnalogOutput()
        log("Initializing the AnalogOutput Device.")
        log("This process reads the identification and scaling information from the controlling DS2406.")
        log("Start by reading all 4 memory pages from the onboard DS2406.")
        ' The VB bound is the last index, so this holds 129 characters. Only 0-127 are filled
        ' and 128 stays Chr(0), so a field scan that finds no terminator ends with
        ' IndexOutOfRangeException at index 129.
        Dim rawConfigData(128) As Char ' rawConfigData coming from the onboard DS2406
        Dim tempString() As Char
        ' Cleared first so the getLog below returns only the traffic of this read.
        PrimaryDS2406.BusMaster.clearLog()

        Dim rawMemoryPages As ArrayList
        ' The loop below expects at least four entries, each decoding to at least 32
        ' characters. Fewer raise an exception.
        rawMemoryPages = PrimaryDS2406.ReadMemoryPages(0, 4)
        log(PrimaryDS2406.BusMaster.getLog())
        ds2406MemoryPages = rawMemoryPages
        Dim cntr1 As Integer
        cntr1 = 0
        Do
            log("Contents of memory page #" & cntr1 + 1 & ": " & rawMemoryPages(cntr1))
            tempString = OWInterface.PELLELIX_OWInterface.Hex2CharArray(rawMemoryPages(cntr1))
            Dim cntr2 As Integer
            cntr2 = 0
            Do
                ' Each decoded character is treated as one memory byte. Example: page index 2,
                ' byte 5 lands at 2 * 32 + 5 = 69.
                rawConfigData((cntr1 * 32) + cntr2) = tempString(cntr2)
                cntr2 = cntr2 + 1
            Loop Until cntr2 > 31
            cntr1 = cntr1 + 1
        Loop Until cntr1 > 3
        parseConfigurationData(rawConfigData)
    End Sub

    ''' <summary>
    ''' Read the current Analog output value.  Depending on the particular
    ''' implementation and device type, this may be returned in  volts, amps, Hz or something else.
    ''' </summary>
    ''' <returns>Returns the current output value in engineering units.</returns>
    ''' 
    Public Function readValue() As Decimal
        log("Read the current analog value...")
        log("The " & labelName & " device also supports the ability to read the active output levels. " & _
        "This allows " & _
        "for closed-loop monitoring. By reading the output level, you can verify that the output " & _
        "device was able to drive its load to the intended level. This demonstrates how to read the " & _
        "current analog value from the device.")
        log("")
        log("To read the value of the analog output on the " & labelName & " , 6 data bytes need to be written out the PIO_A pin ")
        log("on the DS2406.  The six bytes are constant: 0xFB, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF.")
        log("To write this data out of the DS2406 PIO_A pin, configure the DS2406 for Toggle Read/Writing, Write Initially, " & _
        "CRC Every 8 Bytes, Channel A Access Only, No Interleave")
        log("This is accomplished by transmitting the bytes 0xF5, 0xA6, 0xFF, 0xFF, 0xFF to the DS2406 immediately " & _
        "prior to the bytes you want to write to the PIO_A pin.")
        ' Cleared after the explanatory log lines so getLog returns only this exchange.
        PrimaryDS2406.BusMaster.clearLog()
        ' The lock is held from addressing through the channel access, so no other bus user
        ' can interleave traffic between device selection and the transfer.
        PrimaryDS2406.BusMaster.OW_GetLock()
        Dim responseData As String
        Try
            PrimaryDS2406.BusMaster.OW_AddressDevice(PrimaryDS2406.ROMId)
            Dim DS2406Data(3) As Byte
            DS2406Data(0) = &HFB
            DS2406Data(1) = &HFF
            DS2406Data(2) = &HFF
            DS2406Data(3) = &HFF
            ' Same call as in setValue except the second argument, which is True here to match the
            ' toggle read/write mode the log describes.
            responseData = PrimaryDS2406.ChannelAccess(DS2406Data, True, False, DS2406.CRC_EVERY_8_BYTES, DS2406.CHANNEL_A_ONLY, True, False)
        Finally
            PrimaryDS2406.BusMaster.OW_ReleaseLock()
        End Try
        log("Putting this all together, results in the following bus master communications:")
        log(PrimaryDS2406.BusMaster.getLog())

        Dim responseChars() As Char
        responseChars = OWInterface.PELLELIX_OWInterface.Hex2CharArray(responseData)
        ' The data is arranged little-endian, you need to reverse the order of the bytes
        log("")
        log("Now parse the value out of the returned data...")
        log("The MSB is located at byte 12, and the LSB is located at byte 10.")
        ' The log counts bytes from 1, so indexes 11 and 9 are the 12th and 10th bytes. The
        ' LSB text must be two hex digits for it to occupy the low byte.
        log("Hex analog value: 0x" & OWInterface.Hex2(AscW(responseChars(11))) & OWInterface.Hex2(AscW(responseChars(9))))
        ' Example: 0x12 at index 11 and 0x34 at index 9 give "&h1234" = 4660.
        Dim analogValue As Integer = Convert.ToInt32(CDec("&h" & OWInterface.Hex2(AscW(responseChars(11))) & OWInterface.Hex2(AscW(responseChars(9)))))
        log("Decimal analog value: " & analogValue)
        log("Now convert from analog units to engineering units using the following formuala:")
        log("(EngineeringScale / 32767) * AnalogValue + EngineeringOffset")
        log("(" & engrScale & " / 32767) * " & analogValue & " + " & engrOffset)
        ' Example: scale 10, offset 0 and raw 16384 give 10 / 32767 * 16384 + 0, about 5.0002.
        Dim engineeringValue As Decimal = (engrScale / 32767) * analogValue + engrOffset
        lastEngineeringValue = Convert.ToDouble(engineeringValue)
        log("Engineering Value: " & engineeringValue & " " & unitsLabel)
        Return engineeringValue
    End Function

    Public Sub setValue(ByVal newEngineeringValue As Decimal)
        log("Set output level to " & newEngineeringValue & " " & unitsLabel)
        log("Calculating new analog level using the following formula:")
        log("analogValue = (EngineeringValue - Engineering Offset) / (Engineering Scale / 32767)")
        log("analogValue = (" & newEngineeringValue & " - " & engrOffset & ") / (" & engrScale & " / 32767)")
        ' The inverse of readValue. Example: with scale 32767 and offset 0 the divisor is 1, so a
        ' target of 1000.5 gives 1000.5. Convert.ToInt32 rounds halves to even, so 1000 is sent.
        ' A stored scale of zero makes this division throw DivideByZeroException.
        Dim analogValue As Integer = Convert.ToInt32((newEngineeringValue - engrOffset) / (engrScale / 32767))
        log("Analog Value = " & analogValue)
        log("To change the value of the analog output on the " & labelName & " , 9 data bytes need to be written out the PIO_A pin ")
        log("on the DS2406.  The first four bytes are constant: 0x05, 0xFF, 0xFF, 0xFF.")
        log("The next 3 bytes are as follows:")
        Dim DS2406Data(6) As Byte
        DS2406Data(0) = &H5
        DS2406Data(1) = &HFF
        DS2406Data(2) = &HFF
        DS2406Data(3) = &HFF
        ' Indexes 4-6 are overwritten below. CByte accepts only 0-255, so under VB's default
        ' overflow checking analogValue must lie in 0-65535; a negative or larger value throws
        ' OverflowException there, before any bus traffic.
        DS2406Data(4) = &H0
        DS2406Data(5) = &H0
        DS2406Data(6) = &H0
        ' Byte 4 = LSB of Analog Value
        DS2406Data(4) = CByte(analogValue And &HFF)
        ' Byte 5 = MSB of Analog Value
        DS2406Data(5) = CByte(analogValue >> 8)
        ' Byte 6 = Data Error Correction. This is LSB EXCLUSIVE_OR MSB
        DS2406Data(6) = DS2406Data(4) Xor DS2406Data(5)
        ' The log numbers bytes from 1, so array indexes 4-6 appear as bytes 5-7. Example:
        ' analogValue 0x1234 gives 0x34, 0x12 and check byte 0x34 Xor 0x12 = 0x26.
        log("Byte 5: The LSB of the analog value calculated above.  0x" & OWInterface.Hex2(DS2406Data(4)) & " for this example.")
        log("Byte 6: The MSB of the analog value calculated above.  0x" & OWInterface.Hex2(DS2406Data(5)) & " for this example.")
        log("Byte 7: An error check byte calculated by (LSB XOR MSB). 0x" & OWInterface.Hex2(DS2406Data(6)) & " for this example.")
        log("The last two bytes are constant, 0xFF, 0xFF.  These are used to generate the 1-Wire time slots neccessary " & _
         "to read back CRC of the communications.")
        log("To write this data out of the DS2406 PIO_A pin, configure the DS2406 for Write Only, Write Initially, " & _
          "CRC Every 8 Bytes, Channel A Access Only, No Interleave")
        log("This is accomplished by transmitting the bytes 0xF5, 0x86, 0xFF, 0xFF, 0xFF to the DS2406 immediately " & _
        "prior to the bytes you want to write to the PIO_A pin.")
        ' Cleared after the explanatory log lines so getLog returns only the bus traffic of
        ' this write.
        PrimaryDS2406.BusMaster.clearLog()
        ' Held across addressing, the transfer and the reset that follows.
        PrimaryDS2406.BusMaster.OW_GetLock()
        Try
            PrimaryDS2406.BusMaster.OW_AddressDevice(PrimaryDS2406.ROMId)
            Dim responseData As String
            ' Second argument False selects the write-only mode described in the log; readValue
            ' passes True.
            responseData = PrimaryDS2406.ChannelAccess(DS2406Data, False, False, DS2406.CRC_EVERY_8_BYTES, DS2406.CHANNEL_A_ONLY, True, False)
            ' The reset closes the channel access before the lock is released, so the next bus
            ' user starts after a reset.
            PrimaryDS2406.BusMaster.OW_ResetBus()
        Finally
            PrimaryDS2406.BusMaster.OW_ReleaseLock()
        End Try
        log("Putting this all together results in the following bus master communications:")
        log(PrimaryDS2406.BusMaster.getLog())
    End Sub

    ''' <summary>
    ''' Layout from byte 72 of the flattened buffer: a two-byte poll time, then five text fields
    ''' in fixed order (label, units, reserved, scale, offset). Each text field ends at the
    ''' first character with bit 7 set. That character's low seven bits are the field's last
    ''' character, so every field holds at least one character. Example: "Volts" is stored as V,
    ''' o, l, t, then 0xF3.
    ''' </summary>
    Private Sub parseConfigurationData(ByVal rawConfigData() As Char)
        log("Now Parse the configuration data read from the DS2406.")
        Dim cntr As Integer
        Dim cntr2 As Integer
        Dim tempHex As String
        Dim tempChar As String
        cntr = 0
        tempHex = ""
        tempChar = ""
        ' Big-endian: byte 72 is the high byte. Example: 0x03, 0xE8 give "&h03E8" = 1000 mS.
        tempHex = OWInterface.Hex2(AscW(rawConfigData(72))) & OWInterface.Hex2(AscW(rawConfigData(73)))
        pollTime = Convert.ToInt32(CDec("&h" & tempHex))
        log("Poll Time: " & pollTime & " mS ... Parsed from bytes 72-73... (" & tempHex & ")")
        cntr = 0
        cntr2 = cntr
        tempHex = ""
        tempChar = ""
        ' cntr is relative to byte 74 and carries across all five fields. Each field starts
        ' one past the previous terminator.
        While (AscW(rawConfigData(74 + cntr)) And &H80) = 0
            tempChar = tempChar & rawConfigData(74 + cntr)
            tempHex = tempHex & OWInterface.Hex2(AscW(rawConfigData(74 + cntr)))
            cntr = cntr + 1
        End While
        tempChar = tempChar + Chr(AscW(rawConfigData(74 + cntr)) And &H7F)
        tempHex = tempHex & OWInterface.Hex2(AscW(rawConfigData(74 + cntr)) And &H7F)
        labelName = tempChar
        ' cntr2 marks the field's first byte for the log only.
        log("Label Name: " & labelName & " ... Parsed from bytes " & 74 + cntr2 & "-" & 74 + cntr & " (" & tempHex & ")")
        tempChar = ""
        tempHex = ""
        cntr = cntr + 1
        cntr2 = cntr
        While (AscW(rawConfigData(74 + cntr)) And &H80) = 0
            tempChar = tempChar & rawConfigData(74 + cntr)
            tempHex = tempHex & OWInterface.Hex2(AscW(rawConfigData(74 + cntr)))
            cntr = cntr + 1
        End While
        tempChar = tempChar + Chr(AscW(rawConfigData(74 + cntr)) And &H7F)
        tempHex = tempHex & OWInterface.Hex2(AscW(rawConfigData(74 + cntr)) And &H7F)
        unitsLabel = tempChar
        log("Units Label: " & unitsLabel & " ... Parsed from bytes " & 74 + cntr2 & "-" & 74 + cntr & " (" & tempHex & ")")
        tempChar = ""
        tempHex = ""
        cntr = cntr + 1
        cntr2 = cntr
        While (AscW(rawConfigData(74 + cntr)) And &H80) = 0
            tempChar = tempChar & rawConfigData(74 + cntr)
            tempHex = tempHex & OWInterface.Hex2(AscW(rawConfigData(74 + cntr)))
            cntr = cntr + 1
        End While
        tempChar = tempChar + Chr(AscW(rawConfigData(74 + cntr)) And &H7F)
        tempHex = tempHex & OWInterface.Hex2(AscW(rawConfigData(74 + cntr)) And &H7F)
        reservedLabel = tempChar
        log("Reserved Label: " & reservedLabel & " ... Parsed from bytes " & 74 + cntr2 & "-" & 74 + cntr & " (" & tempHex & ")")
        tempChar = ""
        tempHex = ""
        cntr = cntr + 1
        cntr2 = cntr
        While (AscW(rawConfigData(74 + cntr)) And &H80) = 0
            tempChar = tempChar & rawConfigData(74 + cntr)
            tempHex = tempHex & OWInterface.Hex2(AscW(rawConfigData(74 + cntr)))
            cntr = cntr + 1
        End While
        tempChar = tempChar + Chr(AscW(rawConfigData(74 + cntr)) And &H7F)
        tempHex = tempHex & OWInterface.Hex2(AscW(rawConfigData(74 + cntr)) And &H7F)
        ' Scale and offset are stored as text and converted with CDec, which follows the
        ' current culture's number format. Non-numeric text throws InvalidCastException.
        engrScale = CDec(tempChar)
        log("Engineering Scale: " & engrScale & " ... Parsed from bytes " & 74 + cntr2 & "-" & 74 + cntr & " (" & tempHex & ")")
        tempChar = ""
        tempHex = ""
        cntr = cntr + 1
        cntr2 = cntr
        While (AscW(rawConfigData(74 + cntr)) And &H80) = 0
            tempChar = tempChar & rawConfigData(74 + cntr)
            tempHex = tempHex & OWInterface.Hex2(AscW(rawConfigData(74 + cntr)))
            cntr = cntr + 1
        End While
        tempChar = tempChar + Chr(AscW(rawConfigData(74 + cntr)) And &H7F)
        tempHex = tempHex & OWInterface.Hex2(AscW(rawConfigData(74 + cntr)) And &H7F)
        engrOffset = CDec(tempChar)
        log("Engineering Offset: " & engrOffset & " ... Parsed from bytes " & 74 + cntr2 & "-" & 74 + cntr & " (" & tempHex & ")")
    End Sub

    ''' <summary>
    ''' Returns the 4 character PELLELIX device type string of the target device. This string
    ''' may be used as a key to a lookup table to determine specifics of this device 
    ''' type.
    ''' </summary>
    ''' 
    ''' <param name="testDS2406">
    ''' 	DS2406 device used to return the device type.  This
    ''' is also the DS2406 that provides all of the analog output control. 
    ''' </param>
    ''' <returns>String representing the PELLELIX Analog Output device type.</returns>
    ''' 
    Public Shared Function getPELLELIXAnalogOutputDeviceType(ByVal testDS2406 As DS2406) As String
        ' Reads only page 1, so a DS2406 can be classified without building an instance.
        ' Characters 1-4 of that page (bytes 33-36 of the flattened layout) must equal "AOUT";
        ' otherwise an empty string is returned. The page must decode to at least five
        ' characters.
        Dim memoryPages As ArrayList
        memoryPages = testDS2406.ReadMemoryPages(1, 1)
        Dim temp As String
        temp = memoryPages(0)
        Dim temp1() As Char
        temp1 = OWInterface.PELLELIX_OWInterface.Hex2CharArray(temp)
        Dim type As String
        If (New String(temp1, 1, 4).CompareTo("AOUT") = 0) Then
            type = New String(temp1, 1, 4)
        Else
            type = ""
        End If
        Return type
    End Function

    ''' <summary>
    ''' Builds an HTML fragment, with lines joined by &lt;br&gt;, by running the real operations
    ''' with logging on. This drives the device: initialization rereads memory and every parsed
    ''' field.
    ''' </summary>
    Public Function createDocumentation() As String
        ' docs is cleared only here, so each call returns a fresh document.
        docs = ""
        creatingDocumentation = True
        log("The " & labelName & " is a member of the PELLELIX Analog Ouput family of devices.")
        log("This analog output class represents a family of devices that contain an " & _
        "PELLELIX 12-bit analog output module that has been outfitted with a Dallas Semiconductor " & _
        "1-wire front-end. By implementing this configuration, DorroDex is able " & _
        "to put a 1-Wire front end on a wide variety of output devices that would not otherwise " & _
        "be accessible to the 1-Wire bus. In this fashion, you only have to implement the interface " & _
        "once in your software in order to communicate to a wide variety of analog output devices.")
        log("The PELLELIX analog outputs incorporate a DS2406 Addressable Switch which sits on " & _
        "the 1-Wire bus and provides a 1-Wire gateway to the 12-bit analog subsystem. The " & _
        "DS2406 is also used to provide each device with unique identification, and storage " & _
        "of calibration information and other usage information.")
        log("Unique device identification and calibration information is stored in the OTP " & _
        "memory of the DS2406. This information can include, among other things:")
        log(vbTab & "Device ID - Used to determine the type of device")
        log(vbTab & "PollTime - Desired Polltime")
        log(vbTab & "LabelName - Label name of the device Ex.: 'Z2TEN'")
        log(vbTab & "Units Label - Units label Ex.: 'Volts'")
        log(vbTab & "Calibration Table - Provides enough data to allow the application to " & _
        "convert from the raw binary units returned by the analog subsystem " & _
        "to engineering units.")
        log("All of this data is written to the DS2406's OTP memory during the manufacturing " & _
        "process of the device.")
        log("")
        log("General usage is as follows:")
        log("<b>To set the analog output:</b>")
        log("The DS2406 is addressed and then setup to manipulate the PIO_A pin. Data is then written to the " & _
        "digital-to-analog converter using PIO_A. The value sent to the analog output is a 16 " & _
        "bit signed binary value (2's compliment).")
        log("<b>To read the analog output:</b>")
        log("The DS2406 is addressed and then setup to manipulate the PIO_A channel in order to read information " & _
        "from the analog-to-digital converter. The value received from the analog output is a " & _
        "16 bit signed binary value (2's compliment)")
        log("The bus master can use the calibration information contained in the OTP to " & _
        "convert the 12-bit analog reading to a calibrated engineering unit.")
        log("")
        log("The following are annotated examples of each primary operation, performed on " & _
        "the " & labelName & " with ROMId " & PrimaryDS2406.ROMId & " when accessed via an PELLELIX 1-Wire bus master.")
        log("<B>Initializing Analog Output Device</b>")
        Try
            initializeAnalogOutput()
            log("")
            log("<B>Setting Current Ouput Level</b>")
            ' Writes 9.99 engineering units to the physical output, and the level stays there
            ' after the documentation is returned.
            setValue(9.99D)
            log("")
            log("<B>Reading Current Ouput Level</b>")
            readValue()
        Finally
            creatingDocumentation = False
        End Try
        Return docs
    End Function
    Dim docs As String
    ''' <summary>
    ''' Appends only while creatingDocumentation is True. Messages logged during construction or
    ''' normal use are dropped.
    ''' </summary>
    Private Function log(ByVal whatToLog As String)
        If creatingDocumentation Then
            docs = docs & whatToLog & "<br>" & vbCrLf
        End If
    End Function
End Class
