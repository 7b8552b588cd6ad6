''' <summary>
''' A Myriad database on the SQL Server (its tables: Common5's MyriadDatabase.sql). Once opened
''' by name it gives the stations and each station's log.
''' </summary>
Public Class MyriadDatabase

    Private _ConnectionString As String
    Private ReadOnly _Logs As New Dictionary(Of Integer, MyriadLog)

    ''' <summary>
    ''' mediaEngineSettings are those of the media engine that plays the media; the database
    ''' code reads none of them, so Nothing will do.
    ''' </summary>
    Public Sub New(mediaEngineSettings As Object, fileLocations As SharedSettings.FileLocationsClass)
        Me.FileLocations = fileLocations
        Media = New MyriadMedia(Me)
        DatabaseSettings = New DatabaseSettings(Me)
    End Sub

    Public ReadOnly Property FileLocations As SharedSettings.FileLocationsClass
    Public ReadOnly Property DatabaseName As String
    Public ReadOnly Property Media As MyriadMedia
    Public ReadOnly Property DatabaseSettings As DatabaseSettings

    ''' <summary>
    ''' The stations last read by ReadStationInfos with updateStations, by StationId.
    ''' </summary>
    Public ReadOnly Property Stations As New Dictionary(Of Integer, StationInfo)

    ''' <summary>
    ''' Opens the database: it must be a Myriad database (it has [DatabaseInfo]). With
    ''' readStationInfos, Stations is filled.
    ''' </summary>
    Public Function OpenDatabase(databaseName As String, connectionString As String, readStationInfos As Boolean, silent As Boolean) As Boolean
        EnterMethod2(DbCoreShared.DebugMode, databaseName)
        Try
            _ConnectionString = GetDatabaseConnectionString(connectionString, databaseName)
            Using connection As SqlConnection = GetNewDbConnection(), command As New SqlCommand("SELECT [DatabaseType] FROM [DatabaseInfo]", connection)
                command.ExecuteScalar()
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException
            ReportError($"opening database '{databaseName}'", ex, silent)
            _ConnectionString = Nothing
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return False
        End Try
        _DatabaseName = databaseName
        If readStationInfos AndAlso Me.ReadStationInfos(, True, silent) Is Nothing Then
            CloseDatabase()
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return False
        End If
        ExitMethod2(DbCoreShared.DebugMode, "opened")
        Return True
    End Function

    Public Sub CloseDatabase()
        _ConnectionString = Nothing
        _DatabaseName = Nothing
        Stations.Clear()
        _Logs.Clear()
    End Sub

    ''' <summary>
    ''' A new, open connection to the database.
    ''' </summary>
    Public Function GetNewDbConnection() As SqlConnection
        If _ConnectionString Is Nothing Then Throw New InvalidOperationException("The database is not open")
        Dim connection As New SqlConnection(_ConnectionString)
        connection.Open()
        Return connection
    End Function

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
                    Using reader As SqlDataReader = command.ExecuteReader()
                        If Not reader.Read() Then Return Nothing
                        Dim station As New StationInfo With {.StationId = stationId, .StationName = reader.GetString(0), .StationType = CType(reader.GetInt32(1), StationInfo.StationTypeEnum)}
                        Dim settings As New StationSettings
                        settings.MainLogs = New StationSettings.LogImportSettings With {.IsImportEnabled = reader.GetBoolean(2), .FilePath = reader.GetString(3)}
                        settings.AdvertLogs = New StationSettings.LogImportSettings With {.IsImportEnabled = reader.GetBoolean(4), .FilePath = reader.GetString(5)}
                        _Logs(stationId) = New MyriadLog(Me, station, settings)
                    End Using
                End Using
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ReportError($"reading station {stationId}", ex, silent)
                Return Nothing
            End Try
            Return _Logs(stationId)
        End SyncLock
    End Function

End Class
