''' <summary>
''' A Myriad database on the SQL Server (its tables: Common5's MyriadDatabase.sql), as the code
''' that works on stations and logs sees it. Once opened by name it gives the stations, each
''' station's log (with its on-air control), the locations the programs run at, the play logs and
''' the live read scripts of the profile. <see cref="MyriadDatabase"/> adds the media and the
''' database's settings.
''' </summary>
Partial Public Class MyriadDatabaseBase

    Private _ConnectionString As String
    Private ReadOnly _Logs As New Dictionary(Of Integer, MyriadLog)
    Private ReadOnly _Metrics As New Metrics.ObjectWatcher(Me)

    Protected Sub New(fileLocations As SharedSettings.FileLocationsClass)
        Me.FileLocations = fileLocations
        PlayLog = New MyriadPlayLog(Me)
        ScheduleStorage = New ScheduleStorage(Me)
    End Sub

    ''' <summary>
    ''' A live read script: a text file (HTML or plain) in the profile's Scripts folder.
    ''' </summary>
    Public Class LiveReadScriptInfo
        ''' <summary>
        ''' The script's file.
        ''' </summary>
        Public Property Reference As String
        ''' <summary>
        ''' Its name: the file's name without extension.
        ''' </summary>
        Public Property Header As String
    End Class

#Region "properties"

    Public ReadOnly Property FileLocations As SharedSettings.FileLocationsClass

    ''' <summary>
    ''' The stations last read by ReadStationInfos with updateStations (and by ReadStationInfoAsync),
    ''' by StationId.
    ''' </summary>
    Public ReadOnly Property Stations As New Dictionary(Of Integer, StationInfo)

    ''' <summary>
    ''' The database's media (MyriadDatabase.Media), for callers that hold the base class.
    ''' </summary>
    Public ReadOnly Property MediaBasic As MyriadMedia
        Get
            Return TryCast(Me, MyriadDatabase)?.Media
        End Get
    End Property

    ''' <summary>
    ''' The name of the open database; Nothing while none is open.
    ''' </summary>
    Public ReadOnly Property DatabaseName As String
        Get
            Return DatabaseDescription?.DBName
        End Get
    End Property

    ''' <summary>
    ''' The open database, as its [DatabaseInfo] describes it; Nothing while none is open.
    ''' </summary>
    Public ReadOnly Property DatabaseDescription As DatabaseDescription

    ''' <summary>
    ''' The location (GetLocationId) that this program runs at: the one whose on-air control
    ''' the station logs' OnAirControl requests and releases.
    ''' </summary>
    Public Property LocationId As Integer

    Public ReadOnly Property PlayLog As IPlayLog

    Public ReadOnly Property ScheduleStorage As ScheduleStorage

#End Region

#Region "open and close"

    ''' <summary>
    ''' Opens the database: it must be a Myriad database (it has [DatabaseInfo]). With
    ''' readStationInfos, Stations is filled.
    ''' </summary>
    Public Function OpenDatabase(databaseName As String, connectionString As String, readStationInfos As Boolean, silent As Boolean) As Boolean
        EnterMethod2(DbCoreShared.DebugMode, databaseName)
        Try
            _ConnectionString = GetDatabaseConnectionString(connectionString, databaseName)
            Using connection As SqlConnection = GetNewDbConnection(), command As New SqlCommand("SELECT [DatabaseType] FROM [DatabaseInfo]", connection)
                _DatabaseDescription = New DatabaseDescription With {.DBName = databaseName, .DatabaseType = CType(CInt(command.ExecuteScalar()), DatabaseDescription.DatabaseTypeEnum)}
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException
            ReportError($"opening database '{databaseName}'", ex, silent)
            _ConnectionString = Nothing
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return False
        End Try
        If readStationInfos AndAlso Me.ReadStationInfos(, True, silent) Is Nothing Then
            CloseDatabase()
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return False
        End If
        ExitMethod2(DbCoreShared.DebugMode, "opened")
        Return True
    End Function

    ''' <summary>
    ''' Closes the database; the logs' on-air controls stop watching the database.
    ''' </summary>
    Public Sub CloseDatabase()
        For Each log As MyriadLog In _Logs.Values
            log.OnAirControl.DatabaseNotificationsEnabled = False
        Next
        _ConnectionString = Nothing
        _DatabaseDescription = Nothing
        Stations.Clear()
        _Logs.Clear()
    End Sub

    ''' <summary>
    ''' A new, open connection to the database. Unless silent, a connection that can't be had is
    ''' reported before it is thrown.
    ''' </summary>
    Public Function GetNewDbConnection(Optional silent As Boolean = True) As SqlConnection
        Try
            If _ConnectionString Is Nothing Then Throw New InvalidOperationException("The database is not open")
            Dim connection As New SqlConnection(_ConnectionString)
            connection.Open()
            Return connection
        Catch ex As Exception When Not silent AndAlso (TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException)
            ReportError("connecting to the database", ex)
            Throw
        End Try
    End Function

#End Region

#Region "stations"

    ''' <summary>
    ''' The stations of that type, by StationId; with updateStations they also become Stations.
    ''' Returns Nothing when they can't be read.
    ''' </summary>
    Public Function ReadStationInfos(Optional stationType As StationInfo.StationTypeEnum = StationInfo.StationTypeEnum.LocalOrNetwork,
                                     Optional updateStations As Boolean = False, Optional silent As Boolean = False) As List(Of StationInfo)
        Dim result As New List(Of StationInfo)
        Try
            Using connection As SqlConnection = GetNewDbConnection(),
                  command As New SqlCommand("SELECT [StationId], [StationName] FROM [Stations] WHERE [StationType] = @StationType ORDER BY [StationId]", connection)
                command.Parameters.AddWithValue("@StationType", CInt(stationType))
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(New StationInfo With {.StationId = reader.GetInt32(0), .StationName = reader.GetString(1), .StationType = stationType})
                    End While
                End Using
                result.ForEach(Sub(s) ReadStationDetails(connection, s))
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError("reading the stations", ex, silent)
            Return Nothing
        End Try
        If updateStations Then
            Stations.Clear()
            result.ForEach(Sub(s) Stations(s.StationId) = s)
        End If
        Return result
    End Function

    ''' <summary>
    ''' The station, read anew (and so also in Stations); Nothing when there is no such station
    ''' or it can't be read.
    ''' </summary>
    Public Async Function ReadStationInfoAsync(stationId As Integer, silent As Boolean) As Task(Of StationInfo)
        Return Await Task.Run(Function() ReadStationInfo(stationId, silent))
    End Function

    Private Function ReadStationInfo(stationId As Integer, silent As Boolean) As StationInfo
        Dim station As New StationInfo With {.StationId = stationId}
        Try
            Using connection As SqlConnection = GetNewDbConnection()
                If Not ReadStationDetails(connection, station) Then Return Nothing
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"reading station {stationId}", ex, silent)
            Return Nothing
        End Try
        SyncLock Stations
            Stations(stationId) = station
        End SyncLock
        Return station
    End Function

    ''' <summary>
    ''' Fills the station's columns from its row; False when there is no such station.
    ''' </summary>
    Private Shared Function ReadStationDetails(connection As SqlConnection, station As StationInfo) As Boolean
        Using command As New SqlCommand("SELECT [StationName], [StationType], [IsEnabled], [IsTrainingStation], [ParentStationId] FROM [Stations] WHERE [StationId] = @StationId", connection)
            command.Parameters.AddWithValue("@StationId", station.StationId)
            Using reader As SqlDataReader = command.ExecuteReader()
                If Not reader.Read() Then Return False
                station.StationName = reader.GetString(0)
                station.StationType = CType(reader.GetInt32(1), StationInfo.StationTypeEnum)
                station.IsEnabled = reader.GetBoolean(2)
                station.IsTrainingStation = reader.GetBoolean(3)
                station.ParentStationId = If(reader.IsDBNull(4), CType(Nothing, Integer?), reader.GetInt32(4))
                Return True
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The station's settings: those its log holds for a station, and for station 0 those that
    ''' stand for every station. Nothing when they can't be read.
    ''' </summary>
    Public Function GetStationSettings(stationId As Integer, silent As Boolean) As StationSettings
        If stationId <> 0 Then Return TryCast(GetSharedPlayoutLog(stationId, silent), MyriadLog)?.StationSettings
        Dim settings As New StationSettings(Me, 0)
        Return If(settings.Read(silent), settings, Nothing)
    End Function

    ''' <summary>
    ''' Reads the station and its settings anew, into Stations and into its log's StationSettings
    ''' when its log is loaded. False when they can't be read.
    ''' </summary>
    Public Function RefreshStationSettings(stationId As Integer, silent As Boolean) As Boolean
        If ReadStationInfo(stationId, silent) Is Nothing Then Return False
        Dim log As MyriadLog = Nothing
        SyncLock _Logs
            _Logs.TryGetValue(stationId, log)
        End SyncLock
        Return log Is Nothing OrElse log.StationSettings.Read(silent)
    End Function

    ''' <summary>
    ''' The station's logo: Logos\&lt;StationId&gt;.png in the profile's data folder; "" when
    ''' there is none.
    ''' </summary>
    Public Function GetStationLogoFilename(stationId As Integer) As String
        Dim filename As String = IO.Path.Combine(If(FileLocations?.Data, ""), "Logos", $"{stationId}.png")
        Return If(IO.File.Exists(filename), filename, "")
    End Function

    ''' <summary>
    ''' The station's log, one shared instance per station while the database is open. Nothing
    ''' when there is no such station.
    ''' </summary>
    Public Function GetSharedPlayoutLog(stationId As Integer, silent As Boolean) As ILog
        SyncLock _Logs
            If _Logs.ContainsKey(stationId) Then Return _Logs(stationId)
            Try
                Using connection As SqlConnection = GetNewDbConnection(),
                      command As New SqlCommand("SELECT [StationName], [StationType], [MainLogImportEnabled], [MainLogFilePath], [AdvertLogImportEnabled], [AdvertLogFilePath] FROM [Stations] WHERE [StationId] = @StationId", connection)
                    command.Parameters.AddWithValue("@StationId", stationId)
                    Dim station As StationInfo
                    Dim settings As New StationSettings(Me, stationId)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        If Not reader.Read() Then Return Nothing
                        station = New StationInfo With {.StationId = stationId, .StationName = reader.GetString(0), .StationType = CType(reader.GetInt32(1), StationInfo.StationTypeEnum)}
                        settings.MainLogs = New StationSettings.LogImportSettings With {.IsImportEnabled = reader.GetBoolean(2), .FilePath = reader.GetString(3)}
                        settings.AdvertLogs = New StationSettings.LogImportSettings With {.IsImportEnabled = reader.GetBoolean(4), .FilePath = reader.GetString(5)}
                    End Using
                    ReadStationDetails(connection, station)
                    If Not settings.Read(silent) Then Return Nothing
                    _Logs(stationId) = New MyriadLog(Me, station, settings)
                End Using
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ReportError($"reading station {stationId}", ex, silent)
                Return Nothing
            End Try
            Return _Logs(stationId)
        End SyncLock
    End Function

    ''' <summary>
    ''' The location controlling the station on air; Nothing when none does, or it can't be read.
    ''' </summary>
    Public Function ReadOnAirController(stationId As Integer, silent As Boolean) As LocationInfo
        Try
            Using connection As SqlConnection = GetNewDbConnection(),
                  command As New SqlCommand("SELECT [Locations].[LocationId], [Locations].[LocationName] FROM [OnAirControl] JOIN [Locations] ON [Locations].[LocationId] = [OnAirControl].[ControllerLocationId] WHERE [OnAirControl].[StationId] = @StationId", connection)
                command.Parameters.AddWithValue("@StationId", stationId)
                Using reader As SqlDataReader = command.ExecuteReader()
                    Return If(reader.Read(), New LocationInfo With {.LocationId = reader.GetInt32(0), .LocationName = reader.GetString(1)}, Nothing)
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"reading the on-air controller of station {stationId}", ex, silent)
            Return Nothing
        End Try
    End Function

#End Region

#Region "locations"

    ''' <summary>
    ''' The id of the location of this computer and profile, registered now when it is new;
    ''' 0 when it can't be read or written.
    ''' </summary>
    Public Function GetLocationId(computerName As String, profileName As String, silent As Boolean) As Integer
        Try
            Using connection As SqlConnection = GetNewDbConnection(),
                  command As New SqlCommand("SELECT [LocationId] FROM [Locations] WHERE [ComputerName] = @ComputerName AND [ProfileName] = @ProfileName", connection)
                command.Parameters.AddWithValue("@ComputerName", computerName)
                command.Parameters.AddWithValue("@ProfileName", profileName)
                Dim id As Object = command.ExecuteScalar()
                If id IsNot Nothing Then Return CInt(id)
                command.CommandText = "INSERT INTO [Locations] ([ComputerName], [ProfileName], [LocationName]) VALUES (@ComputerName, @ProfileName, @LocationName); SELECT SCOPE_IDENTITY()"
                command.Parameters.AddWithValue("@LocationName", If(profileName > "", $"{computerName} ({profileName})", computerName))
                Return CInt(command.ExecuteScalar())
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"registering the location '{computerName}' ('{profileName}')", ex, silent)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Every location; Nothing when they can't be read.
    ''' </summary>
    Public Function ReadLocationInfos(silent As Boolean) As List(Of LocationInfo)
        Dim result As New List(Of LocationInfo)
        Try
            Using connection As SqlConnection = GetNewDbConnection(),
                  command As New SqlCommand("SELECT [LocationId], [LocationName] FROM [Locations] ORDER BY [LocationId]", connection),
                  reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    result.Add(New LocationInfo With {.LocationId = reader.GetInt32(0), .LocationName = reader.GetString(1)})
                End While
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError("reading the locations", ex, silent)
            Return Nothing
        End Try
        Return result
    End Function

#End Region

#Region "live read scripts"

    ''' <summary>
    ''' The scripts (*.htm, *.html, *.txt) in the profile's Scripts folder, by name; none when
    ''' there is no such folder.
    ''' </summary>
    Public Function ReadLiveReadScripts() As List(Of LiveReadScriptInfo)
        If Not IO.Directory.Exists(FileLocations.Scripts) Then Return New List(Of LiveReadScriptInfo)
        Return (From f In IO.Directory.EnumerateFiles(FileLocations.Scripts)
                Where {".htm", ".html", ".txt"}.Contains(IO.Path.GetExtension(f).ToLowerInvariant())
                Order By IO.Path.GetFileNameWithoutExtension(f)
                Select New LiveReadScriptInfo With {.Reference = f, .Header = IO.Path.GetFileNameWithoutExtension(f)}).ToList()
    End Function

    ''' <summary>
    ''' The script's text; "" (reported) when it can't be read.
    ''' </summary>
    Public Function ReadLiveReadScript(reference As String) As String
        Try
            Return IO.File.ReadAllText(reference)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
            ReportError($"reading the live read script '{reference}'", ex)
            Return ""
        End Try
    End Function

#End Region

#Region "statistics"

    ''' <summary>
    ''' Records (Metrics, locally) how many stations, locations, log hours and play logs the
    ''' database holds, with the caller's properties.
    ''' </summary>
    Public Async Function SendDatabaseStatisticsAsync(properties As Dictionary(Of String, String), silent As Boolean) As Task
        Dim counts = Await ReadCountsAsync({"[Stations]", "[Locations]", "[LogHours]", "[PlayLogs]"}, Nothing, silent)
        If counts IsNot Nothing Then _Metrics.TrackEvent("DatabaseStatistics", properties, counts)
    End Function

    ''' <summary>
    ''' Records (Metrics, locally) how many log hours, log items and play logs the station has,
    ''' with the caller's properties.
    ''' </summary>
    Public Async Function SendStationStatisticsAsync(stationId As Integer, properties As Dictionary(Of String, String), silent As Boolean) As Task
        Dim counts = Await ReadCountsAsync({"[LogHours]", "[LogItems]", "[PlayLogs]"}, stationId, silent)
        If counts IsNot Nothing Then _Metrics.TrackEvent("StationStatistics", New Dictionary(Of String, String)(properties) From {{"stationId", stationId.ToInvariantString()}}, counts)
    End Function

    ''' <summary>
    ''' The rows of each table (of the station, when given), by table name; Nothing when they
    ''' can't be read.
    ''' </summary>
    Private Async Function ReadCountsAsync(tables As String(), stationId As Integer?, silent As Boolean) As Task(Of Dictionary(Of String, Double))
        Return Await Task.Run(
            Function()
                Dim result As New Dictionary(Of String, Double)
                Try
                    Using connection As SqlConnection = GetNewDbConnection()
                        For Each table As String In tables
                            Using command As New SqlCommand($"SELECT COUNT(*) FROM {table}" & If(stationId.HasValue, " WHERE [StationId] = @StationId", ""), connection)
                                command.Parameters.AddWithValue("@StationId", stationId.GetValueOrDefault())
                                result(table.Trim("["c, "]"c)) = CInt(command.ExecuteScalar())
                            End Using
                        Next
                    End Using
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                    ReportError("reading the database's statistics", ex, silent)
                    Return Nothing
                End Try
                Return result
            End Function)
    End Function

#End Region

End Class
