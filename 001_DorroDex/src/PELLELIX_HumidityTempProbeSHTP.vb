Public Class PELLELIX_HumidityTempProbeSHTP


    Public PrimaryDS2438 As DS2438

    Public Sub New(ByVal primaryDS2438 As DS2438)
        Me.PrimaryDS2438 = primaryDS2438
    End Sub

    Public Function getTemperature(ByVal lockid As String) As Single

        'return the temperature
        Dim releaseLock As Boolean
        If IsNothing(lockid) Then
            lockid = PrimaryDS2438.busMaster.OW_GetLock.Data(0)
            releaseLock = True
        Else
            releaseLock = False
        End If

        ' The lock is passed in so that the inner call does not release it.
        Dim temperature = PrimaryDS2438.GetTemperature(lockid)

        If releaseLock Then PrimaryDS2438.BusMaster.OW_ReleaseLock()

        Return temperature


    End Function

    Public Function getRelativeHumidity(ByVal lockid As String) As Single

        Dim releaseLock As Boolean
        If IsNothing(lockid) Then
            lockid = PrimaryDS2438.busMaster.OW_GetLock.Data(0)
            releaseLock = True
        Else
            releaseLock = False
        End If

        'Get the Temperature, which apparently you need
        Dim TemperatureSingle As Single = getTemperature(lockid)

        'Check to see if the value of the voltage, both VDD and VAD
        Dim VDDSingle As Single = PrimaryDS2438.GetVoltage(DS2438.AD_SOURCE_VDD, lockid)
        Dim VADSingle As Single = PrimaryDS2438.GetVoltage(DS2438.AD_SOURCE_VAD, lockid)

        If releaseLock Then PrimaryDS2438.BusMaster.OW_ReleaseLock()

        ' ( VAD / VDD - 0.16) / 0.0062
        Dim HumiditySingle As Single = CSng((VADSingle / VDDSingle - 0.16) / 0.0062)

        ' (HumiditySingle / (1.0546 - (0.00216 * TemperatureSingle)))
        Return (CSng(HumiditySingle / (1.0546 - (0.00216 * TemperatureSingle))))

    End Function

End Class
