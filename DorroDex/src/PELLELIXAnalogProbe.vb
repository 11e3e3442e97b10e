Option Explicit On 

''' <summary>
''' 1-Wire Analog Probe implementation class. 
''' </summary>
''' <remarks>
''' All classes that are a member of the PELLELIX analog product
''' family have common attributes and methods. These provide information
''' specific to the device and provide the ability to perform primary device 
''' operations.
''' <br>
''' The PELLELIX analog probes incorproate a DS2406 Addressable Switch and a DS18S20 
''' Temperature Measurement IC. The DS2406 is used to provide a 1-Wire gateway to both
''' the analog current measurement subsystem as well as the temperature measurement subsystem.
''' It is also used to provide each device with unique identification, calibration information
''' and other usage information.
''' <br>
''' All devices must, at a minimum, inherit from this base class and implement a minimal set of 
''' abstract methods.
''' <br>
''' Unique device identification and calibration information is stored in the OTP memory of
''' the DS2406.  This information can include, among other things: 
''' <ul>
''' <li> Device ID - Used to determine the type of device</li>
''' <li> Base Unique ID - The RomID of the 1-wire temperature sensor</li>
''' <li> LabelName - Label name of the device Ex.: "Z2TEN"</li>
''' <li> Units Label - For use by the application.</li>
''' <li> Calibration Table - Provides enough data to allow the application to 
''' convert between the raw binary units from the 1-Wire temperature sensor.</li>
''' <li> Calibration Table - Provides enough data to allow the application to 
''' convert from the raw binary units returned by the analog subsystem to engineering
''' units.</li>
''' </ul>
''' All of this data is written to the DS2406's OTP memory during the manufacturing process
''' of the device. 
''' <br>
''' General usage of the analog current subsystem is as follows: 
''' <br>The DS2406 is addressed and then setup to manipulated the PIO_A pin.  Power is then
''' applied to the current subsystem using PIO_A.  The output of the current subsystem is
''' then routed to the ADC (Analog-to-Digital Converter) using PIO_B.  The value sent to the
''' analog output is a 16 bit signed (2's complement) value.
''' <br>
''' General usage of the temperature measurement subsystem is as follows: 
''' <br>
''' The DS2406 is addressed and then setup to manipulate the UCI (Unique Chip ID) pin to 
''' provide power to the 1-Wire Temperature sensor. Data can then be read from the
''' 1-Wire Temperature sesor to get the device's temperature reading. The temperature readings
''' from the 1-Wire sensor are returned as 16 bit signed values (2's complement).
''' </remarks>
Public Class PELLELIXAnalogProbe
#Region "Properties & Constructors"
    Public PrimaryDS2406 As DS2406  ' This is the primary onboard DS2406 that will do all of the control.
    Private AssociatedDS18S20 As DS18S20 ' This is the temperature sensor
    Private calib1Engr As Decimal       ' First calibration point (Engineering value)
    Private calib1Raw As Integer        ' First calibration point (Raw value)
    Private calib2Engr As Decimal       ' Second calibration point (Engineering value)
    Private calib2Raw As Integer        ' Second calibration point (Raw value)
    Private tempCalib As Decimal        ' Temperature calibration point
    Private tempCoeff As Integer        ' Temperature Coefficient (PPM/degree Celcius)
    ''' <summary>
    ''' Set only by GetTemperature. readValue refreshes it before compensating.
    ''' </summary>
    Private lastTemperature As Double   ' The last temperature read from this device
    Private lastEngineeringValue As Double  ' The last engineering value read from this device
    ''' <summary>
    ''' Reads and parses DS2406 memory and creates the DS18S20 from the stored ROM ID before
    ''' returning. Read or parse failures surface as exceptions here.
    ''' </summary>
    Public Sub New(ByVal primaryDS2406 As DS2406)
        Me.PrimaryDS2406 = primaryDS2406
        initializeAnalogProbe()
    End Sub
#End Region

    Public Sub ReadTemperature()
        AssociatedDS18S20.ConvertTemperature()
    End Sub

    ''' <summary>
    ''' Does not update lastTemperature, so it has no effect on readValue's compensation.
    ''' </summary>
    Public Function GetLastTemperature(Optional ByVal Farenheight As Boolean = False) As Decimal
        Return AssociatedDS18S20.GetLastTemperature(Farenheight)
    End Function

    ''' <summary>
    ''' readValue calls this with the default (Celsius), so compensation compares tempCalib
    ''' against a Celsius reading.
    ''' </summary>
    Public Function GetTemperature(Optional ByVal Farenheight As Boolean = False) As Decimal
        ' Return the measured temperature
        lastTemperature = AssociatedDS18S20.GetTemperature(Farenheight)
        Return lastTemperature
    End Function

    ''' <summary>
    ''' Same flattening as the analog output: pages 0-3 go into indexes 0-127 at page * 32 +
    ''' byte.
    ''' </summary>
    Private Sub initializeAnalogProbe()
        Dim rawConfigData(128) As Char ' rawConfigData coming from the onboard DS2406

        Dim ds2406MemoryPages As ArrayList
        ds2406MemoryPages = PrimaryDS2406.ReadMemoryPages(0, 4)
        Dim cntr1 As Integer
        cntr1 = 0
        Dim tempString() As Char
        Do
            tempString = OWInterface.PELLELIX_OWInterface.Hex2CharArray(ds2406MemoryPages(cntr1))
            Dim cntr2 As Integer
            cntr2 = 0
            Do
                rawConfigData((cntr1 * 32) + cntr2) = tempString(cntr2)
                cntr2 = cntr2 + 1
            Loop Until cntr2 > 31
            cntr1 = cntr1 + 1
        Loop Until cntr1 > 3
        parseConfigurationData(rawConfigData)
    End Sub

    ''' <summary>
    ''' Read the current 1-Wire Analog Probe value using the associated
    ''' 1-Wire Analog probe temperature.
    ''' </summary>
    ''' <returns>Returns the the reading in engineering units.</returns>
    ''' 
    Public Function readValue() As Decimal
        Dim analogValue As Integer
        Dim engineeringValue As Decimal
        Dim DS2406Data() As Byte
        DS2406Data = New Byte() {&HFE, &HFF, &HFF, &HFF}
        Dim responseData As String

        ' Refreshes lastTemperature so the compensation below uses a current reading.
        GetTemperature()
        ' The lock spans both channel accesses and the reset between them.
        PrimaryDS2406.BusMaster.OW_GetLock()
        Try
            PrimaryDS2406.BusMaster.OW_AddressDevice(PrimaryDS2406.ROMId)
            ' This first response is overwritten below. Only the second access, made after the 100
            ' ms wait, a reset and re-addressing, supplies the reading.
            responseData = PrimaryDS2406.ChannelAccess(DS2406Data, True, False, DS2406.CRC_EVERY_8_BYTES, DS2406.CHANNEL_A_ONLY, True, False)
            System.Threading.Thread.Sleep(100)
            PrimaryDS2406.BusMaster.OW_ResetBus()
            PrimaryDS2406.BusMaster.OW_AddressDevice(PrimaryDS2406.ROMId)
            responseData = PrimaryDS2406.ChannelAccess(DS2406Data, True, False, DS2406.CRC_EVERY_8_BYTES, DS2406.CHANNEL_A_ONLY, True, False)
        Finally
            PrimaryDS2406.BusMaster.OW_ReleaseLock()
        End Try

        Dim responseChars() As Char
        ' Index 9 is passed as owHighByte and supplies the upper 8 bits of the 12-bit result;
        ' index 11 supplies the lower 4. CByte throws if either character code exceeds 255.
        responseChars = OWInterface.PELLELIX_OWInterface.Hex2CharArray(responseData)
        ' The data is arranged little-endian, you need to reverse the order of the bytes
        analogValue = parseAnalogData(CByte(AscW(responseChars(9))), CByte(AscW(responseChars(11))))
        ' Temperature Compensation
        Dim tempAdjAnalogValue As Integer
        ' Scales by 1 + (T - tempCalib) * tempCoeff / 1000000. Example: raw 2000 at 35 °C with
        ' tempCalib 25 and tempCoeff 100 gives 2000 * 1.001 = 2002.
        tempAdjAnalogValue = CInt(analogValue * (1 + (lastTemperature - Convert.ToDouble(tempCalib)) * (tempCoeff / 1000000)))
        Dim engrSlope As Decimal
        Dim engrIntercept As Decimal
        ' Straight line through the two calibration points. Example: (400, 0) and (3600, 100)
        ' give slope 100 / 3200 = 0.03125 and intercept -12.5, so 2002 maps to 50.0625. Equal
        ' raw points make this throw DivideByZeroException.
        engrSlope = (calib2Engr - calib1Engr) / (calib2Raw - calib1Raw)
        engrIntercept = calib1Engr - calib1Raw * engrSlope
        engineeringValue = tempAdjAnalogValue * engrSlope + engrIntercept
        lastEngineeringValue = engineeringValue
        Return engineeringValue
    End Function

    ''' <summary>
    ''' Bytes 64-71 hold the temperature sensor's 8-byte ROM ID. From byte 79 come three groups,
    ''' each a text value ended by a character with bit 7 set, followed by two raw bytes, high
    ''' byte first. The groups are calibration point 1, calibration point 2, then the
    ''' temperature calibration with its PPM coefficient. Example: '2', 0xB5, 0x00, 0x64 give
    ''' tempCalib 25 and tempCoeff 100.
    ''' </summary>
    Private Sub parseConfigurationData(ByVal rawConfigData() As Char)
        ' Extract the temperature sensor configuration
        Dim cntr As Integer
        ' Only indexes 0-7 are filled, and parseSerialNumber reads just those eight.
        Dim serialNumberChars(16) As Char
        For cntr = 0 To 7
            serialNumberChars(cntr) = rawConfigData(64 + cntr)
        Next
        Dim temp1 As String
        temp1 = parseSerialNumber(serialNumberChars)
        AssociatedDS18S20 = New DS18S20(temp1, PrimaryDS2406.BusMaster)

        cntr = 0
        Dim tempEngrStr As String
        Dim tempRawStr As String
        tempEngrStr = ""
        tempRawStr = ""
        While (AscW(rawConfigData(79 + cntr)) And &H80) = 0
            tempEngrStr = tempEngrStr & rawConfigData(79 + cntr)
            cntr = cntr + 1
        End While
        tempEngrStr = tempEngrStr + Chr(AscW(rawConfigData(79 + cntr)) And &H7F)
        calib1Engr = CDec(tempEngrStr)
        cntr = cntr + 1
        ' The two raw bytes are read without checking bit 7, so they may hold any value.
        tempRawStr = OWInterface.Hex2(AscW(rawConfigData(79 + cntr)))
        cntr = cntr + 1
        tempRawStr = tempRawStr & OWInterface.Hex2(AscW(rawConfigData(79 + cntr)))
        cntr = cntr + 1
        calib1Raw = CInt("&h" & tempRawStr)

        tempEngrStr = ""
        While (AscW(rawConfigData(79 + cntr)) And &H80) = 0
            tempEngrStr = tempEngrStr & rawConfigData(79 + cntr)
            cntr = cntr + 1
        End While
        tempEngrStr = tempEngrStr + Chr(AscW(rawConfigData(79 + cntr)) And &H7F)
        calib2Engr = CDec(tempEngrStr)
        cntr = cntr + 1
        tempRawStr = OWInterface.Hex2(AscW(rawConfigData(79 + cntr)))
        cntr = cntr + 1
        tempRawStr = tempRawStr & OWInterface.Hex2(AscW(rawConfigData(79 + cntr)))
        cntr = cntr + 1
        calib2Raw = CInt("&h" & tempRawStr)

        tempEngrStr = ""
        While (AscW(rawConfigData(79 + cntr)) And &H80) = 0
            tempEngrStr = tempEngrStr & rawConfigData(79 + cntr)
            cntr = cntr + 1
        End While
        tempEngrStr = tempEngrStr + Chr(AscW(rawConfigData(79 + cntr)) And &H7F)
        tempCalib = CDec(tempEngrStr)
        cntr = cntr + 1
        tempRawStr = OWInterface.Hex2(AscW(rawConfigData(79 + cntr)))
        cntr = cntr + 1
        tempRawStr = tempRawStr & OWInterface.Hex2(AscW(rawConfigData(79 + cntr)))
        cntr = cntr + 1
        tempCoeff = CInt("&h" & tempRawStr)
    End Sub

    ''' <summary>
    ''' Concatenates the eight bytes' hex text in memory order, byte 64 first, to form the
    ''' DS18S20 ROM ID.
    ''' </summary>
    Private Function parseSerialNumber(ByVal rawSerialData() As Char) As String
        Dim cntr As Integer
        Dim tempHexOctet As String
        Dim tempHexString As String
        For cntr = 0 To 7
            tempHexOctet = OWInterface.Hex2(AscW(rawSerialData(cntr)))
            tempHexString = tempHexString & tempHexOctet
        Next
        Return tempHexString
    End Function

    ''' <summary>
    ''' Inverts both bytes, then takes bits least-significant first. Bit i of the inverted first
    ''' byte becomes result bit 11 - i, and bits 0-3 of the inverted second byte become bits
    ''' 3-0; its upper four bits are ignored. The result is 0-4095. Example: (0xFE, 0xFF) gives
    ''' 2048; (0x00, 0x00) gives 4095.
    ''' </summary>
    Private Function parseAnalogData(ByVal owHighByte As Byte, ByVal owLowByte As Byte) As Integer
        Dim cntr As Integer
        Dim data As Integer
        data = 0
        Dim ls1b As Byte
        Dim ms1b As Byte
        ls1b = Not (owLowByte)
        ms1b = Not (owHighByte)
        For cntr = 0 To 7
            data = data << 1
            ' And binds tighter than Or in VB, so only the lowest bit is ORed in.
            data = data Or ms1b And 1
            ms1b = ms1b >> 1
        Next
        For cntr = 0 To 3
            data = data << 1
            data = data Or ls1b And 1
            ls1b = ls1b >> 1
        Next
        Return data
    End Function

    ''' <summary>
    ''' Accepts the device only when characters 10-13 of page 1 equal "#M5Z", but returns
    ''' characters 1-4 as the type code. The page must decode to at least 14 characters.
    ''' </summary>
    Public Shared Function getPELLELIXAnalogProbeDeviceType(ByVal testDS2406 As DS2406) As String
        Dim memoryPages As ArrayList
        memoryPages = testDS2406.ReadMemoryPages(1, 1)
        Dim temp As String
        temp = memoryPages(0)
        Dim temp1() As Char
        temp1 = OWInterface.PELLELIX_OWInterface.Hex2CharArray(temp)
        Dim type As String
        If (New String(temp1, 10, 4).CompareTo("#M5Z") = 0) Then
            type = New String(temp1, 1, 4)
        Else
            type = ""
        End If
        Return type
    End Function

End Class
