' DS2423 with the PELLELIX CT1 counter, and DS2438 with the humidity probe SHTP, against the
' stand-in.
Public Class CounterAndHumidityTests

    <Fact>
    Public Sub DS2423ScratchpadCopiedToMemoryAndMemoryWithCounter()
        Dim chip As New DS2423(Counter, NewHA7Net())
        chip.WriteScratchpad(&H0, &H1, New Byte() {1, 2, 3, 4, 5}, Nothing)
        Dim scratchpad() As Byte = chip.ReadScratchpad(Nothing)
        ' Target address 0100, ending offset 4, then the data.
        Assert.Equal(New Byte() {0, 1, 4, 1, 2, 3, 4, 5}, scratchpad.Take(8).ToArray())
        chip.CopyScratchpad(scratchpad(0), scratchpad(1), scratchpad(2), Nothing)
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, chip.ReadMemory(&H0, &H1, 5, Nothing))
        ' Page 15 (address 01E0): its 32 bytes, its counter (low byte first), four zero bytes and
        ' the CRC.
        Dim page15() As Byte = chip.ReadMemoryPlusCounter(&HE0, &H1, Nothing)
        Assert.Equal(42, page15.Length)
        Assert.Equal(300, BitConverter.ToInt32(page15, 32))
        ' From offset 27 the scratchpad is read to its end.
        chip.WriteScratchpad(&HFB, &H1, New Byte() {1, 2, 3, 4, 5}, Nothing)
        Assert.Equal(New Byte() {&HFB, 1, &H1F, 1, 2, 3, 4, 5}, chip.ReadScratchpad(Nothing))
    End Sub

    <Fact>
    Public Sub CT1CounterCount()
        Dim chip As New DS2423(Counter, NewHA7Net())
        Assert.Equal("CT1", PELLELIX_CT1Counter.getPELLELIXCounterType(chip))
        Assert.Equal(300L, New PELLELIX_CT1Counter(chip).getCurrentCount(Nothing))
    End Sub

    <Fact>
    Public Sub CounterTypeTestRefusesADeviceWithoutFileRecord2()
        Assert.Equal("", PELLELIX_CT1Counter.getPELLELIXCounterType(New DS2423(HumidityProbe, NewHA7Net())))
        Assert.Throws(Of IO.IOException)(Function() New PELLELIX_CT1Counter(New DS2423(HumidityProbe, NewHA7Net())).getCurrentCount(Nothing))
    End Sub

    <Fact>
    Public Sub DS2438TemperatureAndVoltages()
        Dim chip As New DS2438(HumidityProbe, NewHA7Net())
        Assert.Equal(23.5F, chip.GetTemperature(Nothing))
        Assert.Equal(5.0F, chip.GetVoltage(DS2438.AD_SOURCE_VDD, Nothing))
        Assert.Equal(2.0F, chip.GetVoltage(DS2438.AD_SOURCE_VAD, Nothing))
        ' Only the AD bit of the configuration changes.
        Assert.Equal(&H7, chip.ReadScratchpad(0, Nothing)(0))
    End Sub

    <Fact>
    Public Sub HumidityProbeSHTP()
        Dim probe As New PELLELIX_HumidityTempProbeSHTP(New DS2438(HumidityProbe, NewHA7Net()))
        Assert.Equal(23.5F, probe.getTemperature(Nothing))
        Assert.Equal(38.56, Math.Round(probe.getRelativeHumidity(Nothing), 2))
    End Sub
End Class
