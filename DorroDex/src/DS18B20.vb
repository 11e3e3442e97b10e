Imports System.Threading


''' <summary>
''' Driver for the programmable resolution temperature sensor. Readings are cached in
''' LastTemperature in Celsius and converted only when they are requested.
''' </summary>
Public Class DS18B20
    Inherits Dallas1WireDevice


    '#Region " DS18B20 Protocol and Timing Constants "

    Private Const PROTOCOL_CONVERT_T As String = "44"
    Private Const PROTOCOL_READ_SCRATCHPAD As String = "BE"
    Private Const PROTOCOL_WRITE_SCRATCHPAD As String = "4E"

    ' Conversion takes max of 750ms at 12 bits, half of that for each bit less
    Private Const T_CONV As Int32 = 750

    '#End Region

    Private LastTemperature As Decimal

    Public Sub New(ByVal ROMId As String, ByVal busMaster As OWInterface.BusMasterInterface)
        MyBase.New(ROMId, busMaster)
    End Sub

#Region " Temperature Data Acquisition "

    ''' <summary>
    ''' Sets the resolution (9 to 12 bits) in the configuration byte, keeping the alarm bytes.
    ''' </summary>
    Public Sub SetResolution(ByVal resolution As Integer)
        Dim sp As String = ReadScratchpad()
        With BusMaster
            .OW_WriteBlock(PROTOCOL_WRITE_SCRATCHPAD & Mid(sp, 5, 4) & OWInterface.Hex2(((resolution - 9) << 5) Or &H1F), ROMId)
        End With
    End Sub

    Public Sub ConvertTemperature(ByVal resolution As Integer)
        With BusMaster
            .OW_WriteBlock(PROTOCOL_CONVERT_T, ROMId)
            Thread.Sleep(T_CONV >> (12 - resolution))
        End With
    End Sub

    ''' <summary>
    ''' The nine scratchpad bytes as hex.
    ''' </summary>
    Public Function ReadScratchpad() As String
        Dim response As OWInterface.OW_Response

        With BusMaster
            response = .OW_WriteBlock(PROTOCOL_READ_SCRATCHPAD & "FFFFFFFFFFFFFFFFFF", ROMId)
        End With

        Return Mid(response.Data(0), 3, 18)
    End Function

    ' The reading is 16 bit two's complement in 1/16 degree C, LSB first.
    Public Function ReadTemperatureFromScratchpad(Optional ByVal Farenheight As Boolean = False) As Decimal
        Dim sp As String = ReadScratchpad()
        Dim raw As Integer = CInt("&H" & Mid(sp, 3, 2) & Mid(sp, 1, 2))
        If raw >= &H8000 Then raw -= &H10000

        LastTemperature = raw / 16D

        Return GetLastTemperature(Farenheight)
    End Function

    Public Function GetTemperature(Optional ByVal Farenheight As Boolean = False, Optional ByVal resolution As Integer = 12) As Single
        Dim callback As Dallas1WireDevice.LowLevelDS18B20TemperatureCallBack

        callback = New Dallas1WireDevice.LowLevelDS18B20TemperatureCallBack(AddressOf lowLevelGetTemperature)
        LastTemperature = BusMaster.HL_ReadDS18B20Temperature(ROMId, resolution, callback)

        Return CType(GetLastTemperature(Farenheight), Single)
    End Function

    Public Function lowLevelGetTemperature(ByVal resolution As Integer) As Decimal
        SetResolution(resolution)
        ConvertTemperature(resolution)

        Return ReadTemperatureFromScratchpad()
    End Function

    ''' <summary>
    ''' LastTemperature is in Celsius and is 0 until the first read.
    ''' </summary>
    Public Function GetLastTemperature(Optional ByVal Farenheight As Boolean = False) As Decimal

        If Farenheight Then
            Return toFarenheight(LastTemperature)
        Else
            Return LastTemperature
        End If
    End Function

    Private Function toFarenheight(ByVal celcius As Decimal) As Decimal
        Return (celcius * 1.8D) + 32
    End Function

#End Region

End Class
