' Drives a 1-Wire adapter over a serial port by sending short text commands and returning the
' replies wrapped in OW_Response objects. Every request is built as HA5Address, then a command
' letter and any arguments, then a carriage return, and is passed through txHA5, which writes it
' and collects the reply up to the next carriage return. OW_AddressDevice records the device it
' selected, and OW_MatchROM later re-sends that stored address. Scans repeat a follow-up command
' until the adapter answers with one character or less.
Option Strict On
Public Class HA5

    Inherits OWInterface.PELLELIX_OWInterface

    ''' <summary>
    ''' Command letters sent right after HA5Address in each request; the search paths in
    ''' OW_SearchROM write their letters ("F", "FM", "C") inline instead.
    ''' </summary>
    Private Const CMD_ADDRESS_DEVICE As String = "A"
    Private Const CMD_MATCH_DEVICE As String = "M"
    Private Const CMD_READ_FILE_RECORDS As String = "L"
    Private Const CMD_READ_PAGES As String = "G"
    Private Const CMD_RESET_BUS As String = "R"
    Private Const CMD_SEARCH As String = "S"
    Private Const CMD_WRITE_BIT As String = "B"
    Private Const CMD_WRITE_BLOCK As String = "W"
    Private Const CMD_WRITE_FILE_RECORD As String = "l"

    ''' <summary>
    ''' Prefixed to every request string, so it must be set before any command is sent.
    ''' </summary>
    Public HA5Address As String
    Private comPort As SerialPort
    Public EnableCRC As Boolean

    ''' <summary>
    ''' Written by OW_AddressDevice and read by OW_MatchROM; it stays Nothing until a device has
    ''' been addressed.
    ''' </summary>
    Private last1WireAddress As String

    Public Sub New(ByVal HA5Address As String, ByVal portName As String, ByVal baudRate As Long, ByVal enableCRC As Boolean)
        Me.HA5Address = HA5Address
        Me.EnableCRC = enableCRC
        ' CInt throws OverflowException if baudRate is outside the Integer range, so the port is
        ' never created in that case.
        comPort = New SerialPort(portName, CInt(baudRate), 0, 8, 0)
        comPort.flushComIn()
    End Sub

    Public Overrides Function OW_AddressDevice(ByVal Address As String) As OWInterface.OW_Response
        Dim whatToSend As String

        Dim owResponse As New OWInterface.OW_Response
        Dim rawResponse As String

        Dim response As ArrayList

        response = New ArrayList

        whatToSend = Me.HA5Address & CMD_ADDRESS_DEVICE & Address & Chr(13)
        rawResponse = txHA5(whatToSend)
        ' The address is stored whatever the reply was, so a later OW_MatchROM re-sends it even
        ' after a failed select.
        Me.last1WireAddress = Address
        ' Left keeps at most 16 characters, which drops the trailing carriage return; a shorter
        ' reply is kept whole.
        response.Add(Microsoft.VisualBasic.Left(rawResponse, 16))
        owResponse.Data = response
        owResponse.Exception_Code = "0"
        owResponse.Exception_Description = "None"
        owResponse.ResponseTime = Now
        Return owResponse
    End Function

    ''' <summary>
    ''' Builds a fixed success reply without any traffic on the port; OW_ReleaseLock does the same.
    ''' </summary>
    Public Overrides Function OW_GetLock() As OWInterface.OW_Response
        Dim response As New OWInterface.OW_Response
        Dim dataout As New ArrayList

        dataout.Add("1234567890")
        response.Data = dataout
        response.Exception_Code = "0"
        response.Exception_Description = "None"
        response.ResponseTime = Now
        Return response
    End Function

    Public Overrides Function OW_MatchROM() As OWInterface.OW_Response
        Dim whatToSend As String
        Dim rawResponse As String
        Dim owResponse As New OWInterface.OW_Response
        Dim data As New ArrayList
        ' If nothing was addressed yet, & turns the Nothing address into an empty string, so the
        ' command goes out with no address.
        whatToSend = Me.HA5Address & CMD_ADDRESS_DEVICE & Me.last1WireAddress & Chr(13)
        rawResponse = txHA5(whatToSend)
        ' The reply is read but discarded, so Data is always an empty list and no exception code
        ' is set.
        owResponse.Data = data
        owResponse.ResponseTime = Now
        Return owResponse
    End Function

    Public Overrides Function OW_PowerDownBus() As OWInterface.OW_Response

    End Function

    Public Overrides Function OW_ReadBit() As OWInterface.OW_Response

    End Function

    Public Overrides Function OW_ReadFileRecords(ByVal StartRecord As Byte, Optional ByVal RecordsToRead As Byte = 1, Optional ByVal Address As String = "") As OWInterface.OW_Response

    End Function

    Public Overrides Function OW_ReadPages(ByVal StartPage As Byte, Optional ByVal PagesToRead As Byte = 1, Optional ByVal Address As String = "") As OWInterface.OW_Response
        Dim whatToSend As String
        Dim whatToReSend As String


        Dim owResponse As New OWInterface.OW_Response
        Dim rawResponse As String

        Dim response As ArrayList

        Dim i As Integer

        response = New ArrayList

        If Address.Length > 0 Then
            Me.OW_AddressDevice(Address)
        End If
        ' Only the first request carries the start page; each further page is fetched with the
        ' bare command in whatToReSend.
        whatToSend = Me.HA5Address & CMD_READ_PAGES & "," & OWInterface.Hex2(1) & OWInterface.Hex2(StartPage) & Chr(13)
        whatToReSend = Me.HA5Address & CMD_READ_PAGES & Chr(13)
        rawResponse = txHA5(whatToSend)
        ' Drops the terminator at the end of the reply.
        response.Add(rawResponse.TrimEnd(Chr(13)))
        ' PagesToRead 3 gives one initial read plus two resends, so three entries; PagesToRead 0
        ' or 1 makes 1 To -1 or 1 To 0, leaving a single entry.
        For i = 1 To (PagesToRead - 1)
            rawResponse = txHA5(whatToReSend)
            response.Add(rawResponse.TrimEnd(Chr(13)))
        Next
        owResponse.Data = response
        owResponse.Exception_Code = "0"
        owResponse.Exception_Description = "None"
        owResponse.ResponseTime = Now
        Return owResponse
    End Function

    Public Overrides Function OW_ReleaseLock() As OWInterface.OW_Response
        Dim response As New OWInterface.OW_Response
        Dim dataout As New ArrayList

        dataout.Add("1234567890")
        response.Data = dataout
        response.Exception_Code = "0"
        response.Exception_Description = "None"
        response.ResponseTime = Now
        Return response
    End Function

    Public Overrides Function OW_ResetBus() As OWInterface.OW_Response
        Dim whatToSend As String

        whatToSend = Me.HA5Address & CMD_RESET_BUS & Chr(13)
        ' The reply is ignored and the function never assigns a result, so callers get Nothing.
        txHA5(whatToSend)

    End Function

    Public Overrides Function OW_SearchROM(Optional ByVal FamilyCode As Byte = 0, Optional ByVal Conditional As Boolean = False) As OWInterface.OW_Response
        Dim whatToSend As String
        Dim rawResponse As String
        Dim f As String
        Dim data As New ArrayList
        Dim owResponse As New OWInterface.OW_Response

        ' f is only assigned for a nonzero family code, and it is only read in branches that also
        ' need one.
        If FamilyCode <> 0 Then
            f = OWInterface.Hex2(FamilyCode)
        End If

        If Not Conditional Then
            If FamilyCode = 0 Then
                ' The first request opens the scan with ",01"; each later request is the bare "S"
                ' asking for the next device, until a reply of one character or less, such as an
                ' empty read from txHA5, ends the loop.
                whatToSend = Me.HA5Address & CMD_SEARCH & ",01" & Chr(13)
                Do
                    rawResponse = txHA5(whatToSend)
                    If rawResponse.Length > 1 Then
                        data.Add(Microsoft.VisualBasic.Left(rawResponse, 16))
                        whatToSend = Me.HA5Address & CMD_SEARCH & Chr(13)
                    Else
                        Exit Do
                    End If
                Loop
            Else
                ' A family-restricted scan starts with "F" plus the family code and continues with
                ' "FM".
                whatToSend = Me.HA5Address & "F" & f & Chr(13)
                Do
                    rawResponse = txHA5(whatToSend)
                    If rawResponse.Length > 1 Then
                        data.Add(Microsoft.VisualBasic.Left(rawResponse, 16))
                        whatToSend = Me.HA5Address & "FM" & Chr(13)
                    Else
                        Exit Do
                    End If
                Loop
            End If
        End If

        ' Conditional scans ignore the two branches above, and a family code here filters the
        ' replies instead of narrowing the command.
        If Conditional Then
            whatToSend = Me.HA5Address & "C,01" & Chr(13)
            Do
                rawResponse = txHA5(whatToSend)
                If rawResponse.Length > 1 Then
                    If FamilyCode > 0 Then
                        If Right(rawResponse, 2) = f Then
                            data.Add(Microsoft.VisualBasic.Left(rawResponse, 16))
                        End If
                    Else
                        data.Add(Microsoft.VisualBasic.Left(rawResponse, 16))
                    End If
                    whatToSend = Me.HA5Address & "C" & Chr(13)
                Else
                    Exit Do
                End If
            Loop
        End If

        owResponse.Data = data
        owResponse.ResponseTime = Now
        Return owResponse
    End Function

    Public Overrides Function OW_WriteBit(ByVal BitToWrite As Byte) As OWInterface.OW_Response

    End Function

    Public Overrides Function OW_WriteBlock(ByVal WhatToWrite As String, Optional ByVal Address As String = "") As OWInterface.OW_Response
        Dim whatToSend As String

        Dim owResponse As New OWInterface.OW_Response
        Dim rawResponse As String

        Dim response As ArrayList

        response = New ArrayList

        If Address.Length > 0 Then
            Me.OW_AddressDevice(Address)
        End If
        ' The length prefix counts hex pairs: "A1B2C3" gives 6 / 2 = 3. CInt rounds halves to
        ' even, so an odd length of 5 gives 2 and 7 gives 4.
        whatToSend = Me.HA5Address & CMD_WRITE_BLOCK & OWInterface.Hex2(CInt(Len(WhatToWrite) / 2)) & WhatToWrite & Chr(13)
        rawResponse = txHA5(whatToSend)
        response.Add(rawResponse.TrimEnd(Chr(13)))
        owResponse.Data = response
        owResponse.Exception_Code = "0"
        owResponse.Exception_Description = "None"
        owResponse.ResponseTime = Now
        Return owResponse
    End Function

    Public Overrides Function OW_WriteFileRecord(ByVal RecordNumber As Byte, ByVal WhatToWrite As String, Optional ByVal Address As String = "") As OWInterface.OW_Response

    End Function

    Public Overrides Function ResetInterface() As Boolean

    End Function

    ''' <summary>
    ''' Every command goes through here, so replies are unparsed raw text that callers trim or cut
    ''' themselves.
    ''' </summary>
    Private Function txHA5(ByVal whatToSend As String) As String
        Dim response As String = ""
        Dim myData As String

        comPort.tx(whatToSend)
        ' The reply starts empty, so InStr returns 0 and at least one read is always made.
        Do Until InStr(response, Chr(13)) > 0
            myData = comPort.rx
            ' An empty chunk from rx ends the wait, so the result may be partial, lacking the
            ' carriage return, or empty when the adapter sends nothing.
            If myData.Length = 0 Then
                Exit Do
            Else
                response = response & myData
            End If
        Loop
        Return response
    End Function


End Class
