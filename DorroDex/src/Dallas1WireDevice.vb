''' <summary>
''' Base of every 1-Wire device driver: its ROM id and the bus master it is reached through.
''' </summary>
Public MustInherit Class Dallas1WireDevice
    Public ROMId As String
    Public BusMaster As OWInterface.BusMasterInterface

    Public Delegate Function LowLevelTemperatureCallBack() As Decimal
    Public Delegate Function LowLevelDS18B20TemperatureCallBack(ByVal resolution As Integer) As Decimal

    Public Sub New(ByVal ROMId As String, ByVal busMaster As OWInterface.BusMasterInterface)
        Me.ROMId = ROMId
        Me.BusMaster = busMaster
    End Sub
End Class
