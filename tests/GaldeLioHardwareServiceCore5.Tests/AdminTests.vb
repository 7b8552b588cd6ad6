''' <summary>
''' 002-14: the admin status page and state, behind the admin password.
''' </summary>
Public Class AdminTests

    Private Const AdminPassword As String = "ADMIN_PASSWORD_PLACEHOLDER"

    <Fact>
    Public Sub TheStatusNeedsThePassword()
        Using service = New TestService().WithConfig({TestService.Vnd(1)}).Start()
            ' The reference contains HTML special characters so the test can check escaping in the
            ' page.
            Dim client = service.Connect(reference:="Studio <A>")
            client.SetLine(1, 2, HardwareLineStateEnum.Set)

            ' A wrong password gives an empty page rather than an error.
            Assert.Equal("", service.Server.AdminQueryState("wrong"))
            ' The password is accepted in lower case, so the check ignores case.
            Dim page As String = service.Server.AdminQueryState(AdminPassword.ToLower())
            Assert.StartsWith("<!DOCTYPE html><html>", page)
            ' The page shows the reference HTML-escaped, and the line set above appears as a table
            ' row.
            Assert.Contains("Studio &lt;A&gt;", page)
            Assert.Contains("<td>SetLine</td><td>VirtualNetwork 1</td><td>Line 2</td><td>Set</td>", page)

            ' With a wrong password, the state object has no client list.
            Assert.Null(service.Server.AdminQueryStateObject("wrong").Clients)
            Dim state = service.Server.AdminQueryStateObject(AdminPassword)
            ' The state object keeps the reference unescaped.
            Assert.Equal("Studio <A>", state.Clients.Single().TheirConnectionReference)
            Assert.Equal(IPAddress.Loopback, state.Clients.Single().IPEndpoint.Address)
            Assert.Equal(HardwareServerLogEntry.LogEntryTypeEnum.Register, state.ServerEvents.Single().Type)
        End Using
    End Sub

End Class
