' Rules that need no device.
Public Class RuleTests

    <Fact>
    Public Sub DS18S20DecodesAReadingBelowZeroWithItsHalfDegreeBitSet()
        ' LSB &HEB, MSB &HFF (-21 half degrees, TEMP_READ -11), COUNT_REMAIN 4, COUNT_PER_C 16.
        Assert.Equal(-10.5D, New DS18S20.ScratchPad("EBFF4B46FFFF0410FF").calcTemperature())
    End Sub

    <Fact>
    Public Sub DS2406CRC16OfAKnownSequence()
        Dim data() As Byte = Text.Encoding.ASCII.GetBytes("123456789")
        ' &HBB3D is the well-known CRC-16 check value for the ASCII digits 1 to 9.
        Assert.Equal(&HBB3D, New DS2406("", Nothing).CRC16(data))
    End Sub

    <Fact>
    Public Sub ParseMulticastResponseTakesAReplyApartAndRefusesAnotherCommand()
        ' The reply is 84 bytes long. Command, port and SSL port are high byte first, so &H1F90
        ' gives 8080 and &H01BB gives 443. The serial number starts at offset 8 and the name at
        ' offset 20.
        Dim reply(83) As Byte
        Text.Encoding.ASCII.GetBytes("HA").CopyTo(reply, 0)
        reply(2) = &H80 : reply(3) = &H1 : reply(4) = &H1F : reply(5) = &H90 : reply(6) = &H1 : reply(7) = &HBB
        Text.Encoding.ASCII.GetBytes("00112233").CopyTo(reply, 8)
        Text.Encoding.ASCII.GetBytes("Boiler room").CopyTo(reply, 20)
        Dim info As HA7Net.DiscoveryResponse = HA7Net.ParseMulticastResponse(reply)
        Assert.Equal(&H8001, info.Command)
        Assert.Equal(8080, info.Port)
        Assert.Equal(443, info.SSLPort)
        Assert.Equal("00112233", info.SerialNumber)
        Assert.Equal("Boiler room", info.DeviceName)

        ' Any command other than &H8001 makes the parser return Nothing.
        reply(2) = &H0
        Assert.Null(HA7Net.ParseMulticastResponse(reply))
    End Sub
End Class
