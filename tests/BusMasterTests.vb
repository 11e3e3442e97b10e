' HA7Net and HA5 bus operations against the stand-in.
Public Class BusMasterTests

    <Fact>
    Public Sub HA7NetBusOperations()
        Dim ha7 As HA7Net = NewHA7Net()
        Assert.NotEmpty(ha7.OW_GetLock().Data)
        Assert.Equal(9, ha7.OW_SearchROM().Data.Count)
        Assert.Equal(3, ha7.OW_SearchROM(&H10).Data.Count)
        Assert.Empty(ha7.OW_SearchROM(0, True).Data)
        ' After OW_AddressDevice selects a device, OW_MatchROM reports that same device as the one
        ' selected.
        Assert.Equal(DS18S20At21_5, ha7.OW_AddressDevice(DS18S20At21_5).Data(0))
        Assert.Equal(DS18S20At21_5, ha7.OW_MatchROM().Data(0))
        ' 44 starts a temperature conversion. The read after it sends BE and nine FF bytes, and
        ' gets BE back followed by the nine scratchpad bytes. Its first two bytes, 2B 00, are 43
        ' half degrees, which is 21.5.
        ha7.OW_WriteBlock("44", DS18S20At21_5)
        Assert.Equal("BE2B004B46FFFF0410FF", ha7.OW_WriteBlock("BEFFFFFFFFFFFFFFFFFF", DS18S20At21_5).Data(0))
        Assert.StartsWith("00414F5554", ha7.OW_ReadPages(1, 1, AnalogOutput).Data(0))
        ' A record written to file 5 on the counter must read back unchanged.
        ha7.OW_WriteFileRecord(5, "48656C6C6F", Counter)
        Assert.Equal("48656C6C6F", ha7.OW_ReadFileRecords(5, 1, Counter).Data(0))
        Assert.Equal("1", ha7.OW_ReadBit().Data(0))
        Assert.Equal("1", ha7.OW_WriteBit(1).Data(0))
        ' An Exception_Code of "0" is how these responses report success.
        Assert.Equal("0", ha7.OW_ResetBus().Exception_Code)
        Assert.Equal("0", ha7.OW_PowerDownBus().Exception_Code)
        Assert.Equal("0", ha7.OW_ReleaseLock().Exception_Code)
    End Sub

    <Fact>
    Public Sub HA5BusOperations()
        Dim ha5 As HA5 = NewHA5()
        Assert.Equal(9, ha5.OW_SearchROM().Data.Count)
        Assert.Equal(New ArrayList From {DS18B20At23_0625, DS18B20BelowZero}, ha5.OW_SearchROM(&H28).Data)
        Assert.Equal(DS18S20At21_5, ha5.OW_AddressDevice(DS18S20At21_5).Data(0))
        ha5.OW_WriteBlock("44", DS18S20At21_5)
        Assert.Equal("BE2B004B46FFFF0410FF", ha5.OW_WriteBlock("BEFFFFFFFFFFFFFFFFFF", DS18S20At21_5).Data(0))
        ' The HA5 reads two pages starting at page 1, so the first one returned is the same page
        ' the HA7Net reads alone.
        Dim pages As ArrayList = ha5.OW_ReadPages(1, 2, AnalogOutput).Data
        Assert.Equal(2, pages.Count)
        Assert.StartsWith("00414F5554", pages(0))
        ' After a reset no device is selected, so a block reads back as written.
        ha5.OW_ResetBus()
        Assert.Equal("BEFF", ha5.OW_WriteBlock("BEFF").Data(0))
    End Sub

    <Fact>
    Public Sub ASearchThatFindsNothing()
        ' A family with no devices gives an empty list and not an error, through either bus
        ' master.
        Assert.Empty(NewHA7Net().OW_SearchROM(&H5).Data)
        Assert.Empty(NewHA5().OW_SearchROM(&H5).Data)
    End Sub

    <Fact>
    Public Sub HA7NetReportsThePagesException()
        ' A missing file record comes back as code 1 and a description in the response, and no
        ' exception is thrown.
        Dim response As OWInterface.OW_Response = NewHA7Net().OW_ReadFileRecords(9, 1, DS18S20At21_5)
        Assert.Equal("1", response.Exception_Code)
        Assert.Equal("File record not found", response.Exception_Description)
    End Sub
End Class
