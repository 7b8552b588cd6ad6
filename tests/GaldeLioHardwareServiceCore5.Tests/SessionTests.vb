''' <summary>
''' 002-2: a client session: Register, Ping, UnRegister and the time-out of a silent client.
''' </summary>
Public Class SessionTests

    Private Const AdminPassword As String = "ADMIN_PASSWORD_PLACEHOLDER"

    <Fact>
    Public Sub RegisterPingAndUnregister()
        Using service = New TestService().WithConfig({}).Start()
            Dim client = service.Connect(register:=False)
            Dim idKey As String = client.IdKey

            Assert.Equal(HardwareReturnCodeEnum.OK, client.Register("Studio A"))
            Assert.Equal(1UI, client.Handle)
            Assert.Equal(idKey, client.IdKey)
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.Ping(client.Handle))
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.UnRegister(client.Handle))

            Assert.Equal(HardwareReturnCodeEnum.NotRegistered, client.Channel.UnRegister(client.Handle))
            Assert.Equal(HardwareReturnCodeEnum.NotRegistered, client.SetLine(1, 1, HardwareLineStateEnum.Set))
        End Using
    End Sub

    <Fact>
    Public Sub RegistrationNeedsTheKeyAndAConnectionReference()
        Using service = New TestService().WithConfig({}).Start()
            Dim client = service.Connect(register:=False)
            client.Handle = 42

            Assert.Equal(HardwareReturnCodeEnum.InvalidRegistrationKey, client.Register("Studio A", "not the key"))
            Assert.Equal(HardwareReturnCodeEnum.InvalidParameter, client.Register(" "))
            Assert.Equal(42UI, client.Handle)
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Register("Studio A", "registration_key_placeholder"))
        End Using
    End Sub

    ''' <summary>
    ''' Handles count from 1 and the lowest free one is given out; registering again under the same
    ''' connection reference drops the earlier registration.
    ''' </summary>
    <Fact>
    Public Sub HandlesAreReusedAndAReRegistrationReplacesTheOldOne()
        Using service = New TestService().WithConfig({}).Start()
            Dim first = service.Connect(reference:="A")
            Dim second = service.Connect(reference:="B")
            Assert.Equal({1UI, 2UI}, {first.Handle, second.Handle})

            Assert.Equal(HardwareReturnCodeEnum.OK, first.Channel.UnRegister(first.Handle))
            Dim third = service.Connect(reference:="C")
            Assert.Equal(1UI, third.Handle)

            Dim again = service.Connect(reference:="B")
            Assert.Equal(2UI, again.Handle)
            Assert.Equal(2, service.Server.AdminQueryStateObject(AdminPassword).Clients.Count)
        End Using
    End Sub

    ''' <summary>
    ''' A client that has not been heard from for 2.5 minutes is dropped by the poll loop, which
    ''' looks every 10 seconds.
    ''' </summary>
    <Fact>
    Public Sub ASilentClientTimesOut()
        Using service = New TestService().WithConfig({}).Start()
            Dim client = service.Connect()
            Dim timedOut As New ManualResetEventSlim(False)
            AddHandler service.Server.ClientTimedOut, Sub(s, e) timedOut.Set()

            service.Server.AdminQueryStateObject(AdminPassword).Clients.Single().LastCommunicationTime = Date.Now.AddMinutes(-2.4)
            Thread.Sleep(1000)
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.Ping(client.Handle))
            service.Server.AdminQueryStateObject(AdminPassword).Clients.Single().LastCommunicationTime = Date.Now.AddMinutes(-2.6)

            Assert.True(timedOut.Wait(TimeSpan.FromSeconds(12)))
            Assert.Empty(service.Server.AdminQueryStateObject(AdminPassword).Clients)
            ' The service aborted the client's channel, so the handle is tried from another one.
            Dim other = service.Connect(register:=False)
            Assert.Equal(HardwareReturnCodeEnum.NotRegistered, other.Channel.SetHardwareLine(client.Handle, 1, 1, HardwareLineStateEnum.Set, TimeSpan.Zero))
        End Using
    End Sub

End Class
