''' <summary>
''' Drives a 1-Wire device through the BusMaster inherited from Dallas1WireDevice, addressing it by
''' ROMId. Each public method sends a command code as hex text followed by address bytes, moves any
''' data in blocks of at most 28 bytes, then resets the bus. When lockId is Nothing, a method
''' acquires the bus lock itself and releases it in Finally. When the caller passes a lockId,
''' nothing is acquired or released, so several calls can run under one lock. Only the command block
''' carries ROMId; data blocks go with an empty ROM id, and read methods turn the gathered hex text
''' into bytes after the lock is released.
''' </summary>
Public Class DS2423
    Inherits Dallas1WireDevice

    'Constants
    Private Const PROTOCOL_WRITE_SCRATCHPAD As String = "0F"
    Private Const PROTOCOL_READ_SCRATCHPAD As String = "AA"
    Private Const PROTOCOL_COPY_SCRATCHPAD As String = "5A"
    Private Const PROTOCOL_READ_MEMORY As String = "F0"
    Private Const PROTOCOL_READ_MEMORY_PLUS_COUNTER As String = "A5"

    Public Sub New(ByVal ROMId As String, ByVal busMaster As OWInterface.BusMasterInterface)
        MyBase.New(romId, busMaster)
    End Sub

    ''' <summary>
    ''' Sends the command with address bytes TA1 and TA2, then the data as two hex characters per
    ''' byte in chunks of at most 28 bytes; for example, 40 bytes go as 28 then 12. An empty array
    ''' sends only the command. Nothing is assigned to the result, so the caller receives Nothing.
    ''' </summary>
    Public Function WriteScratchpad(ByVal TA1 As Byte, ByVal TA2 As Byte, ByVal whatToWrite() As Byte, ByVal lockId As String) As Object

        Dim lockIdReleaseFlag As Boolean
        If IsNothing(lockId) Then
            lockId = CStr(BusMaster.OW_GetLock.Data(0))
            lockIdReleaseFlag = True
        Else
            lockIdReleaseFlag = False
        End If

        Try
            BusMaster.OW_WriteBlock(PROTOCOL_WRITE_SCRATCHPAD & Hex2(TA1) & Hex2(TA2), ROMId)

            Dim bytesLeft As Integer
            bytesLeft = whatToWrite.Length

            Dim numBytes As Integer
            Dim blockToWrite As String
            Dim i As Integer
            ' rw is the offset in whatToWrite of the next chunk; it starts at 0 and grows by each
            ' chunk's size.
            Dim rw As Integer

            While bytesLeft > 0
                If bytesLeft > 28 Then
                    numBytes = 28
                    bytesLeft -= 28
                Else
                    numBytes = bytesLeft
                    bytesLeft = 0
                End If

                'Prepare the Bytes to send
                blockToWrite = ""
                For i = 0 To numBytes - 1
                    blockToWrite &= Hex2(CInt(whatToWrite(rw + i)))
                Next

                'Send the bytes
                BusMaster.OW_WriteBlock(blockToWrite, "")
                rw += numBytes
            End While

            BusMaster.OW_ResetBus()
        Finally
            If lockIdReleaseFlag = True Then BusMaster.OW_ReleaseLock()
        End Try

    End Function

    ''' <summary>
    ''' The result holds the three bytes answered for the FFFFFF filler, then the bytes read up to
    ''' the end of the 32-byte block; for example, a first byte of &amp;H05 gives 3 + 27 = 30 bytes.
    ''' </summary>
    Public Function ReadScratchpad(ByVal lockId As String) As Byte()

        Dim lockIdReleaseFlag As Boolean
        If IsNothing(lockId) Then
            lockId = CStr(BusMaster.OW_GetLock().Data(0))
            lockIdReleaseFlag = True
        Else
            lockIdReleaseFlag = False
        End If

        Dim reply As String
        Try
            reply = CStr(BusMaster.OW_WriteBlock(PROTOCOL_READ_SCRATCHPAD & "FFFFFF", ROMId).Data(0))
            ' Drops the first two hex characters, the reply for the command byte, so that
            ' Left(reply, 2) below is the first byte answered for the filler.
            reply = Right(reply, Len(reply) - 2)

            ' Only the low 5 bits of the first header byte count. For example, &H05 gives 32 - 5 = 27
            ' bytes still to read.
            Dim numBytes As Integer = 32 - (CInt("&H" & Left(reply, 2)) And 31)

            Dim bytesLeft As Integer
            bytesLeft = numBytes
            Dim curNumBytes As Integer

            'Read the memory
            While bytesLeft > 0
                If bytesLeft > 28 Then
                    curNumBytes = 28
                    bytesLeft -= 28
                Else
                    curNumBytes = bytesLeft
                    bytesLeft = 0
                End If

                ' Each pass sends two F characters per byte to read, so 27 bytes become one block
                ' of 54 F characters; the reply text is appended.
                reply &= (BusMaster.OW_WriteBlock(StrDup(curNumBytes * 2, "F"), "").Data(0))
            End While

            BusMaster.OW_ResetBus()
        Finally
            If lockIdReleaseFlag = True Then BusMaster.OW_ReleaseLock()
        End Try

        ReadScratchpad = PELLELIX_OWInterface.Hex2ByteArray(reply)

    End Function

    ''' <summary>
    ''' TA1, TA2 and ES go in the same addressed block as the command; nothing is read back and the
    ''' result is Nothing.
    ''' </summary>
    Public Function CopyScratchpad(ByVal TA1 As Byte, ByVal TA2 As Byte, ByVal ES As Byte, ByVal lockid As String) As Object
        Dim lockIdReleaseFlag As Boolean
        If IsNothing(lockid) Then
            lockid = CStr(BusMaster.OW_GetLock().Data(0))
            lockIdReleaseFlag = True
        Else
            lockIdReleaseFlag = False
        End If
        Try
            BusMaster.OW_WriteBlock(PROTOCOL_COPY_SCRATCHPAD & Hex2(TA1) & Hex2(TA2) & Hex2(ES), ROMId)
            System.Threading.Thread.Sleep(1) 'Allows the EEPROM to internally sink current that might be needed by the PUT (Parasitic Power)
            BusMaster.OW_ResetBus()
        Finally
            If lockIdReleaseFlag = True Then BusMaster.OW_ReleaseLock()
        End Try
    End Function

    ''' <summary>
    ''' The reply to the addressed command block is discarded, so the result holds only the FF-block
    ''' bytes; for example, numBytes 30 is read as 28 then 2. If numBytes is zero or negative, the
    ''' loop never runs and reply is still Nothing when it is converted.
    ''' </summary>
    Public Function ReadMemory(ByVal TA1 As Byte, ByVal TA2 As Byte, ByVal numBytes As Integer, ByVal lockid As String) As Byte()
        Dim lockIdReleaseFlag As Boolean
        If IsNothing(lockid) Then
            lockid = CStr(BusMaster.OW_GetLock().Data(0))
            lockIdReleaseFlag = True
        Else
            lockIdReleaseFlag = False
        End If
        Dim reply As String
        Try
            BusMaster.OW_WriteBlock(PROTOCOL_READ_MEMORY & Hex2(TA1) & Hex2(TA2), ROMId)

            Dim bytesLeft As Integer = numBytes
            Dim curNumBytes As Integer

            While bytesLeft > 0
                If bytesLeft > 28 Then
                    curNumBytes = 28
                    bytesLeft -= 28
                Else
                    curNumBytes = bytesLeft
                    bytesLeft = 0
                End If

                reply &= (BusMaster.OW_WriteBlock(StrDup(curNumBytes * 2, "F"), "").Data(0))
            End While

            BusMaster.OW_ResetBus()
        Finally
            If lockIdReleaseFlag = True Then BusMaster.OW_ReleaseLock()
        End Try

        ReadMemory = PELLELIX_OWInterface.Hex2ByteArray(reply)
    End Function

    Public Function ReadMemoryPlusCounter(ByVal TA1 As Byte, ByVal TA2 As Byte, ByVal lockid As String) As Byte()
        Dim lockIdReleaseFlag As Boolean
        If IsNothing(lockid) Then
            lockid = CStr(BusMaster.OW_GetLock().Data(0))
            lockIdReleaseFlag = True
        Else
            lockIdReleaseFlag = False
        End If
        Dim reply As String
        Try
            BusMaster.OW_WriteBlock(PROTOCOL_READ_MEMORY_PLUS_COUNTER & Hex2(TA1) & Hex2(TA2), ROMId)
            'Read until the end of the page plus 10 bytes for the counter

            ' Mod binds tighter than minus, so this is 32 - (TA1 Mod 32) + 10. For example, TA1 = 5
            ' gives 37 bytes, read as 28 then 9. TA1 = 0 gives 42.
            Dim bytesLeft As Integer = 32 - TA1 Mod 32 + 10
            Dim curNumBytes As Integer

            While bytesLeft > 0
                If bytesLeft > 28 Then
                    curNumBytes = 28
                    bytesLeft -= 28
                Else
                    curNumBytes = bytesLeft
                    bytesLeft = 0
                End If
                reply &= (BusMaster.OW_WriteBlock(StrDup(curNumBytes * 2, "F"), "").Data(0))
            End While

            BusMaster.OW_ResetBus()
        Finally
            If lockIdReleaseFlag = True Then BusMaster.OW_ReleaseLock()
        End Try

        'Convert the hex chars into an array of bytes
        Dim result() As Byte = PELLELIX_OWInterface.Hex2ByteArray(reply)

        ' The array length equals the bytes requested, for example 37 when TA1 is 5, and the last
        ' 10 are those read past the page end.
        Return result

    End Function

End Class
