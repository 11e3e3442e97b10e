''' <summary>
''' Turns a DS2438's temperature and two voltage readings into a relative humidity value;
''' getTemperature can also be called on its own. getRelativeHumidity takes one lock, or uses the
''' caller's, and hands it to getTemperature and both GetVoltage calls, so none of them acquires
''' another.
''' </summary>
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

        Dim temperature As Single
        Try
            temperature = PrimaryDS2438.GetTemperature(lockid)
        Finally
            If releaseLock Then PrimaryDS2438.BusMaster.OW_ReleaseLock()
        End Try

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

        ' The formula runs after the lock is released. For example, VAD 2.0, VDD 5.0 and
        ' temperature 25 give (0.4 - 0.16) / 0.0062 ≈ 38.71, then 38.71 / (1.0546 - 0.054) = 38.71
        ' / 1.0006 ≈ 38.69. A VDD of 0 gives infinity or NaN in Single division rather than an
        ' exception.
        Dim TemperatureSingle, VDDSingle, VADSingle As Single
        Try
            'Get the Temperature, which apparently you need
            TemperatureSingle = getTemperature(lockid)

            'Check to see if the value of the voltage, both VDD and VAD
            VDDSingle = PrimaryDS2438.GetVoltage(DS2438.AD_SOURCE_VDD, lockid)
            VADSingle = PrimaryDS2438.GetVoltage(DS2438.AD_SOURCE_VAD, lockid)
        Finally
            If releaseLock Then PrimaryDS2438.BusMaster.OW_ReleaseLock()
        End Try

        ' ( VAD / VDD - 0.16) / 0.0062
        Dim HumiditySingle As Single = CSng((VADSingle / VDDSingle - 0.16) / 0.0062)

        ' (HumiditySingle / (1.0546 - (0.00216 * TemperatureSingle)))
        Return (CSng(HumiditySingle / (1.0546 - (0.00216 * TemperatureSingle))))

    End Function

End Class
