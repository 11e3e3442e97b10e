' The 1-Wire stand-in: a plain replacement for the hardware (HA7Net, HA5/HA7E bus masters and the
' sensors on their bus), so that DorroDex and its program can run on a machine without them. It
' reads a simulated bus from a text file and answers through three faces of that one bus:
' HA7Net discovery (UDP on 127.0.0.1:4567), HA7Net's HTTP pages (127.0.0.1:<http port>), and
' HA5/HA7E serial commands on ptys made with socat (each path, ",X" after it for an HA5 address
' character X).
'   mono StandIn.exe <bus file> <http port> [pty path[,address]] ...
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module StandIn
    Private bus As Bus
    Private httpPort As Integer
    Private lockCounter As Integer

    Sub Main(ByVal args() As String)
        bus = New Bus(args(0))
        httpPort = CInt(args(1))
        For Each spec As String In args.Skip(2)
            Dim parts() As String = spec.Split(","c)
            StartThread(Sub() ServeSerial(parts(0), If(parts.Length > 1, parts(1), "")))
        Next
        StartThread(AddressOf ServeDiscovery)
        ServeHttp()
    End Sub

    Private Sub StartThread(ByVal body As ThreadStart)
        Dim t As New Thread(body)
        t.IsBackground = True
        t.Start()
    End Sub

    ' Request "HA", 00 01; reply "HA", 80 01, HTTP and SSL ports, a 12-byte serial and a 64-byte name.
    Private Sub ServeDiscovery()
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, &H11D7))
        Dim reply(83) As Byte
        Encoding.ASCII.GetBytes("HA").CopyTo(reply, 0)
        reply(2) = &H80 : reply(3) = 1
        reply(4) = CByte(httpPort >> 8) : reply(5) = CByte(httpPort And &HFF)
        reply(6) = 1 : reply(7) = &HBB
        Encoding.ASCII.GetBytes("7E0000001D2C").CopyTo(reply, 8)
        Encoding.ASCII.GetBytes("HA7Net stand-in").CopyTo(reply, 20)
        Do
            Dim sender As New IPEndPoint(IPAddress.Any, 0)
            Dim request() As Byte = udp.Receive(sender)
            If request.Length >= 4 AndAlso Encoding.ASCII.GetString(request, 0, 2) = "HA" AndAlso request(2) = 0 AndAlso request(3) = 1 Then udp.Send(reply, reply.Length, sender)
        Loop
    End Sub

    Private Sub ServeHttp()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & httpPort & "/")
        listener.Start()
        Console.WriteLine("stand-in ready")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim body() As Byte
            SyncLock bus
                body = Encoding.ASCII.GetBytes(Page(context.Request.Url.AbsolutePath.ToLowerInvariant(), context.Request.QueryString))
            End SyncLock
            context.Response.ContentType = "text/html"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Input(ByVal name As String, ByVal value As Object) As String
        Return "<INPUT TYPE=""text"" NAME=""" & name & """ VALUE=""" & value.ToString() & """>" & vbLf
    End Function

    ' The page for a request: its values, each an INPUT on a line of its own, then the status.
    Private Function Page(ByVal path As String, ByVal q As Specialized.NameValueCollection) As String
        Dim html As New StringBuilder("<HTML><BODY><FORM>" & vbLf)
        Dim code As Integer = 0
        Dim message As String = "None"
        Try
            If q("Address") IsNot Nothing Then bus.SelectDevice(q("Address"))
            Select Case path
                Case "/1wire/search.html"
                    Dim found As List(Of Device) = If(q("Conditional") = "TRUE", New List(Of Device), bus.Search(If(q("FamilyCode"), "")))
                    For i As Integer = 0 To found.Count - 1
                        html.Append(Input("Address_" & i, found(i).Rom))
                    Next
                Case "/1wire/addressdevice.html", "/1wire/matchdevice.html"
                    If path.StartsWith("/1wire/m") Then bus.Reselect()
                    If bus.Selected IsNot Nothing Then html.Append(Input("Address_0", bus.Selected.Rom))
                Case "/1wire/writeblock.html"
                    html.Append(Input("ResultData_0", bus.WriteBlock(q("Data"))))
                Case "/1wire/readpages.html"
                    For i As Integer = 0 To CInt(q("PagesToRead")) - 1
                        html.Append(Input("Page_" & i, Device.ToHex(bus.Selected.Pages(CInt(q("StartPage")) + i))))
                    Next
                Case "/1wire/readfilerecords.html"
                    For i As Integer = 0 To CInt(q("FileRecordsToRead")) - 1
                        Dim record As String = bus.Selected.FileRecord(CInt(q("StartRecord")) + i)
                        If record Is Nothing Then Throw New ArgumentException("File record not found")
                        html.Append(Input("FileRecord_" & i, record))
                    Next
                Case "/1wire/writefilerecord.html"
                    bus.Selected.Records(CInt(q("RecordNumber"))) = q("Data")
                Case "/1wire/readtemperature.html"
                    html.Append(TemperatureRow(CType(bus.Find(q("Address_Array")), DS18S20).Read(), 10))
                Case "/1wire/readds18b20.html"
                    Dim request() As String = q("DS18B20Request").Trim("{"c, "}"c).Split(","c)
                    html.Append(TemperatureRow(CType(bus.Find(request(0)), DS18B20).Read(CInt(request(1))), CInt(request(1))))
                Case "/1wire/getlock.html"
                    lockCounter += 1
                    html.Append(Input("LockID_0", 1000 + lockCounter))
                Case "/1wire/reset.html", "/1wire/powerdownbus.html"
                    bus.Reset()
                Case "/1wire/readbit.html"
                    html.Append(Input("Bit_0", 1))
                Case "/1wire/writebit.html"
                    ' Conversions finish at once, so a 1 written reads back as 1.
                    html.Append(Input("Bit_0", q("Bit")))
            End Select
        Catch ex As Exception
            ' No such device, page or record.
            code = 1
            message = ex.Message
        End Try
        html.Append("<INPUT TYPE=""hidden"" NAME=""Completed_0"" VALUE=""" & CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds) & """>" & vbLf)
        html.Append("<INPUT TYPE=""hidden"" NAME=""Exception_Code_0"" VALUE=""" & code & """ Size=""4"">" & vbLf)
        html.Append("<INPUT TYPE=""hidden"" NAME=""Exception_String_0"" VALUE=""" & message & """ Size=""80"">" & vbLf)
        Return html.Append("</FORM></BODY></HTML>").ToString()
    End Function

    Private Function TemperatureRow(ByVal value As Decimal, ByVal resolution As Integer) As String
        Return "<tr><td><INPUT TYPE=""text"" NAME=""Temperature_0"" VALUE=""" & Device.Num(value) & """></td><td>Resolution " & resolution & "</td></tr>" & vbLf
    End Function

    ' One command a line, ended by CR; every answer ends in CR.
    Private Sub ServeSerial(ByVal path As String, ByVal address As String)
        ' Apart, so that no read buffer is written back with an answer.
        Dim port As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Dim answerPort As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.ReadWrite)
        Dim line As New StringBuilder()
        Dim found As New List(Of Device)
        Dim page As Integer
        Do
            Dim c As Integer = port.ReadByte()
            If c < 0 Then
                Thread.Sleep(50)
                Continue Do
            End If
            If c <> 13 Then
                line.Append(ChrW(c))
                Continue Do
            End If
            Dim command As String = line.ToString()
            line.Clear()
            If Not command.StartsWith(address) Then Continue Do
            command = command.Substring(address.Length)
            Dim reply As String = ""
            SyncLock bus
                Try
                    Select Case If(command = "", "", command.Substring(0, 1))
                        Case "A"
                            If bus.SelectDevice(command.Substring(1)) IsNot Nothing Then reply = bus.Selected.Rom
                        Case "M"
                            If bus.Reselect() IsNot Nothing Then reply = bus.Selected.Rom
                        Case "W"
                            reply = bus.WriteBlock(command.Substring(3))
                        Case "G"
                            page = If(command.StartsWith("G,"), Convert.ToInt32(command.Substring(4, 2), 16), page + 1)
                            reply = Device.ToHex(bus.Selected.Pages(page))
                        Case "S", "F", "C"
                            If command = "S,01" Then found = bus.Search("")
                            If command.StartsWith("F") AndAlso command <> "FM" Then found = bus.Search(command.Substring(1))
                            ' No device is in alarm, so a conditional search finds none.
                            If command = "C,01" Then found = New List(Of Device)
                            If found.Count > 0 Then
                                reply = found(0).Rom
                                found.RemoveAt(0)
                            End If
                        Case "R"
                            bus.Reset()
                    End Select
                Catch ex As Exception
                    ' No device selected, or no such page: an empty answer.
                End Try
            End SyncLock
            Dim answer() As Byte = Encoding.ASCII.GetBytes(reply & vbCr)
            answerPort.Write(answer, 0, answer.Length)
            answerPort.Flush()
        Loop
    End Sub
End Module
