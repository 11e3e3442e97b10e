Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Text

Public Class HA7Net
    Inherits OWInterface.PELLELIX_OWInterface
    'Class Variables**************************************
    Public HostName As String
    Public HTTPPort As Integer
    Public HTTPSPort As Integer
    Public UseSSL As Boolean
    Private LockID As String
    'URL constants for various URL's
    Private Const URL_ADDRESS_DEVICE As String = "/1Wire/AddressDevice.html"
    Private Const URL_GET_1WIRE_LOCK As String = "/1Wire/GetLock.html"
    Private Const URL_MATCH_DEVICE As String = "/1Wire/MatchDevice.html"
    Private Const URL_POWER_DOWN_BUS As String = "/1Wire/PowerDownBus.html"
    Private Const URL_READ_BIT As String = "/1Wire/ReadBit.html"
    Private Const URL_READ_FILE_RECORDS As String = "/1Wire/ReadFileRecords.html"
    Private Const URL_READ_PAGES As String = "/1Wire/ReadPages.html"
    Private Const URL_RELEASE_1WIRE_LOCK As String = "/1Wire/ReleaseLock.html"
    Private Const URL_RESET_BUS As String = "/1Wire/Reset.html"
    Private Const URL_SEARCH As String = "/1Wire/Search.html"
    Private Const URL_WRITE_BIT As String = "/1Wire/WriteBit.html"
    Private Const URL_WRITE_BLOCK As String = "/1Wire/WriteBlock.html"
    Private Const URL_WRITE_FILE_RECORD As String = "/1Wire/WriteFileRecord.html"
    Private Const URL_READ_TEMPERATRE As String = "/1Wire/ReadTemperature.html"
    Private Const URL_READ_DS18B20TEMPERATRE As String = "/1Wire/ReadDS18B20.html"
    'This is for testing, downloading the style sheet seems to be major time issue so here we will if there is anything in the
    'Style sheet needed and if so copy it to the data directory
    Private Const TEST_URL_STYLESHEET As String = "/"

    'User account to gain access to web server
    Private Const USER_NAME As String = "root"
    Private Const USER_PASSWORD As String = "PASSWORD_PLACEHOLDER"

    'This routine will transmit a multicast discovery request and will keep on listening for responses
    'for the duration of the listen timeout. This is a static function and does not require an instance
    'of the HA7Net class.
    Public Shared Function DiscoverHA7Nets() As ArrayList
        ' HA7NET_DISCOVERY_ADDRESS, when set, replaces the multicast group (e.g. 127.0.0.1).
        Dim mcastGroup As New IPEndPoint(IPAddress.Parse(If(Environment.GetEnvironmentVariable("HA7NET_DISCOVERY_ADDRESS"), "224.1.2.3")), &H11D7)
        ' The request is four bytes: "HA", then the command word 0x0001 in big-endian order.
        Dim mcastTransmitMsg As Byte() = Text.Encoding.ASCII.GetBytes("HA" + vbNullChar + Chr(&H1))
        ' VB sizes this array as 257 bytes (index 0 to 256). ParseMulticastResponse reads fixed
        ' offsets up to byte 83, so the buffer must hold at least 84 bytes. The same buffer is
        ' reused for every datagram.
        Dim mcastResponseMsg(256) As Byte
        Dim ipInfo As New IPEndPoint(IPAddress.Any, 0)

        Dim returnData As New ArrayList
        Dim devInfo As DiscoveryResponse
        Dim mcastSocket As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Try
            mcastSocket.SendTo(mcastTransmitMsg, mcastGroup)
            'Sleep 3/4 of 1 second while we wait for the device to respond.
            System.Threading.Thread.Sleep(750)
            ' Only datagrams already queued after the 750 ms wait are read. The loop ends as soon as
            ' the queue is empty, so a device answering later is not collected.
            While mcastSocket.Available <> 0
                mcastSocket.ReceiveFrom(mcastResponseMsg, mcastResponseMsg.Length, SocketFlags.None, ipInfo)
                devInfo = ParseMulticastResponse(mcastResponseMsg)
                If devInfo IsNot Nothing Then
                    ' The address comes from the sender of the datagram, not from the payload.
                    devInfo.IPAddress = ipInfo.Address
                    returnData.Add(devInfo)
                End If
            End While
        Finally
            mcastSocket.Close()
        End Try
        Return returnData
    End Function

    'Used to parse a multicast message into a device information class. If we parse the message properly 
    'then we will add it to the return list
    Public Shared Function ParseMulticastResponse(ByVal rawBytes As Byte()) As DiscoveryResponse
        Dim devInfo As DiscoveryResponse = Nothing
        Dim findNull As Int16
        If Encoding.ASCII.GetString(rawBytes, 0, 2) = "HA" Then
            ' The command word is big-endian: byte 2 is the high byte. Only a reply carrying
            ' 0x8001 is accepted; anything else returns Nothing.
            If (rawBytes(2) * 256 + rawBytes(3)) = &H8001 Then
                devInfo = New DiscoveryResponse
                devInfo.Signature = Encoding.ASCII.GetString(rawBytes, 0, 2)
                devInfo.Command = (rawBytes(2) * 256 + rawBytes(3))
                devInfo.Port = (rawBytes(4) * 256 + rawBytes(5))
                devInfo.SSLPort = (rawBytes(6) * 256 + rawBytes(7))
                devInfo.SerialNumber = Encoding.ASCII.GetString(rawBytes, 8, &HC)
                'Get rid of the data after the null character
                findNull = CShort(InStr(devInfo.SerialNumber, vbNullChar) - 1)
                If (findNull >= 0) Then
                    devInfo.SerialNumber = Left(devInfo.SerialNumber, findNull)
                End If
                ' The name field starts at byte 20, right after the 12-byte serial field, and is
                ' 64 bytes long.
                devInfo.DeviceName = Encoding.ASCII.GetString(rawBytes, 20, &H40)
                'Get rid of the data after the null character
                findNull = CShort(InStr(devInfo.DeviceName, vbNullChar) - 1)
                If (findNull >= 0) Then
                    devInfo.DeviceName = Left(devInfo.DeviceName, findNull)
                End If
            End If
        End If
        Return devInfo
    End Function

    'Userful class for parsing out multicast responses
    Public Class DiscoveryResponse
        Public Signature As String
        Public Command As Integer
        Public Port As Integer
        Public SSLPort As Integer
        Public SerialNumber As String
        Public DeviceName As String
        Public IPAddress As IPAddress
    End Class

    'This constructor only builds the pieces but takes other things as optional parameters so 
    'we can use a default constructor for most HA7-E2's.
    Public Sub New(ByVal HostName As String, Optional ByVal httpPort As Integer = 80, Optional ByVal httpsPort As Integer = 243)
        Me.HostName = HostName
        Me.HTTPPort = httpPort
        Me.HTTPSPort = httpsPort
    End Sub

    ' Buld a request and then send it out on the 1-Wire bus, return the response from parsing the HTML
    Public Overrides Function OW_AddressDevice(ByVal Address As String) As OWInterface.OW_Response
        Dim Params As New ArrayList
        Dim ResponseContent As String
        Dim CurrentMatch As Match
        Dim RegExpression As Regex
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        Dim ResultsArray As New ArrayList
        'Build the request
        Params.Add(New HttpParameter("Address", Address))
        Dim req = buildHttpWebRequest(URL_ADDRESS_DEVICE, Params)
        log("Addressing device with ROMId " & Address & vbCrLf)
        ' incrementLogLevel and decrementLogLevel bracket the receive logging, so the RX lines are
        ' indented under the request line.
        incrementLogLevel()
        ResponseContent = txHA7(req)
        'Build a regular expression to add all the addresses into the reutrn argument
        RegExpression = New Regex("INPUT.*NAME=""Address_(?<RecordNumber>(\d*))""\B.*VALUE=""(?<Value>(.*))""")
        For Each CurrentMatch In RegExpression.Matches(ResponseContent)
            ResultsArray.Add(CurrentMatch.Groups("Value").ToString())
            log("RX: " & CurrentMatch.Groups("Value").ToString())
        Next
        decrementLogLevel()
        Results.Data = ResultsArray
        ParseResultMetaData(Results, ResponseContent)
        Return Results
    End Function

    'This will gain access to an exclusive lock on the 1-Wire bus, this method is still in development and untested.
    Public Overrides Function OW_GetLock() As OWInterface.OW_Response
        Dim ResponseContent As String
        Dim CurrentMatch As Match
        Dim RegExpression As Regex
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        Dim ResultsArray As New ArrayList
        'Build the request
        Dim req = buildHttpWebRequest(URL_GET_1WIRE_LOCK, Nothing)
        log("Requesting exclusive use of 1-Wire bus." & vbCrLf)
        incrementLogLevel()
        ResponseContent = txHA7(req)
        'Build a regular expression to add all the addresses into the reutrn argument
        RegExpression = New Regex("INPUT.*NAME=""LockID_(?<RecordNumber>(\d*))""\B.*VALUE=""(?<Value>(.*))""")
        For Each CurrentMatch In RegExpression.Matches(ResponseContent)
            ResultsArray.Add(CurrentMatch.Groups("Value").ToString())
            ' When the page has several LockID inputs, the last one wins. When it has none, any
            ' earlier LockID is kept.
            LockID = CurrentMatch.Groups("Value").ToString()
            log("RX: " & CurrentMatch.Groups("Value").ToString() & vbCrLf)
        Next
        Results.Data = ResultsArray
        ParseResultMetaData(Results, ResponseContent)
        decrementLogLevel()
        log("Acquired Lock Id : " & LockID & vbCrLf)
        Return Results
    End Function

    'This releases the 1-Wire bus making it available for other threads and processes
    Public Overrides Function OW_ReleaseLock() As OWInterface.OW_Response
        Dim ResponseContent As String
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        Dim ResultsArray As New ArrayList
        'Build the request

        Dim Params As New ArrayList
        ' The request is built while LockID is still set, so the release call itself carries the
        ' lock id. Clearing it afterwards keeps later requests from sending it.
        Dim req = buildHttpWebRequest(URL_RELEASE_1WIRE_LOCK, Params)
        log("Releasing exclusive bus lock id: " & LockID & vbCrLf)
        incrementLogLevel()
        ResponseContent = txHA7(req)
        LockID = ""
        ParseResultMetaData(Results, ResponseContent)
        decrementLogLevel()
        Return Results
    End Function

    'Send a match ROM command and then parse out the the address of the available devices
    Public Overrides Function OW_MatchROM() As OWInterface.OW_Response
        Dim ResponseContent As String
        Dim CurrentMatch As Match
        Dim RegExpression As Regex
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        Dim ResultsArray As New ArrayList
        'Build the request
        Dim req = buildHttpWebRequest(URL_MATCH_DEVICE, Nothing)
        ResponseContent = txHA7(req)
        'Build a regular expression to add all the addresses into the reutrn argument
        RegExpression = New Regex("INPUT.*NAME=""Address_(?<RecordNumber>(\d*))""\B.*VALUE=""(?<Value>(.*))""")
        For Each CurrentMatch In RegExpression.Matches(ResponseContent)
            ResultsArray.Add(CurrentMatch.Groups("Value").ToString())
        Next
        Results.Data = ResultsArray
        ParseResultMetaData(Results, ResponseContent)
        Return Results
    End Function

    'Sends a powerdown message to the 1-Wire portion of the HA7Net
    Public Overrides Function OW_PowerDownBus() As OWInterface.OW_Response
        Dim ResponseContent As String
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        Dim ResultsArray As New ArrayList
        'Build the request

        Dim req = buildHttpWebRequest(URL_POWER_DOWN_BUS, Nothing)

        ResponseContent = txHA7(req)
        ParseResultMetaData(Results, ResponseContent)
        Return Results
    End Function
    ' Reads a bit from the bus.
    Public Overrides Function OW_ReadBit() As OWInterface.OW_Response
        Dim ResponseContent As String
        Dim CurrentMatch As Match
        Dim RegExpression As Regex
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        Dim ResultsArray As New ArrayList
        'Build the request

        Dim req = buildHttpWebRequest(URL_READ_BIT, Nothing)

        ResponseContent = txHA7(req)
        'Build a regular expression to add all the addresses into the reutrn argument
        RegExpression = New Regex("INPUT.*NAME=""Bit_(?<RecordNumber>(\d*))""\B.*VALUE=""(?<Value>(.*))""")
        For Each CurrentMatch In RegExpression.Matches(ResponseContent)
            ResultsArray.Add(CurrentMatch.Groups("Value").ToString())
        Next
        Results.Data = ResultsArray
        ParseResultMetaData(Results, ResponseContent)
        Return Results
    End Function

    ' Reads the file records in NVRAM as defined in the traffic and memory expansion.
    Public Overrides Function OW_ReadFileRecords(ByVal StartRecord As Byte, Optional ByVal RecordsToRead As Byte = 1, Optional ByVal Address As String = "") As OWInterface.OW_Response
        Dim ResponseContent As String
        Dim CurrentMatch As Match
        Dim RegExpression As Regex
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        Dim ResultsArray As New ArrayList
        'Build the request
        Dim Params As New ArrayList
        Params.Add(New HttpParameter("StartRecord", StartRecord))
        Params.Add(New HttpParameter("FileRecordsToRead", RecordsToRead))
        ' An empty Address leaves the parameter out of the query.
        If Address <> "" Then Params.Add(New HttpParameter("Address", Address))
        Dim req = buildHttpWebRequest(URL_READ_FILE_RECORDS, Params)

        ResponseContent = txHA7(req)
        'Build a regular expression to add all the addresses into the reutrn argument
        RegExpression = New Regex("INPUT.*NAME=""FileRecord_(?<RecordNumber>(\d*))""\B.*VALUE=""(?<Value>(.*))""")
        For Each CurrentMatch In RegExpression.Matches(ResponseContent)
            ResultsArray.Add(CurrentMatch.Groups("Value").ToString())
        Next
        Results.Data = ResultsArray
        ParseResultMetaData(Results, ResponseContent)
        Return Results
    End Function

    ' Used for memory operations. Because of the nature of using the HA7Net, it is best to use the low level temperature
    'functions when possible instead of the memory functions. The memory functions are also not as stable and OW_ReadFileRecords()
    'should be used when possible.
    Public Overrides Function OW_ReadPages(ByVal StartPage As Byte, Optional ByVal PagesToRead As Byte = 1, Optional ByVal Address As String = "") As OWInterface.OW_Response
        Dim ResponseContent As String
        Dim CurrentMatch As Match
        Dim RegExpression As Regex
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        Dim ResultsArray As New ArrayList
        'Build the request
        Dim Params As New ArrayList
        Params.Add(New HttpParameter("StartPage", StartPage))
        Params.Add(New HttpParameter("PagesToRead", PagesToRead))
        If Address <> "" Then Params.Add(New HttpParameter("Address", Address))
        Dim req = buildHttpWebRequest(URL_READ_PAGES, Params)

        ResponseContent = txHA7(req)
        'Build a regular expression to add all the addresses into the reutrn argument
        RegExpression = New Regex("INPUT.*NAME=""Page_(?<RecordNumber>(\d*))""\B.*VALUE=""(?<Value>(.*))""")
        For Each CurrentMatch In RegExpression.Matches(ResponseContent)
            ResultsArray.Add(CurrentMatch.Groups("Value").ToString())
        Next
        Results.Data = ResultsArray
        ParseResultMetaData(Results, ResponseContent)
        Return Results
    End Function

    'Sends a reset to the 1-Wire bus
    Public Overrides Function OW_ResetBus() As OWInterface.OW_Response
        Dim ResponseContent As String
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        'Build the request

        Dim req = buildHttpWebRequest(URL_RESET_BUS, Nothing)

        ResponseContent = txHA7(req)
        ParseResultMetaData(Results, ResponseContent)
        Return Results
    End Function

    'To implement support for searching we should probably parse the html and then add all the addresses
    'to the return argument.
    Public Overrides Function OW_SearchROM(Optional ByVal FamilyCode As Byte = 0, Optional ByVal Conditional As Boolean = False) As OWInterface.OW_Response
        Dim CurrentMatch As Match
        Dim RegExpression As Regex
        Dim Params As New ArrayList
        Dim ReturnData As New ArrayList
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        ' A FamilyCode of 0 means no filter, so family 0 itself cannot be requested. Any other
        ' code is sent as formatted by OWInterface.Hex2.
        If FamilyCode <> 0 Then
            Params.Add(New HttpParameter("FamilyCode", OWInterface.Hex2(FamilyCode)))
        End If
        ' The parameter is sent only when it is true. False is expressed by leaving it out.
        If Conditional Then
            Params.Add(New HttpParameter("Conditional", "TRUE"))
        End If
        Dim req = buildHttpWebRequest(URL_SEARCH, Params)
        Dim SearchResults As String = txHA7(req)
        'Build a regular expression to add all the addresses into the reutrn argument
        RegExpression = New Regex("INPUT.*NAME=""Address_(?<RecordNumber>(\d*))""\B.*VALUE=""(?<Value>(.*))""")
        For Each CurrentMatch In RegExpression.Matches(SearchResults)
            ReturnData.Add(CurrentMatch.Groups("Value").ToString())
        Next
        Results.Data = ReturnData
        ParseResultMetaData(Results, SearchResults)
        Return Results
    End Function

    ' Writes the specified Bit to the bus.
    Public Overrides Function OW_WriteBit(ByVal BitToWrite As Byte) As OWInterface.OW_Response
        Dim ResponseContent As String
        Dim CurrentMatch As Match
        Dim RegExpression As Regex
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        Dim ResultsArray As New ArrayList
        'Build the request
        Dim Params As New ArrayList
        Params.Add(New HttpParameter("Bit", BitToWrite))
        Dim req = buildHttpWebRequest(URL_WRITE_BIT, Params)

        ResponseContent = txHA7(req)
        'Build a regular expression to add all the addresses into the reutrn argument
        RegExpression = New Regex("INPUT.*NAME=""Bit_(?<RecordNumber>(\d*))""\B.*VALUE=""(?<Value>(.*))""")
        For Each CurrentMatch In RegExpression.Matches(ResponseContent)
            ResultsArray.Add(CurrentMatch.Groups("Value").ToString())
        Next
        Results.Data = ResultsArray
        ParseResultMetaData(Results, ResponseContent)
        Return Results
    End Function

    ' Writes the specified block of data to the bus.
    Public Overrides Function OW_WriteBlock(ByVal WhatToWrite As String, Optional ByVal Address As String = "") As OWInterface.OW_Response
        Dim ResponseContent As String
        Dim CurrentMatch As Match
        Dim RegExpression As Regex
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        Dim ResultsArray As New ArrayList
        'Build the request
        Dim Params As New ArrayList
        Params.Add(New HttpParameter("Data", WhatToWrite))
        If Address <> "" Then Params.Add(New HttpParameter("Address", Address))
        log("Writing block of data: " & WhatToWrite & vbCrLf)
        incrementLogLevel()
        Dim req = buildHttpWebRequest(URL_WRITE_BLOCK, Params)

        ResponseContent = txHA7(req)
        'Build a regular expression to add all the addresses into the reutrn argument
        RegExpression = New Regex("INPUT.*NAME=""ResultData_(?<RecordNumber>(\d*))""\B.*VALUE=""(?<Value>(.*))""")
        For Each CurrentMatch In RegExpression.Matches(ResponseContent)
            ResultsArray.Add(CurrentMatch.Groups("Value").ToString())
            log("RX: " & CurrentMatch.Groups("Value").ToString() & vbCrLf)
        Next
        decrementLogLevel()
        Results.Data = ResultsArray
        ParseResultMetaData(Results, ResponseContent)
        Return Results
    End Function

    ' Writes the specified data to the bus at the specified record number.
    Public Overrides Function OW_WriteFileRecord(ByVal RecordNumber As Byte, ByVal WhatToWrite As String, Optional ByVal Address As String = "") As OWInterface.OW_Response
        Dim ResponseContent As String
        Dim Params As New ArrayList
        Params.Add(New HttpParameter("RecordNumber", RecordNumber))
        Params.Add(New HttpParameter("Data", WhatToWrite))
        Dim ResultsArray As New ArrayList
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        ' Query order is RecordNumber, Data, then Address when given, then LockID when held. Only
        ' the status fields are parsed from the reply.
        If Address <> "" Then Params.Add(New HttpParameter("Address", Address))
        Dim req = buildHttpWebRequest(URL_WRITE_FILE_RECORD, Params)
        ResponseContent = txHA7(req)
        ParseResultMetaData(Results, ResponseContent)
        Return Results
    End Function

    'Sends a readTemeratureMessage
    Public Overrides Function HL_ReadTemperature(ByVal address As String, ByVal llCallback As Dallas1WireDevice.LowLevelTemperatureCallBack) As Decimal
        Dim ResponseContent As String
        Dim CurrentMatch As Match
        Dim RegExpression As Regex
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        Dim ResultsArray As New ArrayList
        Dim Params As New ArrayList
        Params.Add(New HttpParameter("Address_Array", address))
        Dim req = buildHttpWebRequest(URL_READ_TEMPERATRE, Params)
        incrementLogLevel()
        ResponseContent = txHA7(req)
        'Build a regular expression to add all the addresses into the reutrn argument

        'Changes for using update: <tr><td><INPUT TYPE="text" NAME="Temperature_1" VALUE="37.6875"></td><td>1</td><td>273031017</td></tr></tbody></table>
        RegExpression = New Regex("INPUT.*NAME=""Temperature_(?<RecordNumber>(\d*))""\B.*VALUE=""(?<Value>(.*))""></td>.*Resolution")
        For Each CurrentMatch In RegExpression.Matches(ResponseContent)
            Debug.WriteLine(CurrentMatch.Groups("Value").ToString())
            ResultsArray.Add(CurrentMatch.Groups("Value").ToString())
            log("RX: " & CurrentMatch.Groups("Value").ToString() & vbCrLf)
        Next
        decrementLogLevel()
        Results.Data = ResultsArray
        ParseResultMetaData(Results, ResponseContent)
        ' If nothing matched, Data is empty and indexing it throws. Otherwise only the first
        ' temperature is returned.
        Return CDec(Results.Data(0))
    End Function

    'Sends a readTemeratureMessage
    Public Overrides Function HL_ReadDS18B20Temperature(ByVal address As String, ByVal resolution As Integer, ByVal llCallback As Dallas1WireDevice.LowLevelDS18B20TemperatureCallBack) As Decimal
        Dim ResponseContent As String
        Dim CurrentMatch As Match
        Dim RegExpression As Regex
        Dim Results As OWInterface.OW_Response = New OWInterface.OW_Response()
        Dim ResultsArray As New ArrayList
        Dim Params As New ArrayList
        ' Address and resolution go in one parameter inside braces. Example: resolution 12 gives
        ' "{<address>,12}".
        Params.Add(New HttpParameter("DS18B20Request", "{" & address & "," & resolution.ToString() & "}"))
        Dim req = buildHttpWebRequest(URL_READ_DS18B20TEMPERATRE, Params)
        incrementLogLevel()
        ResponseContent = txHA7(req)
        'Build a regular expression to add all the addresses into the reutrn argument
        'Changes for using update: <tr><td><INPUT TYPE="text" NAME="Temperature_1" VALUE="37.6875"></td><td>1</td><td>273031017</td></tr></tbody></table>
        RegExpression = New Regex("INPUT.*NAME=""Temperature_(?<RecordNumber>(\d*))""\B.*VALUE=""(?<Value>(.*))""></td>.*Resolution")
        For Each CurrentMatch In RegExpression.Matches(ResponseContent)
            Debug.WriteLine(CurrentMatch.Groups("Value").ToString())
            ResultsArray.Add(CurrentMatch.Groups("Value").ToString())
            log("RX: " & CurrentMatch.Groups("Value").ToString() & vbCrLf)
        Next
        decrementLogLevel()
        Results.Data = ResultsArray
        ParseResultMetaData(Results, ResponseContent)
        Return CDec(Results.Data(0))
    End Function

    'Nothing to reset on the HA7Net interface.
    Public Overrides Function ResetInterface() As Boolean
        ' Always reports False; this interface keeps no local state that needs resetting.
        Return False
    End Function

    'This routine will build the HTTP request that will sent to the HA7Net. We only support GET methods because 
    'they are easier to look at on devices without SSL. It will use SSL if the use SSL variable is set to true.
    Private Function buildHttpWebRequest(ByVal url As String, ByVal parameters As ArrayList) As HttpWebRequest
        Dim HTTPRequest As HttpWebRequest
        Dim port As Integer
        Dim scheme As String
        Dim firstparameter As Boolean = True
        ' The scheme and port are read on every call, so changing UseSSL or the ports affects only
        ' requests built afterwards.
        If Me.UseSSL Then
            scheme = "https://"
            port = HTTPSPort
        Else
            scheme = "http://"
            port = HTTPPort
        End If
        scheme = scheme & HostName & ":" & CStr(port)
        If parameters Is Nothing Then parameters = New ArrayList()
        ' When a lock is held, LockID is appended last to every request's query. If the caller
        ' passed in a list, the parameter is added to that list itself.
        If LockID <> "" Then
            Dim HaLockid As New HttpParameter("LockID", LockID)
            parameters.Add(HaLockid)
        End If
        ' Names and values are joined into the query exactly as given, with no URL escaping.
        ' Callers must pass values that cannot contain &, = or spaces. Example: StartPage=2 and
        ' PagesToRead=1 give "?StartPage=2&PagesToRead=1".
        For Each p As HttpParameter In parameters
            If firstparameter Then
                url = url & "?"
                firstparameter = False
            Else
                url = url & "&"
            End If
            url = url & p.Name & "=" & p.Value
        Next

        HTTPRequest = CType(WebRequest.Create(scheme + url), HttpWebRequest)
        ' The timeout is 60000 ms, which is 60 seconds, for the whole request.
        HTTPRequest.Timeout = 60000
        Return HTTPRequest
    End Function


    'This routine will look at the headers in the HTTPResponce and will then grab all the data in following that.
    Private Function getHTML(ByVal Response As HttpWebResponse) As String
        Dim HTMLStream As Stream = Response.GetResponseStream()
        Dim HTMLReader As StreamReader = New StreamReader(HTMLStream)
        ' The StreamReader uses its default UTF-8 decoding. Closing the reader also closes the
        ' response stream.
        Dim HTMLData As String
        Try
            HTMLData = HTMLReader.ReadToEnd()
        Finally
            HTMLReader.Close()
        End Try
        Return HTMLData
    End Function
    ' Parses some standard data that is stored in the HTML response file.
    Private Function ParseResultMetaData(ByRef retVal As OWInterface.OW_Response, ByRef htmlData As String) As Object
        ' Completed_ holds whole seconds counted from this start date, so a value of 3600 gives
        ' 1970-01-01 01:00:00. The date's Kind is Unspecified.
        Dim StartTime As New Date(1970, 1, 1)
        'First parse out the processing time reported by the module.
        Dim RegExpression As New Regex("INPUT.*NAME=""Completed_(?<RecordNumber>(\d*))\x22\B.*VALUE=\x22(?<Value>(\d*))\x22")
        Dim NextMatch As Match = RegExpression.Match(htmlData)
        If NextMatch.Success Then
            retVal.ResponseTime = StartTime.Add(New TimeSpan(0, 0, CInt(CLng(NextMatch.Groups("Value").ToString()))))
        End If
        ' Regex.Match returns a Match object even when nothing matches, and a failed match has an
        ' empty group value. So when the page has no exception input these fields are set to the
        ' empty string. This pattern also requires whitespace followed by "Size" right after the
        ' closing quote.
        RegExpression = New Regex("INPUT.*NAME=\x22Exception_Code_(?<RecordNumber>(\d*))\x22\B.*VALUE=\x22(?<Value>(\d*))\x22\sSize")
        NextMatch = RegExpression.Match(htmlData)
        If NextMatch IsNot Nothing Then
            retVal.Exception_Code = NextMatch.Groups("Value").ToString()
        End If
        RegExpression = New Regex("INPUT.*NAME=\x22Exception_String_(?<RecordNumber>(\d*))\x22\B.*VALUE=\x22(?<Value>(.*))\x22\sSize")
        NextMatch = RegExpression.Match(htmlData)
        If NextMatch IsNot Nothing Then
            retVal.Exception_Description = NextMatch.Groups("Value").ToString()
        End If
        Return Nothing
    End Function

    Private Function txHA7(ByVal whatToSend As HttpWebRequest) As String
        log("Getting URL: " & whatToSend.Address.PathAndQuery & vbCrLf)
        ' GetResponse throws WebException on a timeout or a non-success HTTP status, and nothing
        ' here catches it. Every OW_ and HL_ method lets that exception reach the caller.
        Dim WebResponse As HttpWebResponse = CType(whatToSend.GetResponse(), HttpWebResponse)
        Dim ReturnData As String = getHTML(WebResponse)
        Return ReturnData
    End Function

    ' Downloads the root page of the web server.
    Public Sub GetStyleSheet()
        ' The page body is discarded. Only the request itself has an effect.
        Dim req = buildHttpWebRequest(TEST_URL_STYLESHEET, Nothing)
        txHA7(req)
    End Sub

    'Used to build an array of parameters so I don't have to sort them out later. They will be build into
    'the url string, meaning the URL will have something like /1Wire/GetTemperature?Address=101 
    Private Class HttpParameter
        Public Name As String
        Public Value As String
        ''' <summary>
        ''' Byte arguments reach this String parameter by implicit conversion, as decimal text.
        ''' Example: a StartRecord of 5 is sent as "5".
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Value As String)
            Me.Name = Name
            Me.Value = Value
        End Sub
    End Class
End Class
