''' <summary>
''' What every bus master and device shares: the response of a bus operation, the hex helpers and
''' the bus master base classes with their log.
''' </summary>
Public Module OWInterface

    Public Class OW_Response
        Public Data As ArrayList
        Public Exception_Code As String
        Public Exception_Description As String
        Public ResponseTime As Date
    End Class

    ' Example: 10 gives "0A".
    Public Function Hex2(ByVal value As Integer) As String
        Return Hex(value).PadLeft(2, "0"c)
    End Function

    Public Function Hex2(ByVal bytes() As Byte) As String
        Return PELLELIX_OWInterface.ByteArray2Hex(bytes)
    End Function

    ''' <summary>
    ''' The bus master as a device sees it. The HL_ reads run the device's own low-level read
    ''' unless a bus master has a faster way.
    ''' </summary>
    Public MustInherit Class BusMasterInterface
        Private logText As String = ""
        Private logLevel As Integer

        Public MustOverride Function OW_AddressDevice(ByVal Address As String) As OW_Response
        Public MustOverride Function OW_GetLock() As OW_Response
        Public MustOverride Function OW_ReleaseLock() As OW_Response
        Public MustOverride Function OW_MatchROM() As OW_Response
        Public MustOverride Function OW_PowerDownBus() As OW_Response
        Public MustOverride Function OW_ReadBit() As OW_Response
        Public MustOverride Function OW_ReadFileRecords(ByVal StartRecord As Byte, Optional ByVal RecordsToRead As Byte = 1, Optional ByVal Address As String = "") As OW_Response
        Public MustOverride Function OW_ReadPages(ByVal StartPage As Byte, Optional ByVal PagesToRead As Byte = 1, Optional ByVal Address As String = "") As OW_Response
        Public MustOverride Function OW_ResetBus() As OW_Response
        Public MustOverride Function OW_SearchROM(Optional ByVal FamilyCode As Byte = 0, Optional ByVal Conditional As Boolean = False) As OW_Response
        Public MustOverride Function OW_WriteBit(ByVal BitToWrite As Byte) As OW_Response
        Public MustOverride Function OW_WriteBlock(ByVal WhatToWrite As String, Optional ByVal Address As String = "") As OW_Response
        Public MustOverride Function OW_WriteFileRecord(ByVal RecordNumber As Byte, ByVal WhatToWrite As String, Optional ByVal Address As String = "") As OW_Response
        Public MustOverride Function ResetInterface() As Boolean

        Public Overridable Function HL_ReadTemperature(ByVal address As String, ByVal llCallback As Dallas1WireDevice.LowLevelTemperatureCallBack) As Decimal
            Return llCallback()
        End Function

        Public Overridable Function HL_ReadDS18B20Temperature(ByVal address As String, ByVal resolution As Integer, ByVal llCallback As Dallas1WireDevice.LowLevelDS18B20TemperatureCallBack) As Decimal
            Return llCallback(resolution)
        End Function

        ' Each entry is indented by two spaces a level.
        Public Sub log(ByVal whatToLog As String)
            logText &= New String(" "c, logLevel * 2) & whatToLog
        End Sub

        Public Sub incrementLogLevel()
            logLevel += 1
        End Sub

        Public Sub decrementLogLevel()
            If logLevel > 0 Then logLevel -= 1
        End Sub

        Public Sub clearLog()
            logText = ""
        End Sub

        Public Function getLog() As String
            Return logText
        End Function
    End Class

    Public MustInherit Class PELLELIX_OWInterface
        Inherits BusMasterInterface

        ' Example: "0AFF" gives {&H0A, &HFF}.
        Public Shared Function Hex2ByteArray(ByVal hexText As String) As Byte()
            Dim result(Len(hexText) \ 2 - 1) As Byte
            For i As Integer = 0 To result.Length - 1
                result(i) = Convert.ToByte(hexText.Substring(i * 2, 2), 16)
            Next
            Return result
        End Function

        ' Each hex pair becomes the Char of that code, so "41FF" gives "A" and ChrW(255).
        Public Shared Function Hex2CharArray(ByVal hexText As String) As Char()
            Return Array.ConvertAll(Hex2ByteArray(hexText), Function(b) ChrW(b))
        End Function

        Public Shared Function ByteArray2Hex(ByVal bytes() As Byte) As String
            Return BitConverter.ToString(bytes).Replace("-", "")
        End Function
    End Class

End Module
