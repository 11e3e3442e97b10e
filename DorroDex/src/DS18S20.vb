' Reads temperature from a 1-Wire sensor through the bus master: a convert command starts a
' measurement, a fixed wait covers its maximum conversion time, and a scratchpad read brings back
' nine bytes as hex text that ScratchPad turns into degrees Celsius. GetTemperature hands
' lowLevelGetTemperature to the bus master as a callback, so the bus master runs the
' convert-then-read sequence. Every reading is stored in LastTemperature, which GetLastTemperature
' returns in Celsius or Fahrenheit.
Imports System.Threading


Public Class DS18S20
    Inherits Dallas1WireDevice


    '#Region " DS18S20 Protocol and Timing Constants "

    Private Const PROTOCOL_CONVERT_T As String = "44"
    Private Const PROTOCOL_READ_SCRATCHPAD As String = "BE"
    Private Const PROTOCOL_WRITE_SCRATCHPAD As String = "4E"
    Private Const PROTOCOL_COPY_SCRATCHPAD As String = "48"
    Private Const PROTOCOL_RECALL_E2 As String = "B8"
    Private Const PROTOCOL_READ_POWER_SUPPLY As String = "B4"

    ' Conversion takes max of 750ms
    Private Const T_CONV As Int32 = 750

    '#End Region

    Private LastTemperature As Decimal

    Public Sub New(ByVal ROMId As String, ByVal busMaster As OWInterface.BusMasterInterface)
        MyBase.New(ROMId, busMaster)
    End Sub

#Region " Temperature Data Acquisition "

    Public Sub ConvertTemperature()
        With BusMaster
            .OW_WriteBlock(PROTOCOL_CONVERT_T, ROMId)
            ' Blocks the calling thread for the whole conversion time, so a scratchpad read issued
            ' next comes after the conversion window.
            Thread.Sleep(T_CONV)
        End With

    End Sub


    Public Class ScratchPad
        ''' <summary>
        ''' Declares ten elements (0 to 9), but parseRawBytes fills only 0 to 8, so element 9 stays
        ''' zero.
        ''' </summary>
        Public ScratchPadBytes(9) As Byte
        Public RawBytes As String

        Sub New(ByVal rawData As String)
            RawBytes = rawData
            parseRawBytes()
        End Sub

        Public Function ValidateCRC() As Boolean
            Return True
        End Function

        Protected Sub parseRawBytes()
            ' Each two-character hex pair becomes a "&Hxx" string that VB converts to a Byte, so
            ' RawBytes needs 18 hex characters. A non-hex pair throws InvalidCastException.
            ScratchPadBytes(0) = "&H" & Mid(RawBytes, 1, 2)
            ScratchPadBytes(1) = "&H" & Mid(RawBytes, 3, 2)
            ScratchPadBytes(2) = "&H" & Mid(RawBytes, 5, 2)
            ScratchPadBytes(3) = "&H" & Mid(RawBytes, 7, 2)
            ScratchPadBytes(4) = "&H" & Mid(RawBytes, 9, 2)
            ScratchPadBytes(5) = "&H" & Mid(RawBytes, 11, 2)
            ScratchPadBytes(6) = "&H" & Mid(RawBytes, 13, 2)
            ScratchPadBytes(7) = "&H" & Mid(RawBytes, 15, 2)
            ScratchPadBytes(8) = "&H" & Mid(RawBytes, 17, 2)
        End Sub

        Function calcTemperature() As Decimal
            Dim temperature As Decimal
            Dim lsb, msb, countRemain, countPerC As Byte
            lsb = ScratchPadBytes(0)
            msb = ScratchPadBytes(1)
            countRemain = ScratchPadBytes(6)
            countPerC = ScratchPadBytes(7)

            Dim y As Integer
            y = lsb
            ' A nonzero sign byte makes y the negative two's-complement magnitude. For example,
            ' lsb &HFF gives (Not 255 + 1) And &HFF = 1, so y = -1.
            If msb <> 0 Then
                y = ((Not y) + 1) And &HFF
                y = y * -1
            End If


            ' TEMP_READ (the reading with its 0.5 degree bit dropped) less 0.25, refined by the count
            ' registers. Example: lsb &H2B (y = 43, TEMP_READ 21), countRemain 4, countPerC 16
            ' gives 20.75 + 12/16 = 21.5 C. A countPerC of zero throws DivideByZeroException.
            temperature = ((y >> 1) - 0.25D) + ((CInt(countPerC) - countRemain) / CDec(countPerC))

            Return temperature
        End Function


    End Class

    Public Function ReadScratchpad() As ScratchPad
        Dim response As OWInterface.OW_Response

        With BusMaster
            ' The nine FF bytes after the command are read slots in which the device returns its
            ' nine scratchpad bytes.
            response = .OW_WriteBlock(PROTOCOL_READ_SCRATCHPAD & "FFFFFFFFFFFFFFFFFF", ROMId)

        End With

        ' Skips the first two characters, which echo the command byte, and keeps the 18 that hold
        ' the scratchpad bytes.
        ReadScratchpad = New ScratchPad(Mid(response.Data(0), 3, 18))

    End Function


    Public Sub WriteScratchpad()

    End Sub

    Public Sub CopyScratchpad()

    End Sub


    Public Function ReadPowerSupply() As Byte
        Dim response As OWInterface.OW_Response

        With BusMaster
            response = .OW_WriteBlock(PROTOCOL_READ_POWER_SUPPLY & "FF", ROMId)
        End With

        ' The reply to the single FF read slot sits in characters 3 and 4, after the echoed
        ' command.
        Return "&H" & Mid(response.Data(0).ToString, 3, 2)

    End Function

    Public Function ReadTemperatureFromScratchpad(Optional ByVal Farenheight As Boolean = False) As Decimal
        Dim sp As ScratchPad
        sp = ReadScratchpad()

        ' Reading the scratchpad also overwrites LastTemperature, so later GetLastTemperature
        ' calls return this value.
        LastTemperature = sp.calcTemperature()

        Return GetLastTemperature(Farenheight)
    End Function

    Public Function GetTemperature(Optional ByVal Farenheight As Boolean = False) As Single
        Dim callback As Dallas1WireDevice.LowLevelTemperatureCallBack


        callback = New Dallas1WireDevice.LowLevelTemperatureCallBack(AddressOf lowLevelGetTemperature)
        ' The bus master decides when to invoke the callback; its return value becomes
        ' LastTemperature.
        LastTemperature = BusMaster.HL_ReadTemperature(ROMId, callback)

        ' Narrowing Decimal to Single may round values that have more than about seven significant
        ' digits.
        Return CType(GetLastTemperature(Farenheight), Single)
    End Function

    Public Function lowLevelGetTemperature() As Decimal
        ConvertTemperature()

        Return ReadTemperatureFromScratchpad()

    End Function

    Public Function GetLastTemperature(Optional ByVal Farenheight As Boolean = False) As Decimal

        If Farenheight Then
            Return toFarenheight(LastTemperature)
        Else
            Return LastTemperature
        End If
    End Function

    Private Function toFarenheight(ByVal celcius As Decimal) As Decimal
        ' For example, 21.5 C gives 21.5 * 1.8 + 32 = 70.7 F.
        Return (celcius * 1.8D) + 32
    End Function

#End Region

End Class
