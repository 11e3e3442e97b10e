' The DS18S20 and DS18B20 drivers against the stand-in.
Public Class TemperatureTests

    <Fact>
    Public Sub DS18S20ThroughHA7NetAndThroughConversionOnHA7E()
        Assert.Equal(21.5F, New DS18S20(DS18S20At21_5, NewHA7Net()).GetTemperature())
        Dim sensor As New DS18S20(DS18S20At21_5, NewHA7E())
        ' 21.5 C converts as 21.5 * 1.8 + 32 = 70.7 F.
        Assert.Equal(70.7D, sensor.lowLevelGetTemperature() * 1.8D + 32)
        Assert.Equal(&HFF, sensor.ReadPowerSupply())
    End Sub

    <Fact>
    Public Sub DS18B20At12And9Bits()
        Dim sensor As New DS18B20(DS18B20At23_0625, NewHA7E())
        Assert.Equal(23.0625F, sensor.GetTemperature(False, 12))
        ' At 9 bits the sixteenths are dropped, so 23.0625 reads as 23.0.
        Assert.Equal(23.0F, sensor.GetTemperature(False, 9))
        Assert.Equal(-10.5F, New DS18B20(DS18B20BelowZero, NewHA7Net()).GetTemperature(False, 9))
    End Sub
End Class
