''' <remarks>Pulse Counter on a Dallas 1-Wire 10 I/O CS Port Type device</remarks>
Public Class PELLELIX_CT1Counter
    Public primaryDS2423 As DS2423

    ''' <summary>
    ''' Has only two outcomes: "CT1" when file record (2,1) reads with Exception_Code 0, and an
    ''' empty string otherwise.
    ''' </summary>
    Public Shared Function getPELLELIXCounterType(ByVal testDS2423 As DS2423) As String
        'Check if we are talking CF1, CTP1, CT1, PS1, Or other PELLELIX Counter device
        Dim readResult = testDS2423.BusMaster.OW_ReadFileRecords(2, 1, testDS2423.ROMId)
        If CInt(readResult.Exception_Code) = 0 Then
            Return "CT1"
        Else
            Return ""
        End If
    End Function

    Public Sub New(ByVal primaryDS2423 As DS2423)
        'Set the class level chipset
        Me.primaryDS2423 = primaryDS2423
    End Sub

    Public Function getCurrentCount(ByVal lockid As String) As Long
        'Does not leave the lock unless it is the last call to the device and a lock was not passed in.

        Dim releaseLock As Boolean
        If IsNothing(lockid) Then
            lockid = CStr(primaryDS2423.BusMaster.OW_GetLock.Data(0))
            releaseLock = True
        Else
            releaseLock = False
        End If

        Dim reply As OWInterface.OW_Response
        Try
            reply = primaryDS2423.BusMaster.OW_ReadFileRecords(2, 1, primaryDS2423.ROMId)
            ' The reset ends the read before the lock is released.
            primaryDS2423.BusMaster.OW_ResetBus()
        Finally
            If releaseLock Then primaryDS2423.BusMaster.OW_ReleaseLock()
        End Try

        If CInt(reply.Exception_Code) = 0 Then
            ' Mid is 1-based, so characters 9 to 16 form an 8-digit hex count. For example,
            ' "0000012C" gives 300.
            Return CLng("&H" & Mid(CStr(reply.Data(0)), 9, 8))
        End If
        Throw New IO.IOException("CT1 counter read failed: " & reply.Exception_Description)

    End Function


End Class
