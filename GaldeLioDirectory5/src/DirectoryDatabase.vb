Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

''' <summary>
''' The directory of the Myriad programs' users: the contacts, their security groups and
''' permissions, and the event log, in a database of its own on the SQL Server (its tables:
''' DirectoryDatabase.sql, built in). Which server and database is kept in the profile's
''' DirectorySettings.xml. Its windows are in DirectoryDatabase.Windows.vb.
''' </summary>
Partial Public Class DirectoryDatabase

    ''' <summary>
    ''' LoadProfile returns one of these values. NotFound means the settings file is missing. Failed
    ''' means its XML could not be parsed. SelectionCancelled means the file loaded but named no
    ''' database. Loaded means it named one.
    ''' </summary>
    Public Enum LoadSettingsResultEnum
        Loaded
        NotFound
        ''' <summary>
        ''' The settings name no database: none was chosen (see ShowLocation).
        ''' </summary>
        SelectionCancelled
        Failed
    End Enum

    ''' <summary>
    ''' SettingsFile joins this name with the profiles directory and the profile's name, so each
    ''' profile keeps its own copy of the file.
    ''' </summary>
    Public Const SettingsFileName As String = "DirectorySettings.xml"

    ''' <summary>
    ''' The debug mode at which the directory writes to the application's debug log.
    ''' </summary>
    Public Shared Property DebugMode As DebugMode = DebugMode.Off

    ''' <summary>
    ''' LoadProfile sets this, and SettingsFile reads it. Until LoadProfile runs it is "", and
    ''' Path.Combine then drops that empty part, so the file sits directly in the profiles
    ''' directory.
    ''' </summary>
    Private _ProfileName As String = ""
    ''' <summary>
    ''' The connection string of the directory's own database, or Nothing while no database is open.
    ''' Query and RunInTransaction throw InvalidOperationException when it is Nothing, and
    ''' IsDatabaseError catches that, so using a closed directory is reported like any other
    ''' database error.
    ''' </summary>
    Private _ConnectionString As String
    ''' <summary>
    ''' Receives the statistics from SendDatabaseStatisticsAsync and the counters from SendMetrics.
    ''' </summary>
    Private ReadOnly _Metrics As New Metrics
    ''' <summary>
    ''' LoginContact and AddEvent can run on thread-pool threads, so both counters are raised with
    ''' Interlocked.Increment. SendMetrics reads them and may reset them to 0.
    ''' </summary>
    Private _LoginCount As Integer
    Private _EventCount As Integer

    ''' <summary>
    ''' The directory of the product's program; nothing is read until LoadProfile and
    ''' OpenDefaultDatabaseAsync.
    ''' </summary>
    Public Sub New(productInfo As ProductInfo)
        ' ProductInfo's ApplicationName labels the metrics, and AddEvent also uses it for events
        ' that name no program.
        Me.ProductInfo = productInfo
        _Metrics.InitialiseApplicationAsync("", "", productInfo.ApplicationName)
    End Sub

    Public ReadOnly Property ProductInfo As ProductInfo

    ''' <summary>
    ''' The SQL Server that holds the directory's database.
    ''' </summary>
    Public Property SqlConnectionSettings As New SqlConnectionSettings("")
    ''' <summary>
    ''' The name is quoted into CREATE DATABASE, passed to GetDatabaseConnectionString and saved by
    ''' SaveProfile. LoadProfile replaces it with the profile's value, and ShowLocation replaces it
    ''' with the trimmed name the user typed.
    ''' </summary>
    Public Property DatabaseName As String = "MyriadDirectory"

    ''' <summary>
    ''' The contact logged in, Nothing when nobody is.
    ''' </summary>
    Public Property CurrentUser As Contact

#Region "Profile"

    Private ReadOnly Property SettingsFile As String
        Get
            ' For example, profile "Shop" maps to the Shop folder under
            ' Profiles.ProfilesDirectory, holding DirectorySettings.xml.
            Return Path.Combine(Profiles.ProfilesDirectory, _ProfileName, SettingsFileName)
        End Get
    End Property

    ''' <summary>
    ''' Reads the server and database from the profile's DirectorySettings.xml; SaveProfile writes
    ''' them back there.
    ''' </summary>
    Public Function LoadProfile(profileName As String, silent As Boolean) As LoadSettingsResultEnum
        ' The name is stored before the existence check, so even after NotFound a following
        ' SaveProfile writes into this profile's folder.
        _ProfileName = profileName
        ' On NotFound, SqlConnectionSettings and DatabaseName keep their current values: the
        ' defaults, or whatever an earlier profile loaded.
        If Not File.Exists(SettingsFile) Then Return LoadSettingsResultEnum.NotFound
        ' Only malformed XML is caught below; any other exception from reading the file passes to
        ' the caller.
        Try
            Dim settings As XElement = XElement.Load(SettingsFile)
            SqlConnectionSettings = New SqlConnectionSettings(ReadXmlValue(settings, "ConnectionString", ""))
            ' The settings are replaced one by one, so a parse failure part-way leaves the values
            ' read before it in place.
            DatabaseName = ReadXmlValue(settings, "DatabaseName", "")
        Catch ex As Xml.XmlException
            ReportError($"loading the directory settings of profile '{profileName}'", ex, silent)
            Return LoadSettingsResultEnum.Failed
        End Try
        ' A file saved while DatabaseName was "" loads back as SelectionCancelled, not Loaded, so
        ' the caller knows a database still has to be chosen.
        Return If(DatabaseName = "", LoadSettingsResultEnum.SelectionCancelled, LoadSettingsResultEnum.Loaded)
    End Function

    Public Function SaveProfile(silent As Boolean) As Boolean
        Try
            ' CreateDirectory does nothing when the profile's folder already exists, and creates
            ' it (with any missing parents) when it does not.
            Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile))
            ' Writes the same two element names that LoadProfile reads back, under a
            ' DirectorySettings root.
            Call New XElement("DirectorySettings",
                              ToXElement(SqlConnectionSettings.ConnectionString, "ConnectionString"),
                              ToXElement(DatabaseName, "DatabaseName")).Save(SettingsFile)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ReportError($"saving the directory settings of profile '{_ProfileName}'", ex, silent)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "Database"

    ''' <summary>
    ''' Opens the database, first creating it, with its Administrators group and their
    ''' Administrator who has no password yet, when the server does not have it.
    ''' </summary>
    Public Async Function OpenDefaultDatabaseAsync(silent As Boolean) As Task(Of Boolean)
        EnterMethod2(DebugMode, DatabaseName)
        ' Task.Run moves the blocking SQL calls onto a pool thread, so a UI caller stays
        ' responsive while the server is reached or the database is created.
        Dim opened As Boolean = Await Task.Run(Function() OpenDatabase(silent))
        ExitMethod2(DebugMode, If(opened, "opened", "failed"))
        Return opened
    End Function

    Private Function OpenDatabase(silent As Boolean) As Boolean
        ' This server-level string names no database; CheckDatabaseExists and CREATE DATABASE need
        ' it, because the directory's database may not exist yet.
        Dim serverConnectionString As String = SqlConnectionSettings.ConnectionString
        Try
            ' Set before CreateDatabase because creating the tables and registering events run
            ' through RunInTransaction, which needs the database's own connection string.
            _ConnectionString = GetDatabaseConnectionString(serverConnectionString, DatabaseName)
            If Not CheckDatabaseExists(serverConnectionString, DatabaseName, silent) Then CreateDatabase(serverConnectionString)
            ' A probe whose result is thrown away: it throws when the database can't be reached or
            ' has no Contacts table, so success means the tables are readable.
            Query("SELECT COUNT(*) FROM [Contacts]", Function(r) r.GetValue(0))
        Catch ex As Exception When IsDatabaseError(ex)
            ReportError($"opening the directory database '{DatabaseName}'", ex, silent)
            ' Returns the directory to its closed state, so later calls fail with "not open"
            ' instead of using a database that did not open.
            _ConnectionString = Nothing
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Creates the database and its tables, and registers the directory's own events.
    ''' </summary>
    Private Sub CreateDatabase(serverConnectionString As String)
        EnterMethod2(DebugMode, DatabaseName)
        ' CREATE DATABASE takes no parameters, so the name is quoted in brackets with each ]
        ' doubled: "My]Db" becomes [My]]Db]. It runs on the server connection outside any
        ' transaction, because SQL Server does not allow CREATE DATABASE inside one.
        Using connection As New SqlConnection(serverConnectionString),
              command As New SqlCommand($"CREATE DATABASE [{DatabaseName.Replace("]", "]]")}]", connection)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
        Dim script As String
        ' The table script is read from the resource named DirectoryDatabase.sql embedded in this
        ' assembly.
        Using reader As New StreamReader(GetType(DirectoryDatabase).Assembly.GetManifestResourceStream("DirectoryDatabase.sql"))
            script = reader.ReadToEnd()
        End Using
        RunInTransaction(Sub(t)
                             ' GO is a batch separator for tools, not T-SQL, so the script is
                             ' split at lines holding only GO; Multiline anchors ^ and $ at line
                             ' ends, and \s* also takes the \r of Windows line endings.
                             ' "A\r\nGO\r\nB\r\nGO\r\n" gives A, B and an empty tail, which the
                             ' filter drops.
                             For Each statement As String In Regex.Split(script, "^GO\s*$", RegexOptions.Multiline).Where(Function(s) s.Trim() > "")
                                 ' All batches share one transaction, so a failing batch rolls
                                 ' back every table created before it, though the empty database
                                 ' itself remains.
                                 Execute(t, statement)
                             Next
                         End Sub)
        ' The event descriptions are registered only after the tables exist, each area in a
        ' transaction of its own.
        RegisterApplicationEventInfos(EventItem.EventTypeEnum.Directory, GetType(EventItem.EventSubTypeEnum))
        RegisterApplicationEventInfos(EventItem.EventTypeEnum.Operator, GetType(EventItem.EventSubTypeEnum))
        ExitMethod2(DebugMode, "created")
    End Sub

    ''' <summary>
    ''' Forgets the database and the user logged in.
    ''' </summary>
    Public Function CloseDatabaseAsync(silent As Boolean) As Task
        ' Every query opens its own connection, so no connection is held open; closing only clears
        ' the user and the connection string.
        CurrentUser = Nothing
        _ConnectionString = Nothing
        Return Task.CompletedTask
    End Function

    Private Shared Function IsDatabaseError(ex As Exception) As Boolean
        ' InvalidOperationException covers the "not open" checks here and invalid ADO.NET states.
        ' ArgumentException covers malformed connection strings. Other exception types reach the
        ' callers unreported.
        Return TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException
    End Function

    ''' <summary>
    ''' The rows the query reads, each made by read. Parameters are given as name, value, name, value...
    ''' </summary>
    Private Function Query(Of T)(sql As String, read As Func(Of SqlDataReader, T), ParamArray parameters As Object()) As List(Of T)
        If _ConnectionString Is Nothing Then Throw New InvalidOperationException("The directory database is not open")
        Dim result As New List(Of T)
        ' A new connection for each query; ADO.NET connection pooling keeps reopening cheap.
        Using connection As New SqlConnection(_ConnectionString), command As SqlCommand = NewCommand(connection, sql, parameters)
            connection.Open()
            Using reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    ' read is called once per row while the reader sits on it, so it must copy the
                    ' values out rather than keep the reader.
                    result.Add(read(reader))
                End While
            End Using
        End Using
        ' An empty list when no row matches, which is why callers take FirstOrDefault.
        Return result
    End Function

    Private Sub RunInTransaction(action As Action(Of SqlTransaction))
        If _ConnectionString Is Nothing Then Throw New InvalidOperationException("The directory database is not open")
        Using connection As New SqlConnection(_ConnectionString)
            connection.Open()
            Using transaction As SqlTransaction = connection.BeginTransaction()
                ' When action throws, Commit is skipped and disposing the transaction rolls
                ' everything back; the exception then goes on to the caller.
                action(transaction)
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs the statements in the transaction; the first value they read, if any.
    ''' </summary>
    Private Shared Function Execute(transaction As SqlTransaction, sql As String, ParamArray parameters As Object()) As Object
        Using command As SqlCommand = NewCommand(transaction.Connection, sql, parameters)
            ' SQL Server refuses to run a command on a connection with a pending local transaction
            ' unless the command is enlisted in that transaction.
            command.Transaction = transaction
            ' ExecuteScalar returns the first column of the first row. After "INSERT ...; SELECT
            ' SCOPE_IDENTITY()" that is the new identity, as a decimal, which callers convert with
            ' CInt. It returns Nothing when no row is produced.
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Shared Function NewCommand(connection As SqlConnection, sql As String, parameters As Object()) As SqlCommand
        Dim command As New SqlCommand(sql, connection)
        ' Pairs are read two at a time: {"@A", 1, "@B", 2} adds @A and @B. An empty array runs no
        ' iterations, and an odd last element is ignored. AddWithValue infers the SQL type from
        ' each .NET value.
        For i As Integer = 0 To parameters.Length - 2 Step 2
            command.Parameters.AddWithValue(CStr(parameters(i)), parameters(i + 1))
        Next
        Return command
    End Function

#End Region

#Region "Contacts and login"

    ''' <summary>
    ''' The column order must match the ordinals 0 to 5 that ReadContacts reads.
    ''' </summary>
    Private Const ContactColumns As String = "[ContactId], [LoginName], [ContactName], [SecurityGroupId], [IsSystemAccount], [LoginCanChangePassword]"

    ''' <summary>
    ''' The contact with that login name and its own permissions; Nothing when there is none.
    ''' </summary>
    Public Function ReadContactAsync(loginName As String, silent As Boolean) As Task(Of Contact)
        ' ReadContact reports its own errors, so this task completes with Nothing rather than
        ' faulting.
        Return Task.Run(Function() ReadContact("[LoginName] = @LoginName", silent, "@LoginName", loginName))
    End Function

    Public Function ReadContactAsync(reference As Integer, silent As Boolean) As Task(Of Contact)
        Return Task.Run(Function() ReadContact("[ContactId] = @ContactId", silent, "@ContactId", reference))
    End Function

    ''' <summary>
    ''' Every contact, without permissions, by login name.
    ''' </summary>
    Friend Function ReadContactsAsync(silent As Boolean) As Task(Of List(Of Contact))
        Return Task.Run(Function()
                            Try
                                ' "1 = 1" matches every row. Permissions are not read here, one
                                ' query fewer per contact.
                                Return ReadContacts("1 = 1")
                            Catch ex As Exception When IsDatabaseError(ex)
                                ReportError("reading the contacts", ex, silent)
                                Return New List(Of Contact)
                            End Try
                        End Function)
    End Function

    Private Function ReadContact(where As String, silent As Boolean, ParamArray parameters As Object()) As Contact
        Try
            ' Login names are sorted, so if several rows matched, the first by login name is
            ' taken.
            Dim contact As Contact = ReadContacts(where, parameters).FirstOrDefault()
            ' Group reference 0 selects the permission rows that belong to the contact alone,
            ' without its group's.
            If contact IsNot Nothing Then contact.Permissions = ReadPermissions(0, contact.Reference)
            Return contact
        Catch ex As Exception When IsDatabaseError(ex)
            ReportError("reading a contact", ex, silent)
            Return Nothing
        End Try
    End Function

    Private Function ReadContacts(where As String, ParamArray parameters As Object()) As List(Of Contact)
        ' where is pasted into the SQL, so callers pass fixed text and put values in parameters.
        Return Query($"SELECT {ContactColumns} FROM [Contacts] WHERE {where} ORDER BY [LoginName]",
                     Function(r) New Contact With {.Reference = r.GetInt32(0), .LoginName = r.GetString(1), .Name = r.GetString(2),
                                                   .SecurityGroupReference = r.GetInt32(3), .IsSystemAccount = r.GetBoolean(4), .LoginCanChangePassword = r.GetBoolean(5)},
                     parameters)
    End Function

    ''' <summary>
    ''' The permissions of a security group (contactReference 0) or of a contact (securityGroupReference 0).
    ''' </summary>
    Private Function ReadPermissions(securityGroupReference As Integer, contactReference As Integer) As PermissionsList
        Dim permissions As New PermissionsList
        For Each row In Query("SELECT [PermissionId], [PermissionValue] FROM [Permissions] WHERE [SecurityGroupId] = @SecurityGroupId AND [ContactId] = @ContactId",
                              Function(r) (Id:=r.GetInt32(0), Value:=r.GetInt32(1)), "@SecurityGroupId", securityGroupReference, "@ContactId", contactReference)
            ' Each row sets one entry by permission id, so a repeated id keeps the value of the
            ' last row read.
            permissions(row.Id) = row.Value
        Next
        Return permissions
    End Function

    Private Shared Sub SavePermissions(transaction As SqlTransaction, securityGroupReference As Integer, contactReference As Integer, permissions As PermissionsList)
        ' Replaces, not merges: every row of this group and contact pair is deleted, then one row
        ' is inserted per entry. An empty list leaves the pair with no rows. Running in the
        ' caller's transaction commits the delete and the inserts together.
        Execute(transaction, "DELETE FROM [Permissions] WHERE [SecurityGroupId] = @SecurityGroupId AND [ContactId] = @ContactId",
                "@SecurityGroupId", securityGroupReference, "@ContactId", contactReference)
        For Each permission In permissions
            Execute(transaction, "INSERT INTO [Permissions] ([SecurityGroupId], [ContactId], [PermissionId], [PermissionValue]) VALUES (@SecurityGroupId, @ContactId, @PermissionId, @PermissionValue)",
                    "@SecurityGroupId", securityGroupReference, "@ContactId", contactReference, "@PermissionId", permission.Key, "@PermissionValue", permission.Value)
        Next
    End Sub

    ''' <summary>
    ''' The contact whose login name and password these are; Nothing, with a refused login in the
    ''' log, when there is none. LoginContact then logs it in.
    ''' </summary>
    Friend Function CheckLoginAsync(loginName As String, password As String, silent As Boolean) As Task(Of Contact)
        Return Task.Run(Function()
                            ' ReadContact reports its own errors and returns Nothing, which falls
                            ' through to the refused-login event below.
                            Dim contact As Contact = ReadContact("[LoginName] = @LoginName", silent, "@LoginName", loginName)
                            Try
                                ' An unknown login name and a wrong password end alike, with
                                ' Nothing and the same LoginFailed event holding the typed name.
                                If contact IsNot Nothing AndAlso IsPassword(contact.Reference, password) Then Return contact
                            Catch ex As Exception When IsDatabaseError(ex)
                                ReportError($"checking the password of '{loginName}'", ex, silent)
                                Return Nothing
                            End Try
                            ' AddEvent is called directly because this already runs on a pool
                            ' thread.
                            AddEvent(New EventItem(EventItem.EventTypeEnum.Directory, EventItem.EventSubTypeEnum.LoginFailed, loginName, EventItem.DirectoryEventStatusEnum.Failure))
                            Return Nothing
                        End Function)
    End Function

    ''' <summary>
    ''' Logs the contact in without asking for its password (the login window has checked it, or
    ''' the program logs in a user it names): it becomes CurrentUser, with its security group's
    ''' permissions under its own. False when they can't be read.
    ''' </summary>
    Public Function LoginContact(contact As Contact, silent As Boolean) As Boolean
        EnterMethod2(DebugMode, contact.LoginName)
        Try
            ' The group's permissions are read first and the contact's own are laid over them, so
            ' the contact's value wins for any shared id. Group {5: 1}, own {5: 0, 7: 1} gives {5:
            ' 0, 7: 1}.
            Dim permissions As PermissionsList = ReadPermissions(contact.SecurityGroupReference, 0)
            For Each permission In contact.Permissions
                permissions(permission.Key) = permission.Value
            Next
            ' From here contact.Permissions holds the merged list, not only the contact's own
            ' entries.
            contact.Permissions = permissions
        Catch ex As Exception When IsDatabaseError(ex)
            ReportError($"logging in '{contact.LoginName}'", ex, silent)
            ExitMethod2(DebugMode, "failed")
            Return False
        End Try
        ' CurrentUser is set only once the permissions were read, so a failed login leaves the
        ' previous user in place.
        CurrentUser = contact
        Threading.Interlocked.Increment(_LoginCount)
        ' The login event is written on a pool thread without waiting; a failure to write it
        ' reaches only the debug log.
        AddEventAsync(New EventItem(EventItem.EventTypeEnum.Directory, EventItem.EventSubTypeEnum.Login, "", EventItem.DirectoryEventStatusEnum.OK) With {.ContactReference = contact.Reference})
        ExitMethod2(DebugMode, "logged in")
        Return True
    End Function

    Public Async Function LogoutAsync(silent As Boolean) As Task
        Dim contact As Contact = CurrentUser
        ' Nobody logged in means no Logout event.
        If contact Is Nothing Then Return
        ' Cleared before the event is written, so the user is logged out even when writing the
        ' event fails.
        CurrentUser = Nothing
        Await AddEventAsync(New EventItem(EventItem.EventTypeEnum.Directory, EventItem.EventSubTypeEnum.Logout, "", EventItem.DirectoryEventStatusEnum.OK) With {.ContactReference = contact.Reference})
    End Function

    Friend Function CurrentUserCan(permissionId As Integer) As Boolean
        ' With nobody logged in, every permission check is False.
        Return CurrentUser IsNot Nothing AndAlso CurrentUser.Permissions.IsAllowed(permissionId)
    End Function

    ''' <summary>
    ''' Adds the contact (setting its Reference) or updates it, with its own permissions. With a
    ''' newPassword (not Nothing) that becomes its password. False (reported) when it can't be
    ''' saved, as when its login name is taken.
    ''' </summary>
    Friend Function SaveContactAsync(contact As Contact, newPassword As String, silent As Boolean) As Task(Of Boolean)
        Return Task.Run(Function()
                            ' The local copy receives the new identity; contact.Reference changes
                            ' only after the commit, so a failed insert leaves it 0 and saving
                            ' again inserts again.
                            Dim reference As Integer = contact.Reference
                            Try
                                RunInTransaction(Sub(t)
                                                     ' The same pairs serve the INSERT and the UPDATE;
                                                     ' the update appends @ContactId to them.
                                                     Dim values As Object() = {"@LoginName", contact.LoginName, "@ContactName", contact.Name, "@SecurityGroupId", contact.SecurityGroupReference,
                                                                               "@IsSystemAccount", contact.IsSystemAccount, "@LoginCanChangePassword", contact.LoginCanChangePassword}
                                                     If reference = 0 Then
                                                         reference = CInt(Execute(t, "INSERT INTO [Contacts] ([LoginName], [ContactName], [SecurityGroupId], [IsSystemAccount], [LoginCanChangePassword]) " &
                                                                                     "VALUES (@LoginName, @ContactName, @SecurityGroupId, @IsSystemAccount, @LoginCanChangePassword); SELECT SCOPE_IDENTITY()", values))
                                                     Else
                                                         Execute(t, "UPDATE [Contacts] SET [LoginName] = @LoginName, [ContactName] = @ContactName, [SecurityGroupId] = @SecurityGroupId, " &
                                                                    "[IsSystemAccount] = @IsSystemAccount, [LoginCanChangePassword] = @LoginCanChangePassword WHERE [ContactId] = @ContactId",
                                                                 values.Concat({"@ContactId", reference}).ToArray())
                                                     End If
                                                     ' Nothing keeps the stored hash. "" is a real value
                                                     ' and would store the hash of an empty password;
                                                     ' ContactView therefore passes Nothing when its
                                                     ' password box is empty.
                                                     If newPassword IsNot Nothing Then SavePassword(t, reference, newPassword)
                                                     ' Group 0 marks these rows as the contact's own
                                                     ' permissions, replaced as a whole inside the same
                                                     ' transaction.
                                                     SavePermissions(t, 0, reference, contact.Permissions)
                                                 End Sub)
                            Catch ex As Exception When IsDatabaseError(ex)
                                ReportError($"saving contact '{contact.LoginName}'", ex, silent)
                                Return False
                            End Try
                            contact.Reference = reference
                            Return True
                        End Function)
    End Function

    ''' <summary>
    ''' Changes the password of the user logged in, when oldPassword is theirs.
    ''' </summary>
    Friend Function ChangeCurrentUserPasswordAsync(oldPassword As String, newPassword As String) As Task(Of Boolean)
        ' Read on the calling thread before Task.Run, so a logout meanwhile can't change which
        ' contact is updated.
        Dim reference As Integer = CurrentUser.Reference
        Return Task.Run(Function()
                            Try
                                ' A wrong old password returns False without a message or an
                                ' event.
                                If Not IsPassword(reference, oldPassword) Then Return False
                                RunInTransaction(Sub(t) SavePassword(t, reference, newPassword))
                            Catch ex As Exception When IsDatabaseError(ex)
                                ReportError("changing the password", ex, False)
                                Return False
                            End Try
                            ' The PasswordChanged event is written only after the commit.
                            AddEvent(New EventItem(EventItem.EventTypeEnum.Directory, EventItem.EventSubTypeEnum.PasswordChanged, "", EventItem.DirectoryEventStatusEnum.OK) With {.ContactReference = reference})
                            Return True
                        End Function)
    End Function

    ''' <summary>
    ''' True when this is the contact's password; a contact without one (an empty hash) takes "".
    ''' </summary>
    Private Function IsPassword(contactReference As Integer, password As String) As Boolean
        ' With no matching row, FirstOrDefault gives the default tuple, whose Hash is Nothing.
        Dim stored = Query("SELECT [PasswordHash], [PasswordSalt] FROM [Contacts] WHERE [ContactId] = @ContactId",
                           Function(r) (Hash:=r.GetString(0), Salt:=r.GetString(1)), "@ContactId", contactReference).FirstOrDefault()
        If stored.Hash Is Nothing Then Return False
        ' An empty hash accepts only "". Otherwise the typed password is hashed again with the
        ' stored salt and the texts are compared, so the same password and salt must always yield
        ' the same hash.
        Return If(stored.Hash = "", password = "", stored.Hash = HashPassword(password, stored.Salt))
    End Function

    ''' <summary>
    ''' Stores the password as its hash with a new random salt.
    ''' </summary>
    Private Shared Sub SavePassword(transaction As SqlTransaction, contactReference As Integer, password As String)
        ' VB array bounds are inclusive, so salt(15) holds 16 bytes, which become 24 Base64
        ' characters.
        Dim salt(15) As Byte
        Using random As New RNGCryptoServiceProvider
            random.GetBytes(salt)
        End Using
        ' Every save draws a new salt, so one password saved twice gives two different hashes.
        Dim saltText As String = Convert.ToBase64String(salt)
        Execute(transaction, "UPDATE [Contacts] SET [PasswordHash] = @PasswordHash, [PasswordSalt] = @PasswordSalt WHERE [ContactId] = @ContactId",
                "@PasswordHash", HashPassword(password, saltText), "@PasswordSalt", saltText, "@ContactId", contactReference)
    End Sub

    Private Shared Function HashPassword(password As String, salt As String) As String
        ' PBKDF2 (Rfc2898DeriveBytes, HMAC-SHA1 with this constructor) runs 10000 iterations over
        ' the password and the decoded salt; 32 bytes come out as 44 Base64 characters.
        Using pbkdf2 As New Rfc2898DeriveBytes(password, Convert.FromBase64String(salt), 10000)
            Return Convert.ToBase64String(pbkdf2.GetBytes(32))
        End Using
    End Function

#End Region

#Region "Security groups"

    ''' <summary>
    ''' The security groups with their permissions, by name.
    ''' </summary>
    Friend Function ReadSecurityGroupsAsync(silent As Boolean) As Task(Of List(Of SecurityGroupViewModel))
        Return Task.Run(Function()
                            Try
                                Dim groups = Query("SELECT [SecurityGroupId], [GroupName] FROM [SecurityGroups] ORDER BY [GroupName]",
                                                   Function(r) New SecurityGroupViewModel With {.Reference = r.GetInt32(0), .Name = r.GetString(1)})
                                ' One more query per group; groups are listed by name.
                                groups.ForEach(Sub(g) g.GroupPermissions = ReadPermissions(g.Reference, 0))
                                Return groups
                            Catch ex As Exception When IsDatabaseError(ex)
                                ReportError("reading the security groups", ex, silent)
                                ' On error the list is empty, so, for example, ContactView's group
                                ' list shows no groups.
                                Return New List(Of SecurityGroupViewModel)
                            End Try
                        End Function)
    End Function

    ''' <summary>
    ''' Adds the group (setting its Reference) or updates it, with its permissions.
    ''' </summary>
    Friend Function SaveSecurityGroupAsync(group As SecurityGroupViewModel, silent As Boolean) As Task(Of Boolean)
        Return Task.Run(Function()
                            Dim reference As Integer = group.Reference
                            Try
                                RunInTransaction(Sub(t)
                                                     If reference = 0 Then
                                                         ' The new group's identity comes back from
                                                         ' SCOPE_IDENTITY through Execute.
                                                         reference = CInt(Execute(t, "INSERT INTO [SecurityGroups] ([GroupName]) VALUES (@GroupName); SELECT SCOPE_IDENTITY()", "@GroupName", group.Name))
                                                     Else
                                                         Execute(t, "UPDATE [SecurityGroups] SET [GroupName] = @GroupName WHERE [SecurityGroupId] = @SecurityGroupId", "@GroupName", group.Name, "@SecurityGroupId", reference)
                                                     End If
                                                     ' Contact 0 marks these rows as the group's
                                                     ' permissions, replaced within the same transaction.
                                                     SavePermissions(t, reference, 0, group.GroupPermissions)
                                                 End Sub)
                            Catch ex As Exception When IsDatabaseError(ex)
                                ReportError($"saving security group '{group.Name}'", ex, silent)
                                Return False
                            End Try
                            ' Reference and IsEdited change only after the commit, so a group that
                            ' failed to save keeps IsEdited and is picked up by
                            ' ShowSettingsAsync's IsEdited filter next time.
                            group.Reference = reference
                            group.IsEdited = False
                            Return True
                        End Function)
    End Function

#End Region

#Region "Event log"

    ''' <summary>
    ''' Writes the event to the log, with the program's name. False (in the debug log) when it can't.
    ''' </summary>
    Public Function AddEventAsync(item As EventItem) As Task(Of Boolean)
        ' The task runs AddEvent on a pool thread; AddEvent reports its own errors and returns
        ' False.
        Return Task.Run(Function() AddEvent(item))
    End Function

    Private Function AddEvent(item As EventItem) As Boolean
        ' Fills the item itself in place, only when no program name was given.
        If item.ApplicationName = "" Then item.ApplicationName = ProductInfo.ApplicationName
        Try
            ' The new EventId is written back into item.Reference. A Nothing Details is stored as
            ' "", and the status as its integer value.
            RunInTransaction(Sub(t) item.Reference = CInt(Execute(t, "INSERT INTO [Events] ([EventDateTimeUtc], [EventType], [EventSubType], [Details], [EventStatus], [ContactId], [ApplicationName]) " &
                                                                     "VALUES (@EventDateTimeUtc, @EventType, @EventSubType, @Details, @EventStatus, @ContactId, @ApplicationName); SELECT SCOPE_IDENTITY()",
                                                                  "@EventDateTimeUtc", item.EventDateTimeUtc, "@EventType", item.EventType, "@EventSubType", item.EventSubType, "@Details", If(item.Details, ""),
                                                                  "@EventStatus", CInt(item.Status), "@ContactId", item.ContactReference, "@ApplicationName", item.ApplicationName)))
        Catch ex As Exception When IsDatabaseError(ex)
            ' Always silent, so a failure to log an event never shows a message box.
            ReportError("adding an event to the directory", ex, True)
            Return False
        End Try
        ' Counts only events actually written.
        Threading.Interlocked.Increment(_EventCount)
        Return True
    End Function

    ''' <summary>
    ''' The latest events (1000 at most), newest first, of the contact or (contactReference 0) of everybody.
    ''' </summary>
    Friend Function ReadEventsAsync(contactReference As Integer, silent As Boolean) As Task(Of List(Of EventItem))
        Return Task.Run(Function()
                            Try
                                ' Takes at most 1000 rows, newest EventId first. The LEFT JOINs
                                ' keep events whose contact or description is missing, and ISNULL
                                ' turns those into "". @ContactId 0 makes the WHERE match every
                                ' event.
                                Return Query("SELECT TOP 1000 e.[EventId], e.[EventDateTimeUtc], e.[EventType], e.[EventSubType], e.[Details], e.[EventStatus], e.[ContactId], e.[ApplicationName], " &
                                             "ISNULL(c.[LoginName], ''), ISNULL(a.[EventDescription], '') FROM [Events] e " &
                                             "LEFT JOIN [Contacts] c ON c.[ContactId] = e.[ContactId] " &
                                             "LEFT JOIN [ApplicationEvents] a ON a.[AppAreaId] = e.[EventType] AND a.[EventId] = e.[EventSubType] " &
                                             "WHERE @ContactId = 0 OR e.[ContactId] = @ContactId ORDER BY e.[EventId] DESC",
                                             Function(r) New EventItem With {
                                                 .Reference = r.GetInt32(0), .EventDateTimeUtc = Date.SpecifyKind(r.GetDateTime(1), DateTimeKind.Utc),
                                                 .EventType = r.GetInt32(2), .EventSubType = r.GetInt32(3), .Details = r.GetString(4),
                                                 .Status = CType(r.GetInt32(5), EventItem.DirectoryEventStatusEnum), .ContactReference = r.GetInt32(6),
                                                 .ApplicationName = r.GetString(7), .ContactLoginName = r.GetString(8),
                                                 .EventDescription = If(r.GetString(9) = "", $"{r.GetInt32(2)}/{r.GetInt32(3)}", r.GetString(9))},
                                             "@ContactId", contactReference)
                            Catch ex As Exception When IsDatabaseError(ex)
                                ReportError("reading the directory's events", ex, silent)
                                Return New List(Of EventItem)
                            End Try
                        End Function)
    End Function

    ''' <summary>
    ''' Logs that the program (info: its title and version) closed.
    ''' </summary>
    Public Function LogApplicationClosedAsync(info As ApplicationServices.AssemblyInfo) As Task(Of Boolean)
        ' Title and version form the Details. The closing event carries contact 0 when nobody is
        ' logged in.
        Return AddEventAsync(New EventItem(EventItem.EventTypeEnum.Directory, EventItem.EventSubTypeEnum.ApplicationClosed, $"{info.Title} {info.Version}",
                                           EventItem.DirectoryEventStatusEnum.OK) With {.ContactReference = If(CurrentUser?.Reference, 0)})
    End Function

#End Region

#Region "Application areas"

    ''' <summary>
    ''' The version the area was last registered with; 0 when it is not registered (or can't be read).
    ''' </summary>
    Public Function QueryRegisteredApplicationAreaVersionAsync(appAreaId As Integer, silent As Boolean) As Task(Of Single)
        Return Task.Run(Function()
                            Try
                                ' An area that is not registered reads no row, and FirstOrDefault
                                ' gives 0 for Single. Convert.ToSingle accepts whatever numeric
                                ' type the column returns.
                                Return Query("SELECT [AreaVersion] FROM [ApplicationAreas] WHERE [AppAreaId] = @AppAreaId",
                                             Function(r) Convert.ToSingle(r.GetValue(0)), "@AppAreaId", appAreaId).FirstOrDefault()
                            Catch ex As Exception When IsDatabaseError(ex)
                                ReportError($"reading the registration of application area {appAreaId}", ex, silent)
                                Return 0.0F
                            End Try
                        End Function)
    End Function

    ''' <summary>
    ''' Registers the area, or its new name and version. The registrations throw what goes wrong
    ''' to the caller, which reports it.
    ''' </summary>
    Public Function RegisterApplicationAreaAsync(appAreaId As Integer, areaName As String, version As Single, silent As Boolean) As Task
        ' No Try here: a database error faults the returned task, and the caller sees it on
        ' awaiting.
        Return Task.Run(Sub() RunInTransaction(Sub(t)
                                                   ' Delete then insert, in one transaction, acts as an
                                                   ' insert-or-replace for the area.
                                                   Execute(t, "DELETE FROM [ApplicationAreas] WHERE [AppAreaId] = @AppAreaId", "@AppAreaId", appAreaId)
                                                   Execute(t, "INSERT INTO [ApplicationAreas] ([AppAreaId], [AreaName], [AreaVersion]) VALUES (@AppAreaId, @AreaName, @AreaVersion)",
                                                           "@AppAreaId", appAreaId, "@AreaName", areaName, "@AreaVersion", version)
                                               End Sub))
    End Function

    ''' <summary>
    ''' Registers the events of the area: the values of the enum eventsEnum, with their descriptions.
    ''' </summary>
    Public Function RegisterApplicationEventInfosAsync(appAreaId As Integer, eventsEnum As Type, silent As Boolean) As Task
        Return Task.Run(Sub() RegisterApplicationEventInfos(appAreaId, eventsEnum))
    End Function

    Private Sub RegisterApplicationEventInfos(appAreaId As Integer, eventsEnum As Type)
        RunInTransaction(Sub(t)
                             ' Each registration replaces all of the area's event rows, so values
                             ' dropped from the enum disappear from the table.
                             Execute(t, "DELETE FROM [ApplicationEvents] WHERE [AppAreaId] = @AppAreaId", "@AppAreaId", appAreaId)
                             For Each value As [Enum] In [Enum].GetValues(eventsEnum)
                                 ' Convert.ToInt32 of an enum value gives its underlying number,
                                 ' which is matched against EventSubType when events are read.
                                 Execute(t, "INSERT INTO [ApplicationEvents] ([AppAreaId], [EventId], [EventDescription]) VALUES (@AppAreaId, @EventId, @EventDescription)",
                                         "@AppAreaId", appAreaId, "@EventId", Convert.ToInt32(value), "@EventDescription", EnumDescription(value))
                             Next
                         End Sub)
    End Sub

    Public Function RegisterApplicationPermissionInfosAsync(permissions As List(Of ApplicationPermissionInfo), silent As Boolean) As Task
        Return Task.Run(Sub() RunInTransaction(Sub(t)
                                                   ' Each listed permission is replaced by id, while
                                                   ' permissions not in the list keep their rows. The
                                                   ' whole list commits or rolls back together.
                                                   For Each permission In permissions
                                                       Execute(t, "DELETE FROM [ApplicationPermissions] WHERE [PermissionId] = @PermissionId", "@PermissionId", permission.PermissionId)
                                                       Execute(t, "INSERT INTO [ApplicationPermissions] ([PermissionId], [AppAreaId], [PermissionDescription]) VALUES (@PermissionId, @AppAreaId, @PermissionDescription)",
                                                               "@PermissionId", permission.PermissionId, "@AppAreaId", permission.AppAreaId, "@PermissionDescription", permission.Description)
                                                   Next
                                               End Sub))
    End Function

#End Region

#Region "Metrics"

    ''' <summary>
    ''' Records the numbers of contacts, security groups and events in the usage metrics.
    ''' </summary>
    Public Function SendDatabaseStatisticsAsync(properties As Dictionary(Of String, String), silent As Boolean) As Task
        Return Task.Run(Sub()
                            Try
                                Dim metrics As New Dictionary(Of String, Double)
                                For Each table As String In {"Contacts", "SecurityGroups", "Events"}
                                    ' The table names come from the fixed list above, so
                                    ' interpolating them is bounded to those three. COUNT(*)
                                    ' always returns one row, so First can't fail for want of
                                    ' rows. The keys are Directory.Contacts,
                                    ' Directory.SecurityGroups and Directory.Events.
                                    metrics($"Directory.{table}") = Query($"SELECT COUNT(*) FROM [{table}]", Function(r) Convert.ToDouble(r.GetValue(0))).First()
                                Next
                                _Metrics.TrackEvent("Directory.Statistics", properties, metrics)
                            Catch ex As Exception When IsDatabaseError(ex)
                                ReportError("reading the directory's statistics", ex, silent)
                            End Try
                        End Sub)
    End Function

    ''' <summary>
    ''' Records the logins and events written since the counts were last reset.
    ''' </summary>
    Public Sub SendMetrics(resetCounts As Boolean, properties As Dictionary(Of String, String))
        ' Sends the counts gathered since the last reset: logins by LoginContact and events
        ' written by AddEvent.
        _Metrics.TrackEvent("Directory.Metrics", properties, New Dictionary(Of String, Double) From {{"Directory.Logins", _LoginCount}, {"Directory.EventsAdded", _EventCount}})
        If resetCounts Then
            ' Resetting after sending makes the next call report only what happened in between.
            _LoginCount = 0
            _EventCount = 0
        End If
    End Sub

#End Region

End Class
