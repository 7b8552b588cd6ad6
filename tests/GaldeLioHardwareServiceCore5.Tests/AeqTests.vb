''' <summary>
''' 002-11: the AEQ virtual GPO receiver (UDP port 2001), and its sending counterpart.
''' </summary>
Public Class AeqTests

    ''' <summary>
    ''' Builds a datagram from the ASCII command text followed by one byte for the line number and
    ''' one for the state. CByte throws OverflowException for values outside 0 to 255.
    ''' </summary>
    Private Shared Function Datagram(line As Integer, state As Integer) As Byte()
        Return Encoding.ASCII.GetBytes(Hardware.AeqCommand).Concat({CByte(line), CByte(state)}).ToArray()
    End Function

    <Fact>
    Public Sub DatagramsSetTheReceiversLines()
        Using service = New TestService().WithConfig({TestService.Device(HardwareDeviceTypeEnum.AeqReceiveGpo, 2)}).Start()
            Dim client = service.Connect()
            ' Only a datagram of exactly 10 bytes counts.
            TextPeer.SendUdp(2001, Datagram(9, 1).Concat({CByte(0)}).ToArray())
            TextPeer.SendUdp(2001, Datagram(200, 5))
            Assert.NotNull(client.NextEvent(2, 200, isOn:=True))
            Assert.Equal(HardwareLineStateEnum.On, client.LineState(2, 200))
            Assert.Equal(HardwareLineStateEnum.Invalid, client.LineState(2, 9))

            TextPeer.SendUdp(2001, Datagram(200, 0))
            Assert.NotNull(client.NextEvent(2, 200, isOn:=False))
            Assert.Equal(HardwareLineStateEnum.Off, client.LineState(2, 200))
        End Using
    End Sub

    <Fact>
    Public Sub TheSenderSendsItsLinesAsDatagrams()
        ' A free UDP port for the test's receiver, which the sender device is configured to send
        ' to.
        Dim aeqPort As Integer = TestService.FreePort(SocketType.Dgram)
        Dim sender = TestService.Device(HardwareDeviceTypeEnum.AeqSendGpi, 3, parameters:=New XElement("additionalParameters",
            New XElement("address", "127.0.0.1"), New XElement("port", aeqPort)))
        Using aeq = TextPeer.ListenUdp(aeqPort), service = New TestService().WithConfig({sender}).Start()
            Dim client = service.Connect()
            Assert.Equal(HardwareReturnCodeEnum.OK, client.SetLine(3, 17, HardwareLineStateEnum.Set))
            ' The received datagram is compared as ASCII text against the one built by Datagram.
            Assert.True(aeq.WaitFor(Encoding.ASCII.GetString(Datagram(17, 1))))
            Assert.Equal(HardwareReturnCodeEnum.OK, client.SetLine(3, 17, HardwareLineStateEnum.Clear))
            Assert.True(aeq.WaitFor(Encoding.ASCII.GetString(Datagram(17, 0))))
        End Using
    End Sub

End Class
