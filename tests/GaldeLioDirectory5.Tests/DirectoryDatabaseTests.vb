''' <summary>
''' The directory on the SQL Server stand-in, opened as the playout program opens it: the
''' database is created on first open.
''' </summary>
Public Class DirectoryDatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' The server is created before the directory. Each test gets its own instance of the class, so
    ''' every test starts on a newly created database.
    ''' </summary>
    Private ReadOnly _Server As New StandInServer
    ''' <summary>
    ''' The product name given here appears as the application name on the events this directory
    ''' writes.
    ''' </summary>
    Private ReadOnly _Directory As New DirectoryDatabase(New ProductInfo("Evaluation", "EVAL", "Directory Tests", 10105))

    Public Sub New()
        _Directory.SqlConnectionSettings = New SqlConnectionSettings(_Server.ConnectionString())
        ' The constructor blocks on the async open because it cannot await. The test fails at
        ' construction if the database cannot be opened or created.
        Assert.True(_Directory.OpenDefaultDatabaseAsync(True).Result)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The directory is closed before the server it connects to is disposed.
        _Directory.CloseDatabaseAsync(True).Wait()
        _Server.Dispose()
    End Sub

    <Fact>
    Public Async Function ANewUserLogsInWithTheirPasswordOnly() As Task
        ' Security group 1 is the group whose permissions are checked after the login.
        Assert.True(Await _Directory.SaveContactAsync(New Contact With {.LoginName = "anna", .Name = "Anna Smith", .SecurityGroupReference = 1}, "s3cret", True))

        ' A wrong password gives Nothing rather than an exception.
        Assert.Null(Await _Directory.CheckLoginAsync("anna", "wrong", True))
        Dim anna As Contact = Await _Directory.CheckLoginAsync("anna", "s3cret", True)
        ' CheckLoginAsync only finds the contact; LoginContact is what makes it CurrentUser.
        Assert.True(_Directory.LoginContact(anna, True))
        Assert.Equal("Anna Smith", _Directory.CurrentUser.Name)
        ' The Administrators group's permissions came with the login.
        Assert.True(_Directory.CurrentUser.Permissions.IsAllowed(DirectoryPermissions.ManageContactsId))

        ' The password is kept as a salted hash.
        Dim stored As String = String.Join("|", ReadRow("SELECT [PasswordHash], [PasswordSalt] FROM [Contacts] WHERE [LoginName] = 'anna'"))
        ' Joining both columns lets one check show that the plain password appears in neither.
        Assert.DoesNotContain("s3cret", stored)
    End Function

    <Fact>
    Public Async Function AnEventIsWrittenAndReadBack() As Task
        ' The Administrator contact already exists once the database has been created.
        Dim admin As Contact = Await _Directory.ReadContactAsync("Administrator", True)
        ' An event whose ids have no registered info is still written, and it is described by its
        ' numbers as "2001/101".
        Assert.True(Await _Directory.AddEventAsync(New EventItem(2001, 101, "Studio A", EventItem.DirectoryEventStatusEnum.Normal) With {.ContactReference = admin.Reference}))
        ' Registering the area's event infos gives the next event, 2002/61, a readable
        ' description.
        Await _Directory.RegisterApplicationEventInfosAsync(SecurityLogging.ApplicationAreaEnum.MediaWall, GetType(SecurityLogging.MediaWallEventIdsEnum), True)
        Assert.True(Await _Directory.AddEventAsync(New EventItem(2002, 61, "Publish to Mixcloud", EventItem.DirectoryEventStatusEnum.Failure)))

        ' Passing 0 reads the events of all contacts, with the newest first in the result.
        Dim events As List(Of EventItem) = Await _Directory.ReadEventsAsync(0, True)
        ' The event with no contact has an empty login name. The other event gets the
        ' Administrator's login from its contact reference.
        Assert.Equal({"Published to Mixcloud|Publish to Mixcloud|Failure||Directory Tests", "2001/101|Studio A|Normal|Administrator|Directory Tests"},
                     events.Select(Function(e) $"{e.EventDescription}|{e.Details}|{e.Status}|{e.ContactLoginName}|{e.ApplicationName}"))
        ' Event times are kept in UTC and must fall within a minute of now.
        Assert.True(Math.Abs((events(0).EventDateTimeUtc - Date.UtcNow).TotalMinutes) < 1)
        ' Filtering by the Administrator's reference returns only the first event.
        Assert.Single(Await _Directory.ReadEventsAsync(admin.Reference, True))
    End Function

    <Fact>
    Public Async Function AnApplicationAreaIsRegisteredWithItsVersion() As Task
        ' An area that was never registered reports version 0.
        Assert.Equal(0F, Await _Directory.QueryRegisteredApplicationAreaVersionAsync(SecurityLogging.ApplicationAreaEnum.MyriadPlayout, True))
        Await _Directory.RegisterApplicationAreaAsync(SecurityLogging.ApplicationAreaEnum.MyriadPlayout, "Myriad Playout", 5.00081F, True)
        ' The registered version comes back as exactly the Single value that was stored.
        Assert.Equal(5.00081F, Await _Directory.QueryRegisteredApplicationAreaVersionAsync(SecurityLogging.ApplicationAreaEnum.MyriadPlayout, True))
    End Function

    Private Function ReadRow(sql As String) As Object()
        ' Reads the table directly over a connection of its own to the directory's database,
        ' bypassing DirectoryDatabase.
        Using connection As New SqlConnection(_Server.ConnectionString(_Directory.DatabaseName)), command As New SqlCommand(sql, connection)
            connection.Open()
            Using reader As SqlDataReader = command.ExecuteReader()
                ' Only the first row is used, and its values come back in the order the SELECT
                ' names the columns.
                reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                Return values
            End Using
        End Using
    End Function

End Class
