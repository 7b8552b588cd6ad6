''' <summary>
''' Runs the utility as a user does, mono GaldeLioMyriadUtilityCL5.exe /action=..., with the
''' machine's profiles, and the user's settings, in a ProgramData folder of the test's own.
''' </summary>
Public Module Utility

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "utilitycl5-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Function Quote(arg As String) As String
        Return If(arg.Contains(" "), $"""{arg}""", arg)
    End Function

    Public Function RunUtility(programData As String, ParamArray args As String()) As (ExitCode As Integer, Output As String)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GaldeLioMyriadUtilityCL5.exe")
        Dim info As New ProcessStartInfo("mono", String.Join(" ", {exe}.Concat(args).Select(AddressOf Quote))) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("ProgramData") = programData
        ' My.Settings (user.config) too, so that runs at the same time don't write the same file.
        info.EnvironmentVariables("XDG_DATA_HOME") = programData
        Using program As Process = Process.Start(info)
            program.StandardInput.Close()
            Dim output = program.StandardOutput.ReadToEndAsync()
            Dim errors = program.StandardError.ReadToEndAsync()
            Assert.True(program.WaitForExit(60000), "the utility did not finish")
            Return (program.ExitCode, output.Result & errors.Result)
        End Using
    End Function

    ''' <summary>
    ''' The profile's SharedSettings.xml, pointing at the server and, when given, the media folder.
    ''' </summary>
    Public Sub WriteProfile(programData As String, profileName As String, connectionString As String, Optional mediaFolder As String = Nothing)
        Dim folder As String = Path.Combine(programData, "GaldeLio", "Profiles", profileName)
        Directory.CreateDirectory(folder)
        Call New XElement("SharedSettings", New XElement("FileLocations", New XElement("SqlConnectionSettings",
            New XElement("ConnectionString", connectionString)), If(mediaFolder Is Nothing, Nothing, New XElement("Media", mediaFolder)))).Save(Path.Combine(folder, "SharedSettings.xml"))
    End Sub

    Public Sub EnableMultiProfiles(programData As String)
        Directory.CreateDirectory(Path.Combine(programData, "GaldeLio", "Profiles"))
        Call New XElement("Profiles", New XElement("IsMultiProfilesEnabled", "true")).Save(Path.Combine(programData, "GaldeLio", "Profiles", "Profiles.xml"))
    End Sub

End Module

''' <summary>
''' The SQL Server stand-in (stubs/SqlServer) with a ProgramData folder of its own (removed with
''' the data folder) holding the profile "Test" that points at it and at a media folder there.
''' </summary>
Public Class MyriadServer
    Inherits StandInServer

    Public ReadOnly Property Folder As String = Path.Combine(DataFolder, "ProgramData")
    Public ReadOnly Property MediaFolder As String = Path.Combine(DataFolder, "Media")

    Public Sub New()
        WriteProfile(Folder, "Test", ConnectionString(), MediaFolder)
    End Sub

    ''' <summary>
    ''' A Myriad database with these stations (ids 1, 2, ...), each scheduled for every hour of
    ''' the day with "Song hh" (media 1000 + hh) at minute 0, an empty advert break at minute 30
    ''' and "Tune" (media 2000) at minute 45.
    ''' </summary>
    Public Sub CreateMyriadDatabase(name As String, ParamArray stationNames As String())
        Assert.True(Databases.CreateDatabase(ConnectionString(), name, DatabaseDescription.DatabaseTypeEnum.Myriad, True))
        For id As Integer = 1 To stationNames.Length
            Execute(name, "INSERT INTO [Stations] ([StationId], [StationName]) VALUES (@p0, @p1)", id, stationNames(id - 1))
            For hour As Integer = 0 To 23
                Execute(name, "INSERT INTO [ScheduleItems] ([StationId], [HourOfDay], [Position], [ItemType], [MediaId], [ItemTitle], [Minute]) VALUES " &
                              "(@p0, @p1, 0, 0, @p2, @p3, 0), (@p0, @p1, 1, 1, 0, 'Break', 30), (@p0, @p1, 2, 0, 2000, 'Tune', 45)", id, hour, 1000 + hour, $"Song {hour:00}")
            Next
        Next
    End Sub

    Public Sub Execute(database As String, sql As String, ParamArray values As Object())
        Using connection As New SqlConnection(ConnectionString(database)), command As New SqlCommand(sql, connection)
            connection.Open()
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue($"@p{i}", values(i))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The rows of a query, each as its values joined by "|".
    ''' </summary>
    Public Function Query(database As String, sql As String, ParamArray values As Object()) As List(Of String)
        Dim rows As New List(Of String)
        Using connection As New SqlConnection(ConnectionString(database)), command As New SqlCommand(sql, connection)
            connection.Open()
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue($"@p{i}", values(i))
            Next
            Using reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    rows.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(c) Convert.ToString(reader.GetValue(c), Globalization.CultureInfo.InvariantCulture))))
                End While
            End Using
        End Using
        Return rows
    End Function

End Class
