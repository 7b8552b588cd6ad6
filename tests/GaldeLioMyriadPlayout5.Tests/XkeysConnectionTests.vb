Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports PIEHid32Net

''' <summary>
''' 006's X-keys connection on the PIEHid32Net stand-in's keypad, made and started as its
''' Application's LoadXKeysHandlerAsync does.
''' </summary>
Public Class XkeysConnectionTests

    Shared Sub New()
        ' The keypad's buttons read the playout settings through My.Application, which its start sets.
        LicensingTestSetup.UseTestRegistry()
        Dim app As Object = New Application()
        GetType(Application).GetProperty("PlayoutSettings").SetValue(app, New PlayoutSettings)
    End Sub

    <Fact>
    Public Sub AKeyPressReachesItsAction()
        Dim keypad As New XkeysConnection(PlayoutSettingsCore.ButtonsSafetyModeEnum.AllSafetyOff)
        Dim manager As New HardwareManager
        manager.AddOtherDevice(keypad)
        Dim received As HardwareManager.OtherDeviceLineEventArgs = Nothing
        AddHandler manager.OtherDeviceLineEvent, Sub(sender, e) received = e
        Assert.True(keypad.StartupASync().Wait(MixerTests.Wait))
        Assert.True(keypad.IsRunning)
        Try
            PIEDevice.EnumeratePIE()(0).SetKey(2, 0, True)
            Dim play = Assert.IsType(Of PlayerControl)(received?.Assignment)
            Assert.Equal(PlayerControl.ActionEnum.Play, play.Action)
            Assert.Equal(2, play.PlayerIndex)
        Finally
            PIEDevice.EnumeratePIE()(0).SetKey(2, 0, False)
            keypad.Shutdown()
        End Try
    End Sub

End Class
