' DS2406 and the PELLELIX analog output and probe built on it, against the stand-in.
Public Class AnalogTests

    ''' <summary>
    ''' WriteStatus returns the byte it wrote, and ReadStatus at the same address 1 must then give
    ''' back &amp;H5A.
    ''' </summary>
    <Fact>
    Public Sub DS2406MemoryStatusAndChannelAccess()
        Dim switch As New DS2406(AnalogOutput, NewHA7Net())
        Dim pages As ArrayList = switch.ReadMemoryPages(0, 4)
        Assert.Equal(4, pages.Count)
        Assert.StartsWith("00414F5554", pages(1))
        Assert.Equal(&H5A, switch.WriteStatus(1, &H5A))
        Assert.Equal(&H5A, switch.ReadStatus(1))
        Assert.True(switch.ReadPowerSupply())
        Assert.Equal(2, switch.GetNumberOfChannels())
        ' The channel count comes from the device and not from the class: the probe's DS2406
        ' reports one channel and the output's reports two.
        Assert.Equal(1, New DS2406(AnalogProbe, NewHA7Net()).GetNumberOfChannels())
        Assert.Equal(0, switch.ResetActivityLatches())
        ' Powered, two channels, both PIO sensed high, latches and flip-flops clear.
        Assert.Equal(&HC3, switch.GetChannelInfoByte())
    End Sub

    <Fact>
    Public Sub AnalogOutputSetAndReadBack()
        Dim switch As New DS2406(AnalogOutput, NewHA7Net())
        Assert.Equal("AOUT", PELLELIXAnalogOutput.getPELLELIXAnalogOutputDeviceType(switch))
        Dim output As New PELLELIXAnalogOutput(switch)
        ' Scale 10 and offset 1: 5 is sent as (5 - 1) / (10 / 32767), 13107.
        output.setValue(5)
        ' 5 maps to (5 - 1) * 32767 / 10 = 13106.8, which is sent as 13107. Reading it back gives
        ' 13107 * 10 / 32767 + 1 = 5.0000610, which rounds to 5.00006 and not to 5.
        Assert.Equal(5.00006D, Math.Round(output.readValue(), 5))
        ' The documentation text holds the label and units as well as the requests made on the
        ' bus. F5 is the DS2406 channel access command.
        Dim docs As String = output.createDocumentation()
        Assert.Contains("Label Name: Z2TEN", docs)
        Assert.Contains("Units Label: Volts", docs)
        Assert.Contains("Getting URL: /1Wire/WriteBlock.html?Data=F5", docs)
    End Sub

    <Fact>
    Public Sub AnalogProbeReadsCompensatedValue()
        Dim switch As New DS2406(AnalogProbe, NewHA7Net())
        Assert.Equal("APRB", PELLELIXAnalogProbe.getPELLELIXAnalogProbeDeviceType(switch))
        ' Raw 2000 at 35 C, calibrated 0 at 400 and 100 at 3600, 100 ppm a degree from 25 C.
        Assert.Equal(50.0625D, New PELLELIXAnalogProbe(switch).readValue())
    End Sub

    ''' <summary>
    ''' One faulty bus is shared by all three devices. LocksHeld is checked after every failure, so
    ''' a thrown IOException must still leave each lock it took released.
    ''' </summary>
    <Fact>
    Public Sub BusErrorsAndCorruptDataThrowAndReleaseTheLock()
        Dim bus As New FaultyHA7Net()
        Dim output As New PELLELIXAnalogOutput(New DS2406(AnalogOutput, bus))
        Dim probe As New PELLELIXAnalogProbe(New DS2406(AnalogProbe, bus))
        Dim ct1 As New PELLELIX_CT1Counter(New DS2423(Counter, bus))
        bus.Noisy = True
        Assert.Throws(Of IO.IOException)(Function() output.readValue())
        Assert.Equal(0, bus.LocksHeld)
        bus.Noisy = False
        ' ResetFails stays set from here on, so the setValue call and both reads that follow all
        ' fail at the bus reset.
        bus.ResetFails = True
        Assert.Throws(Of IO.IOException)(Sub() output.setValue(5))
        Assert.Equal(0, bus.LocksHeld)
        Assert.Throws(Of IO.IOException)(Function() probe.readValue())
        Assert.Equal(0, bus.LocksHeld)
        Assert.Throws(Of IO.IOException)(Function() ct1.getCurrentCount(Nothing))
        Assert.Equal(0, bus.LocksHeld)
    End Sub

    <Fact>
    Public Sub TypeTestsRefuseTheOtherDevice()
        ' Asking the wrong device for its type gives an empty string rather than an exception.
        Assert.Equal("", PELLELIXAnalogOutput.getPELLELIXAnalogOutputDeviceType(New DS2406(AnalogProbe, NewHA7Net())))
        Assert.Equal("", PELLELIXAnalogProbe.getPELLELIXAnalogProbeDeviceType(New DS2406(AnalogOutput, NewHA7Net())))
    End Sub
End Class
