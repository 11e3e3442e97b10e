' Form1's jobs, driven as a user drives the window.
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh, shown form, and
    ''' Dispose closes it.
    ''' </summary>
    Private ReadOnly form As New Form1()

    Public Sub New()
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
    End Sub

    ''' <summary>
    ''' The search covers nested controls and takes the first match. A name that matches nothing
    ''' throws on the (0) index.
    ''' </summary>
    Private Function Find(Of T As Control)(ByVal name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' The rows are in Fahrenheit. For example, 21.5 C becomes 21.5 * 1.8 + 32 = 70.7, and 23.0625
    ''' C becomes 73.5125.
    ''' </summary>
    Private Shared ReadOnly DS18S20Rows As String = "E50008000A6C1A10" & vbTab & "70.7" & vbCrLf & "3A0008000B2D3C10" & vbTab & "13.55" & vbCrLf & "B60008015C2E1A10" & vbTab & "95"
    Private Shared ReadOnly DS18B20Rows As String = "7C0000045B6F8A28" & vbTab & "73.5125" & vbCrLf & "D20000045C7E9B28" & vbTab & "13.775"

    ' Chooses a bus master (none when busMaster is ""), clicks the button and returns the results.
    Private Function Click(ByVal button As String, Optional ByVal busMaster As String = "") As String
        ' With busMaster empty, the radio buttons and port stay as a previous click left them.
        ' Choosing HA7E also puts the serial port into txtPort.
        If busMaster = "HA7Net" Then Find(Of RadioButton)("rbHA7Net").Checked = True
        If busMaster = "HA7E" Then
            Find(Of RadioButton)("rbHA7E").Checked = True
            Find(Of TextBox)("txtPort").Text = Environment.GetEnvironmentVariable("HA7E_PORT")
        End If
        Find(Of Button)(button).PerformClick()
        Return Find(Of TextBox)("txtResults").Text
    End Function

    <Fact>
    Public Sub ReadDS18S20sWithNoBusMasterPrintsOnlyHeadings()
        ' With no bus master chosen, only the headings are written. Trim drops the trailing line
        ' break.
        Assert.Equal("Discovering DS18S20's" & vbCrLf & "Reading Temperature." & vbCrLf & "Address" & vbTab & vbTab & vbTab & "Temperature",
                     Click("btnReadDS18S20s").Trim())
    End Sub

    <Fact>
    Public Sub LocateHA7NetsListsTheStandInAndChoosesIt()
        Dim results As String = Click("btnLocateHA7Nets")
        Assert.Contains("Found 1 HA7Nets.", results)
        ' Each HA7Net is listed on one tab-separated line: address, serial number, port, SSL port
        ' and name.
        Assert.Contains("127.0.0.1" & vbTab & "7E0000001D2C" & vbTab & Environment.GetEnvironmentVariable("STANDIN_HTTP_PORT") & vbTab & "443" & vbTab & "HA7Net stand-in", results)
        Assert.Equal("127.0.0.1", Find(Of TextBox)("txtPort").Text)
        Assert.True(Find(Of RadioButton)("rbHA7Net").Checked)
    End Sub

    <Fact>
    Public Sub LocateHA7NetsWhereNothingAnswersFindsNone()
        Environment.SetEnvironmentVariable("HA7NET_DISCOVERY_ADDRESS", "127.0.0.2")
        Try
            Assert.Contains("Found 0 HA7Nets.", Click("btnLocateHA7Nets"))
        Finally
            Environment.SetEnvironmentVariable("HA7NET_DISCOVERY_ADDRESS", "127.0.0.1")
        End Try
    End Sub

    <Fact>
    Public Sub ReadDS18S20sThroughHA7Net()
        ' EndsWith is used because the headings come before the rows.
        Assert.EndsWith(DS18S20Rows, Click("btnReadDS18S20s", "HA7Net"))
    End Sub

    <Fact>
    Public Sub ReadDS18S20sThroughHA7E()
        Assert.EndsWith(DS18S20Rows, Click("btnReadDS18S20s", "HA7E"))
    End Sub

    <Fact>
    Public Sub ReadDS18B20sThroughHA7Net()
        Assert.EndsWith(DS18B20Rows, Click("btnReadDS18B20s", "HA7Net"))
    End Sub

    <Fact>
    Public Sub ReadDS18B20sThroughHA7E()
        Assert.EndsWith(DS18B20Rows, Click("btnReadDS18B20s", "HA7E"))
    End Sub
End Class
