' The bus masters of the 1-Wire stand-in that test.sh starts, and ROM ids from stubs/bus.txt.
Public Module Bench
    Public Const DS18S20At21_5 As String = "E50008000A6C1A10"
    Public Const DS18B20At23_0625 As String = "7C0000045B6F8A28"
    Public Const DS18B20BelowZero As String = "D20000045C7E9B28"
    Public Const AnalogOutput As String = "4A0000001F2B3C12"
    Public Const AnalogProbe As String = "5B0000002A3C4D12"
    Public Const Counter As String = "C400000003A1B21D"
    Public Const HumidityProbe As String = "8F000000C1D2E326"

    Public Function NewHA7Net() As HA7Net
        Return New HA7Net("127.0.0.1", CInt(Environment.GetEnvironmentVariable("STANDIN_HTTP_PORT")))
    End Function

    Public Function NewHA7E() As HA7E
        Return New HA7E(Environment.GetEnvironmentVariable("HA7E_PORT"))
    End Function

    Public Function NewHA5() As HA5
        Return New HA5(Environment.GetEnvironmentVariable("HA5_ADDRESS"), Environment.GetEnvironmentVariable("HA5_PORT"), 9600, False)
    End Function
End Module

' The stand-in's HA7Net with bus faults: with Noisy, the last byte of every block read back has a
' bit flipped; with ResetFails, a bus reset throws. LocksHeld counts the locks not released.
Public Class FaultyHA7Net
    Inherits HA7Net
    Public Noisy, ResetFails As Boolean
    Public LocksHeld As Integer

    Public Sub New()
        MyBase.New("127.0.0.1", CInt(Environment.GetEnvironmentVariable("STANDIN_HTTP_PORT")))
    End Sub

    Public Overrides Function OW_GetLock() As OWInterface.OW_Response
        LocksHeld += 1
        Return MyBase.OW_GetLock()
    End Function

    Public Overrides Function OW_ReleaseLock() As OWInterface.OW_Response
        LocksHeld -= 1
        Return MyBase.OW_ReleaseLock()
    End Function

    Public Overrides Function OW_ResetBus() As OWInterface.OW_Response
        If ResetFails Then Throw New IO.IOException("bus reset failed")
        Return MyBase.OW_ResetBus()
    End Function

    Public Overrides Function OW_WriteBlock(ByVal WhatToWrite As String, Optional ByVal Address As String = "") As OWInterface.OW_Response
        Dim response As OWInterface.OW_Response = MyBase.OW_WriteBlock(WhatToWrite, Address)
        Dim reply As String = CStr(response.Data(0))
        If Noisy Then response.Data(0) = reply.Remove(reply.Length - 2) & Hex2(Convert.ToByte(reply.Substring(reply.Length - 2), 16) Xor 1)
        Return response
    End Function
End Class
