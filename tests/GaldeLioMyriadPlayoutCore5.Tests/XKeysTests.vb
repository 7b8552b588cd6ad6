''' <summary>
''' An X-keys keypad (the PIEHid32Net stand-in's) as an other device of the manager.
''' </summary>
Public Class XKeysTests

    ''' <summary>
    ''' A keypad connection as the playout's XkeysConnection makes one: it opens the keypad, and a
    ''' key going down or up triggers the key's assignment. Keys are numbered column * 8 + row.
    ''' </summary>
    Private NotInheritable Class Keypad
        Inherits OtherDeviceBase
        Implements PIEDataHandler

        Public ReadOnly Keys As New Dictionary(Of Integer, LineAssignmentBase)
        Private ReadOnly _Pressed(79) As Boolean

        Public Sub Open()
            Dim device As PIEDevice = PIEDevice.EnumeratePIE().First(Function(d) d.HidUsagePage = &HC AndAlso d.WriteLength = 36)
            Assert.Equal(0, device.SetupInterface())
            device.SetDataCallback(Me)
            device.callNever = False
        End Sub

        Public Sub HandlePIEHidData(data As Byte(), sourceDevice As PIEDevice, [error] As Integer) Implements PIEDataHandler.HandlePIEHidData
            For key As Integer = 0 To 79
                Dim pressed As Boolean = (data(3 + key \ 8) And (1 << (key Mod 8))) <> 0
                If pressed <> _Pressed(key) AndAlso Keys.ContainsKey(key) Then TriggerItemEvent(Keys(key), pressed, $"XKeys({key \ 8},{key Mod 8})")
                _Pressed(key) = pressed
            Next
        End Sub

        Protected Overrides Sub SetStatusDisplayLine(line As StatusDisplayLine, newState As HardwareLineStateEnum, pulseDuration As TimeSpan, reason As String)
        End Sub

    End Class

    <Fact>
    Public Sub AKeyPressReachesItsLineAssignment()
        Dim play As New PlayerControl(PlayerControl.ActionEnum.Play, 1)
        Dim keypad As New Keypad
        keypad.Keys(8 * 2 + 1) = play
        Dim manager As New HardwareManager
        manager.AddOtherDevice(keypad)
        Dim received As HardwareManager.OtherDeviceLineEventArgs = Nothing
        AddHandler manager.OtherDeviceLineEvent, Sub(sender, e) received = e
        keypad.Open()

        PIEDevice.EnumeratePIE()(0).SetKey(2, 1, True)
        Assert.Same(play, received?.Assignment)
        Assert.True(received.IsOn)
        Assert.Equal("XKeys(2,1)", received.SourceReference)
        PIEDevice.EnumeratePIE()(0).SetKey(2, 1, False)
        Assert.False(received.IsOn)
    End Sub

End Class
