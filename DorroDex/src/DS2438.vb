''' <summary>
''' Measures temperature and voltage on a 1-Wire device through the inherited BusMaster and ROMId,
''' using scratchpad page 0 as the working buffer. GetTemperature runs Convert_T, RecallMemory and
''' ReadScratchpad in that order, then decodes bytes 1 and 2. GetVoltage first rewrites the AD bit
''' of byte 0 to pick the source, then runs Convert_V, RecallMemory and ReadScratchpad and decodes
''' bytes 3 and 4. Each method acquires and releases the bus lock itself when lockId is Nothing. The
''' two measurement methods pass their lock down, so the inner calls take no second lock.
''' </summary>
Public Class DS2438
    Inherits Dallas1WireDevice

    'Command Constants
    Private Const PROTOCOL_WRITE_SCRATCHPAD As String = "4E"
    Private Const PROTOCOL_READ_SCRATCHPAD As String = "BE"
    Private Const PROTOCOL_COPY_SCRATCHPAD As String = "48"
    Private Const PROTOCOL_RECALL_MEMORY As String = "B8"
    Private Const PROTOCOL_CONVERT_T As String = "44"
    Private Const PROTOCOL_CONVERT_V As String = "B4"

    'Conversion Type Constants
    Public Const AD_SOURCE_VDD As Integer = 1
    Public Const AD_SOURCE_VAD As Integer = 0

    'Constancts that are defined for the DS2438
    Private Const CONFIG_IAD As Byte = &H1
    Private Const CONFIG_CA As Byte = &H2
    Private Const CONFIG_EE As Byte = &H4
    Private Const CONFIG_AD As Byte = &H8
    Private Const CONFIG_TB As Byte = &H10
    Private Const CONFIG_NVB As Byte = &H20
    Private Const CONFIG_ADB As Byte = &H40
    Private Const CONFIG_X As Byte = &H80

    Public Sub New(ByVal ROMId As String, ByVal busMaster As OWInterface.BusMasterInterface)
        MyBase.New(ROMId, busMaster)
    End Sub

    Public Function GetTemperature(ByVal lockid As String) As Single
        Dim releaseLock As Boolean
        Dim Scratchpad() As Byte
        Dim reply As Integer
        Dim decNum As Long
        Dim TempSingle As Single

        If IsNothing(lockid) Then
            lockid = CStr(BusMaster.OW_GetLock.Data(0))
            releaseLock = True
        Else
            releaseLock = False
        End If

        Try
            'Convert the temperature based on what was written to the scratchpad
            Convert_T(lockid)

            'Recall the Memory
            RecallMemory(&H0, lockid)

            'Read the scratchpad
            Scratchpad = ReadScratchpad(&H0, lockid)
        Finally
            If releaseLock Then BusMaster.OW_ReleaseLock()
        End Try

        'Calculate the result
        decNum = Scratchpad(2) * 256 Or Scratchpad(1)
        If decNum And &H8000 Then
            reply = -1
            decNum = (decNum Xor &HFFFF) + &H1
            decNum = decNum And &HFFFF
        Else
            reply = 1
        End If
        decNum = decNum >> 3

        'Store in a single precision data type
        TempSingle = CSng(decNum * 0.03125 * reply)
        GetTemperature = TempSingle

    End Function

    Public Function GetVoltage(ByVal ADSelect As Byte, ByVal lockid As String) As Single
        Dim releaseLock As Boolean
        Dim temp As Byte
        Dim decNum As Long
        Dim VoltageSingle As Single
        If IsNothing(lockid) Then
            lockid = CStr(BusMaster.OW_GetLock.Data(0))
            releaseLock = True
        Else
            releaseLock = False
        End If

        Try
            ' The whole page is read first and written back with only byte 0 changed, so the other
            ' bytes keep their values.
            Dim scratchPad() As Byte = ReadScratchpad(0, lockid)
            temp = scratchPad(0)
            temp = temp Or CONFIG_AD
            ' ADSelect is expected to be 0 or 1. For AD_SOURCE_VDD the mask is &HFF, so the AD bit
            ' stays set. For AD_SOURCE_VAD it is &HF7, so only the AD bit is cleared.
            temp = temp And (Not CONFIG_AD Or CByte(ADSelect * CONFIG_AD))
            scratchPad(0) = temp
            WriteScratchpad(&H0, scratchPad, lockid)
            ' Conversion starts only after the new AD setting has been written, so the source
            ' measured matches ADSelect.
            Convert_V(lockid)
            RecallMemory(&H0, lockid)
            scratchPad = ReadScratchpad(&H0, lockid)
            ' Bytes 4 and 3 form an unsigned 16-bit count in hundredths; for example, &H01 and
            ' &HF4 give 500, which is returned as 5.0.
            decNum = scratchPad(4) * 256 + scratchPad(3)
            VoltageSingle = CSng(decNum / 100)

        Finally
            If releaseLock Then BusMaster.OW_ReleaseLock()
        End Try
        Return VoltageSingle
    End Function

    Public Function WriteScratchpad(ByVal PageNumber As Byte, ByVal whatToWrite() As Byte, ByVal lockId As String) As Object
        Dim releaseLockFlag As Boolean
        If IsNothing(lockId) Then
            lockId = CStr(BusMaster.OW_GetLock().Data(0))
            releaseLockFlag = True
        Else
            releaseLockFlag = False
        End If

        Try
            ' The command, the page and the whole array, passed to Hex2, go out in one addressed
            ' block with no chunking.
            BusMaster.OW_WriteBlock(PROTOCOL_WRITE_SCRATCHPAD & Hex2(PageNumber) & Hex2(whatToWrite), ROMId)
            BusMaster.OW_ResetBus()
        Finally
            If releaseLockFlag Then BusMaster.OW_ReleaseLock()
        End Try

    End Function

    Public Function ReadScratchpad(ByVal pageNumber As Byte, ByVal lockId As String) As Byte()
        Dim releaseLockFlag As Boolean
        If IsNothing(lockId) Then
            lockId = CStr(BusMaster.OW_GetLock().Data(0))
            releaseLockFlag = True
        Else
            releaseLockFlag = False
        End If

        Dim reply As String
        Try
            ' Sends the command, the page and eight FF filler bytes (16 F characters). The first
            ' four hex characters of the reply answer the command and page and are dropped. The
            ' eight bytes left are those the measurement methods index as 0 to 4.
            reply = CStr(BusMaster.OW_WriteBlock(PROTOCOL_READ_SCRATCHPAD & Hex2(pageNumber) & "FFFFFFFFFFFFFFFF", ROMId).Data(0))
            reply = Microsoft.VisualBasic.Right(reply, Len(reply) - 4)

            BusMaster.OW_ResetBus()
        Finally
            If releaseLockFlag Then BusMaster.OW_ReleaseLock()
        End Try
        Return PELLELIX_OWInterface.Hex2ByteArray(reply)
    End Function

    Public Function CopyScratchpad(ByVal pageNumber As Byte, ByVal lockId As String) As Object
        Dim releaseLockFlag As Boolean
        If IsNothing(lockId) Then
            lockId = CStr(BusMaster.OW_GetLock().Data(0))
            releaseLockFlag = True
        Else
            releaseLockFlag = False
        End If

        Try
            BusMaster.OW_WriteBlock(PROTOCOL_COPY_SCRATCHPAD & Hex2(pageNumber), ROMId)
            ' Keeps writing a 1 bit until the value read back is non-zero; there is no count or
            ' timeout, so the call returns only once that happens.
            While BusMaster.OW_WriteBit(&H1).Data(0) = 0
            End While
            BusMaster.OW_ResetBus()
        Finally
            If releaseLockFlag Then BusMaster.OW_ReleaseLock()
        End Try
    End Function

    ''' <summary>
    ''' Both measurement methods call this with page 0 just before ReadScratchpad, so the read
    ''' returns the recalled page.
    ''' </summary>
    Public Function RecallMemory(ByVal pageNumber As Byte, ByVal lockId As String) As Object
        Dim releaseLockFlag As Boolean
        If IsNothing(lockId) Then
            lockId = CStr(BusMaster.OW_GetLock().Data(0))
            releaseLockFlag = True
        Else
            releaseLockFlag = False
        End If

        Try
            BusMaster.OW_WriteBlock(PROTOCOL_RECALL_MEMORY & Hex2(pageNumber), ROMId)
            BusMaster.OW_ResetBus()
        Finally
            If releaseLockFlag Then BusMaster.OW_ReleaseLock()
        End Try
    End Function

    Public Function Convert_T(ByVal lockId As String) As Object
        Dim releaseLockFlag As Boolean
        If IsNothing(lockId) Then
            lockId = CStr(BusMaster.OW_GetLock().Data(0))
            releaseLockFlag = True
        Else
            releaseLockFlag = False
        End If

        Try
            BusMaster.OW_WriteBlock(PROTOCOL_CONVERT_T, ROMId)
            ' Same wait as in CopyScratchpad before the bus is reset.
            While BusMaster.OW_WriteBit(&H1).Data(0) = 0

            End While
            BusMaster.OW_ResetBus()
        Finally
            If releaseLockFlag Then BusMaster.OW_ReleaseLock()
        End Try
    End Function

    Public Function Convert_V(ByVal lockId As String) As Object
        Dim releaseLockFlag As Boolean
        If IsNothing(lockId) Then
            lockId = CStr(BusMaster.OW_GetLock().Data(0))
            releaseLockFlag = True
        Else
            releaseLockFlag = False
        End If

        Try
            BusMaster.OW_WriteBlock(PROTOCOL_CONVERT_V, ROMId)
            ' Waits a fixed 10 ms instead of polling as Convert_T does.
            System.Threading.Thread.Sleep(10)
            BusMaster.OW_ResetBus()
        Finally
            If releaseLockFlag Then BusMaster.OW_ReleaseLock()
        End Try
    End Function
End Class
