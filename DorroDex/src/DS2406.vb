''' <summary>
''' Driver for the two-channel addressable switch: status memory, channel access with CRC16, and
''' activity latch reset.
''' </summary>
Public Class DS2406
    Inherits Dallas1WireDevice


    '#Region " DS2406 Protocol and Timing Constants "

    ' Source FUNCTION Control Byte Values - The three least significant bits of
    ' the Control/status byte.  
    Public Const SOURCE_ACTIVITY_LATCH As Byte = &H2
    Public Const SOURCE_FLIP_FLOP As Byte = &H4
    Public Const SOURCE_PIO As Byte = &H6

    ' Channel Sensitivity/Data (If Control/Status byte has been changed
    ' to PIO mode).  Data/pin state is stored in the most significant bit.
    Public Const POLARITY_ZERO As Byte = &H0
    Public Const POLARITY_ONE As Byte = &H1

    ' Channel Data (if Control/status byte has been changed to channel filp-flop
    ' mode).  Data state is stored in both channels bits, if both are selected.
    Public Const CHANNEL_NONE As Byte = &H0

    ' Control/status byte channel reset mask.  TO keep the same value, for either channel
    Public Const DONT_CHANGE As Byte = &HFF

    ' Channel selection for use as bit masks.  Also used to indicated
    ' that both channels should be selected if SOURCE_FLIP_FLOP mode
    ' is selected in the Control/Status byte.
    Public Const CHANNEL_A_ONLY As Byte = &H4
    Public Const CHANNEL_B_ONLY As Byte = &H8
    Public Const CHANNEL_BOTH As Byte = &HC

    ' CRC Modes
    Public Const CRC_DISABLE As Byte = &H0
    Public Const CRC_EVERY_BYTE As Byte = &H1
    Public Const CRC_EVERY_8_BYTES As Byte = &H2
    Public Const CRC_EVERY_32_BYTES As Byte = &H3

    Private Const WRITE_STATUS_COMMAND As Byte = &H55
    Private Const READ_STATUS_COMMAND As Byte = &HAA

    ' Channel Access Constants
    Private Const CHANNEL_ACCESS_COMMAND As Byte = &HF5


    '#End Region


    ' ----------------------------------------------------------
    ' Definition and initialization of ODD_PARITY table for
    ' the computeCRC16 method.  Used for quick CRC calculation
    '
    Private ODD_PARITY As Integer() = _
            {0, 1, 1, 0, 1, 0, 0, 1, 1, 0, 0, 1, 0, 1, 1, 0}

    Public Sub New(ByVal ROMId As String, ByVal busMaster As OWInterface.BusMasterInterface)
        MyBase.New(ROMId, busMaster)
    End Sub

    Public Function ReadMemory() As String

    End Function

    Public Function ReadMemoryPages(ByVal StartPage As Int32, Optional ByVal numPages As Int32 = 1) As ArrayList
        Dim response As OWInterface.OW_Response

        If StartPage > 3 Or StartPage + numPages > 4 Then
            Throw New ArgumentOutOfRangeException("StartPage", "The DS2406 has pages 0 to 3 only.")
        End If

        With BusMaster
            ' The lock spans the page read and the bus reset, so no other bus user can interleave
            ' with them.
            .OW_GetLock()
            Try
                response = .OW_ReadPages(StartPage, numPages, ROMId)

                .OW_ResetBus()
            Finally
                .OW_ReleaseLock()
            End Try

        End With

        Return response.Data

    End Function


    Public Function ExtendedReadMemory() As String

    End Function


    Public Function WriteMemory() As String

    End Function

    Public Function WriteStatus(ByVal statusAddress As Byte, ByVal dataByte As Byte) As Byte
        Dim response As OWInterface.OW_Response

        With BusMaster
            ' Packet layout: command, address low byte, address high byte 00, data byte, then two
            ' FF read slots. The returned byte is taken from the last slot.
            response = .OW_WriteBlock(OWInterface.Hex2(WRITE_STATUS_COMMAND) & OWInterface.Hex2(statusAddress) & "00" & OWInterface.Hex2(dataByte) & "FFFF", ROMId)
        End With

        Return "&H" & Microsoft.VisualBasic.Right(response.Data(0), 2)
    End Function

    Public Function ReadStatus(ByVal statusAddress As Byte) As Byte
        Dim response As OWInterface.OW_Response
        Dim statusByte As Byte

        With BusMaster
            .log("Reading DS2406 Status Byte " & statusAddress & vbCrLf)
            .incrementLogLevel()

            ' Command, address low byte, high byte 00, then one FF slot whose reply is the status
            ' byte.
            response = .OW_WriteBlock(OWInterface.Hex2(READ_STATUS_COMMAND) & OWInterface.Hex2(statusAddress) & "00FF", ROMId)
            statusByte = "&H" & Microsoft.VisualBasic.Right(response.Data(0), 2)

            .decrementLogLevel()

            .log("Status Byte Returned: 0x" & OWInterface.Hex2(statusByte) & vbCrLf)
        End With

        Return statusByte

    End Function

    Public Function ChannelAccess(ByVal bytesToWrite() As Byte, ByVal toggleRW As Boolean, _
                                  ByVal readInitially As Boolean, ByVal CRCMode As Int32, _
                                  ByVal ChannelMode As Int32, ByVal ClearActivity As Boolean, _
                                  ByVal Interleave As Boolean) As String

        ' Ensure Channel Mode is LEGAL
        CRCMode = CRCMode And 3
        ' Only channel bits 2 to 3 survive the mask. No channel becomes channel A, so one channel
        ' is always addressed.
        ChannelMode = ChannelMode And CHANNEL_BOTH
        If ChannelMode = CHANNEL_NONE Then
            ChannelMode = CHANNEL_A_ONLY
        End If

        ' Disallow Interleave If BOTH CHANNELS are not being addressed!
        If Interleave And ChannelMode <> CHANNEL_BOTH Then
            Interleave = False
        End If

        ' Set up all variables needed to execute the command here:
        Dim crc As Integer
        Dim bytes() As Byte
        Dim packet_len As Integer

        ' first, figure out actual byte length to transmit - includes CRC's
        packet_len = bytesToWrite.Length

        If toggleRW Then
            ' With toggling, each written byte is paired with a read byte.
            packet_len = packet_len * 2
        End If

        ' increase packet len to include every CRC
        Select Case CRCMode
            Case CRC_EVERY_BYTE
                ' Each data byte is followed by two CRC bytes. Example: 2 bytes give 6.
                packet_len = packet_len * 3
            Case CRC_EVERY_8_BYTES
                ' Two CRC bytes are added per full 8 bytes, and a partial group adds none.
                ' Example: 20 becomes 20 + 4 = 24.
                packet_len = packet_len + ((packet_len >> 3) << 1)
            Case CRC_EVERY_32_BYTES
                ' Two CRC bytes are added per full 32 bytes. Example: 70 becomes 70 + 4 = 74.
                packet_len = packet_len + ((packet_len >> 5) << 1)
            Case Else
        End Select

        Dim L_Index As Integer
        Dim W_Index As Integer
        Dim x As Integer
        ' Four extra slots hold the command, control byte, reset mask and channel info byte. Data
        ' starts at index 4.
        Dim packet(packet_len + 3) As Byte
        bytes = New Byte(packet_len + 3) {}

        '+++ build the packet

        ' Channel Access Command
        packet(0) = CHANNEL_ACCESS_COMMAND
        ' The running CRC starts at seed 0 on the command byte and continues through the control
        ' byte, the reset mask and the info byte.
        crc = CRC16(CHANNEL_ACCESS_COMMAND)

        ' assemble the Channel Control Byte
        packet(1) = CRCMode Or ChannelMode Or IIf(ClearActivity, &H80, &H0) Or IIf(Interleave, &H10, &H0) Or _
                     IIf(toggleRW, &H20, &H0) Or IIf(readInitially, &H40, &H0)

        ' Channel Reset Masks
        packet(2) = DONT_CHANGE
        crc = CRC16(packet, 1, 2, crc)


        For L_Index = 3 To packet.Length - 1
            ' Every slot defaults to FF, so read positions stay FF. Only write positions are
            ' overwritten below.
            packet(L_Index) = &HFF
        Next

        W_Index = 4

        ' look at the two Reset Mask bytes to determine In and Out Section
        x = (packet(1) And &H63)
        ' Packs CRC mode (bits 0 to 1) with toggle and read-initially (control bits 5 to 6) into
        ' bits 2 to 3. Example: control &HC5 gives x = 9. Values 0 to 3 mean write only, 4 to 7
        ' toggle write first, 8 to B read only, above B toggle read first.
        x = (x >> 3 Or x) And &HF

        ' In Section
        If x < &H8 Or x > &HB Then
            Dim g As Integer

            For g = 0 To bytesToWrite.Length - 1
                If x > &HB Then
                    ' In read-first toggling, the read slot and any CRC after it come before each
                    ' write.
                    W_Index = W_Index + fixJ(g * 2 + 1, x)
                End If

                packet(W_Index) = bytesToWrite(g)

                If x < &H4 Then
                    W_Index = W_Index + fixJ(g + 1, x)
                ElseIf x < &H8 Then
                    W_Index = W_Index + fixJ(g * 2 + 1, x)
                    W_Index = W_Index + fixJ(g * 2 + 2, x)
                Else
                    W_Index = W_Index + fixJ(g * 2 + 2, x)
                End If

            Next
        End If


        ' Write the packet.  Don't worry about skipping, there should be a response
        ' value for each byte (could be 0 for a blind write though) 
        Dim response As OWInterface.OW_Response
        ' No ROM ID is passed, so callers must already hold the lock and have addressed the
        ' device, as ResetActivityLatches and readChannelInfoByte do.
        response = BusMaster.OW_WriteBlock(OWInterface.PELLELIX_OWInterface.ByteArray2Hex(packet), "")

        ' Skip the address phase bytes and compute CRC for the Control Byte and
        ' Reset bytes.

        Dim j As Short
        j = 0

        ' build byte pairs as unsigned byte to properly handle CRC16
        For L_Index = 1 To Len((response.Data(0))) Step 2
            ' Expects one hex pair per packet byte. The bytes array is sized to the packet.
            bytes(j) = "&H" & Mid(response.Data(0), L_Index, 2)
            j = j + 1
        Next

        crc = CRC16(bytes(3), crc)

        Dim outdataRead(bytesToWrite.Length) As Byte
        Dim byteCntr As Integer = 0
        Dim inIdx As Integer = 0
        Dim CRC_Pend As Boolean = False

        For L_Index = 4 To bytes.Length - 1

            If CRCMode <> CRC_DISABLE Then
                ' compute CRC on this byte
                If CRC_Pend Then
                    crc = CRC16(bytes(L_Index))
                    CRC_Pend = False
                Else
                    crc = CRC16(bytes(L_Index), crc)
                End If

                ' A byte counts as a read when reading only, on even counts when toggling read
                ' first, and on odd counts when toggling write first.
                If toggleRW = False And readInitially = True Or _
                    toggleRW = True And readInitially = True And (byteCntr And 1) = 0 Or _
                    toggleRW = True And readInitially = False And (byteCntr And 1) = 1 Then
                    ' we have done a read, save response.
                    outdataRead(inIdx) = bytes(L_Index)
                    inIdx = inIdx + 1
                End If


                byteCntr = byteCntr + 1
                ' check for CRCs on the way
                If fixJ(byteCntr, x) > 1 And CRCMode <> CRC_DISABLE Then
                    ' compute CRC for two bytes
                    crc = CRC16(bytes, L_Index + 1, 2, crc)
                    ' Steps past the two CRC bytes so they are not treated as data.
                    L_Index = L_Index + 2
                    If crc <> &HB001 Then
                        Throw New IO.IOException("Invalid CRC16 read from the DS2406.")
                    End If
                    CRC_Pend = True
                End If

            End If
        Next

        ' The whole exchange is returned as a hex string. Callers pick bytes out of it by
        ' position.
        ChannelAccess = response.Data(0)

        Return ChannelAccess

    End Function

   
    Public Function ReadPowerSupply() As Boolean
        Dim status As Byte
        Dim stat7 As Byte
        Dim result As Boolean

        ' read the status byte #7
        With BusMaster
            .log("DS2406 - Determining Power Supply Status by Examining bit 7 " & _
            "of Status Byte 7." & vbCrLf)
            .incrementLogLevel()

            ' read the PIO state by doing a READ
            status = ReadStatus(7)

            .decrementLogLevel()

            ' mask off everything but bit 7
            stat7 = status And &H80
            .log("Masking off all bits except bit 7 =  " & stat7 & vbCrLf)
            ' Bit 7 of status byte 7 is set when the Vcc pin is powered.
            If stat7 = &H80 Then
                .log("DS2406 Vcc pin is connected to suitable power supply." & vbCrLf)
                result = True
            Else
                .log("DS2406 is operating in parasitic power mode." & vbCrLf)
                result = False
            End If

        End With

        Return result

    End Function

    Public Function GetNumberOfChannels() As Integer
        Dim channelInfoByte As Byte

        channelInfoByte = GetChannelInfoByte()

        If (channelInfoByte And &H40) = 0 Then
            ' one channel.  Only if bit 6 of the channel info byte is a 0.
            Return 1
        Else
            Return 2
        End If

    End Function

    Public Function GetChannelInfoByte() As Byte
        Dim result As Byte

        With BusMaster
            .log("GetChannelInfoByte -" & vbCrLf)
            .incrementLogLevel()

            .log("Writing channel control byte 01001100 to the DS2406." & vbCrLf)

            ' The Channel Info Byte is returned by issuing a FF byte reset mask and 
            ' RW and !READ_INITIALLY is true.   This will allow reading of only the
            ' information byte.  If CRC checking is disabled in the control byte
            ' this command can be issued in a loop to read as much data as needed.

            result = readChannelInfoByte(&H4C)

            .decrementLogLevel()
            .log("ChannelInfoByte Returned: " & OWInterface.Hex2(result) & vbCrLf)

        End With

        Return result
    End Function

    ' ---------------------------------------------------------------------------
    ' Reset the Activity latch(es)
    '
    ' @return the activity latch bits (4 and 5) of the channel info byte read in the same
    '         access: 0x00 All activity latches are 0, else one or more is not 0
    '
    Public Function ResetActivityLatches() As Byte
        Dim result As String
        Dim writeData() As Byte = New Byte() {&HFF}

        BusMaster.OW_GetLock()
        Try
            BusMaster.OW_AddressDevice(ROMId)

            ' Reset Activity Latch to 0
            result = ChannelAccess(writeData, False, True, CRC_EVERY_BYTE, CHANNEL_A_ONLY, True, False)
        Finally
            BusMaster.OW_ReleaseLock()
        End Try

        ' Characters 7 to 8 are the channel info byte, as in readChannelInfoByte.
        Return CByte("&H" & Mid(result, 7, 2)) And &H30

    End Function

    ' ---------------------------------------------------------------------------
    ' Read the device's information byte
    '
    ' @return Information byte
    '
    Private Function readChannelInfoByte(ByVal ChannelControlByte As Byte) As Byte
        Dim result As String
        Dim writeData() As Byte = New Byte() {&HFF}

        BusMaster.OW_GetLock()
        Try
            BusMaster.OW_AddressDevice(ROMId)

            ' Read Status/Control info byte
            result = ChannelAccess(writeData, False, True, CRC_EVERY_BYTE, CHANNEL_A_ONLY, False, False)
        Finally
            BusMaster.OW_ReleaseLock()
        End Try


        ' Characters 7 to 8 are the fourth byte, the info byte slot after the command, control
        ' byte and reset mask.
        Return "&H" & Mid(result, 7, 2)

    End Function

    

    ''' <summary>
    ''' Returns the step to the next slot: 1 normally, 3 when a CRC pair follows the byte. Only
    ''' option_mask bits 0 to 1 (the CRC mode) are read. Mode 2 masks with 7 and mode 3 with 31.
    ''' Example: mode 2 and index 16 gives 16 And 7 = 0, so the step is 3.
    ''' </summary>
    Private Function fixJ(ByVal current_index As Integer, ByVal option_mask As Integer) As Integer
        Select Case (option_mask And 3)
            Case CRC_DISABLE
                Return 1
            Case CRC_EVERY_BYTE
                Return 3
            Case Else
                If (current_index And (8 + (24 * (option_mask And 1)) - 1)) = 0 Then
                    Return 3
                Else
                    Return 1
                End If
        End Select
    End Function

    ''' <summary>
    ''' Advances a 16-bit CRC by one byte. Nibble parity lookups replace a bit loop. The seed is the
    ''' running CRC, and a new sequence starts from 0.
    ''' </summary>
    Public Function computeCRC16(ByVal dataToCRC As Integer, ByVal seed As Integer) As Integer

        Dim entryCRC16 As Integer
        Dim entryCRC16Low As Integer
        Dim entryCRC16High As Integer

        ' EXCLUSIVE OR the byte with the CRC
        entryCRC16 = (dataToCRC Xor (seed And &HFF)) And &HFF

        ' Preserve only most significant byte
        seed = (seed And &HFFFF) >> 8

        '---------------------------------
        ' Divide task in two for speed, throughput, and efficiency.
        entryCRC16Low = entryCRC16 And &HF
        entryCRC16High = entryCRC16 >> 4

        ' XOR of the parity of the two half bytes from the ODD_PARITY table
        Dim XORval As Integer = ODD_PARITY(entryCRC16Low) Xor ODD_PARITY(entryCRC16High)

        If (XORval = 1) Then
            ' XOR with seed high byte
            seed = seed Xor &HC001
        End If

        ' Left shift entrycrc by 6 bits
        entryCRC16 = entryCRC16 << 6

        ' XOR with seed
        seed = seed Xor entryCRC16

        ' Shift previous entrycrc variable by 1 bit to left
        entryCRC16 = entryCRC16 << 1

        ' XOR with seed, and ready to return to main.
        seed = seed Xor entryCRC16

        Return seed
    End Function

    Public Function CRC16(ByVal dataToCrc As Integer) As Integer
        ' Convenience - auto initialize seed to zero.
        Return computeCRC16(dataToCrc, 0)

    End Function

    Public Function CRC16(ByVal dataToCrc As Integer, ByVal seed As Integer) As Integer

        ' Reuse code in computeCRC16 method
        Return computeCRC16(dataToCrc, seed)
    End Function

    Public Function CRC16(ByVal dataToCrc() As Byte) As Integer
        ' Defaults off = 0, len = packet.length and
        ' seed.  Principle use of this method.
        Return CRC16(dataToCrc, 0, dataToCrc.Length, 0)
    End Function

    Public Function CRC16(ByVal dataToCrc() As Byte, ByVal off As Integer, ByVal len As Integer, ByVal seed As Integer) As Integer

        ' Sequester OFF index; count from OFF to (OFF+LEN)
        ' passing seed on to the returned value of computeCRC16

        Dim i As Integer
        For i = 0 To len - 1
            ' off + len must not exceed the array length.
            seed = computeCRC16(dataToCrc(i + off), seed)
        Next

        Return seed
    End Function

    Public Function CRC16(ByVal dataToCrc() As Byte, ByVal seed As Integer) As Integer
        Return CRC16(dataToCrc, 0, dataToCrc.Length, seed)
    End Function

End Class
