Imports System.Globalization
Imports GaldeLio.MyriadPlayoutCore5

''' <summary>
''' A station's settings kept in the database: the log files its log imports (columns of
''' [Stations]) and the others by name ([StationSettings]: "NowPlaying.NumberHoursToCheck",
''' "NowPlaying.SendNextItemsCount", "Scheduling.AutoScheduleHoursAhead" (a name or number of
''' AutoScheduleHoursEnum), "Scheduling.AutoScheduleHoursAheadMinsPastHour", "Ocp.IsEnabled",
''' "Ocp.ComputerAddress", "Ocp.ComputerPort", the same three of "Split.", and any StringSetting). A value that station 0 holds stands for every
''' station without one of its own. The playout service sends its sections as a data contract.
''' </summary>
<DataContract>
Public Class StationSettings

    Private ReadOnly _Database As MyriadDatabaseBase
    Private ReadOnly _StationId As Integer
    Private ReadOnly _Metrics As New Metrics.ObjectWatcher(Me)
    Private _Values As New Dictionary(Of String, String)

    Friend Sub New(database As MyriadDatabaseBase, stationId As Integer)
        _Database = database
        _StationId = stationId
    End Sub

    ''' <summary>
    ''' How far ahead of the hour playing the log is scheduled: none (just in time), the next
    ''' hour, to the end of tomorrow, to the end of the week's last day; any other value is a
    ''' number of hours.
    ''' </summary>
    Public Enum AutoScheduleHoursEnum
        none = 0
        nextHour = 1
        today = -1
        thisWeek = -7
    End Enum

    Public Class LogImportSettings
        Public Property IsImportEnabled As Boolean
        ''' <summary>
        ''' The log file (<see cref="ScheduledLogFile"/>) to import from.
        ''' </summary>
        Public Property FilePath As String = ""

        Public ReadOnly Property HasFilePath As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(FilePath)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' What the station's links to the studio (OCP, the Myriad network) send of the log.
    ''' </summary>
    Public Class NowPlayingSettings
        ''' <summary>
        ''' The hours of the log looked through for the next items.
        ''' </summary>
        Public Property NumberHoursToCheck As Integer = 2
        ''' <summary>
        ''' The items sent after the one playing.
        ''' </summary>
        Public Property SendNextItemsCount As Integer = 1
    End Class

    Public Class SchedulingSettings
        Public Property AutoScheduleHoursAhead As AutoScheduleHoursEnum = AutoScheduleHoursEnum.none
        ''' <summary>
        ''' The minute of each hour from which the hours ahead are checked.
        ''' </summary>
        Public Property AutoScheduleHoursAheadMinsPastHour As Integer
    End Class

    ''' <summary>
    ''' The main (music) log, read by MyriadLog.ImportLogAsync.
    ''' </summary>
    <DataMember> Public Property MainLogs As New LogImportSettings
    ''' <summary>
    ''' The advert log, read by MyriadLog.MergeAdvertLogAsync.
    ''' </summary>
    <DataMember> Public Property AdvertLogs As New LogImportSettings
    <DataMember> Public Property NowPlaying As New NowPlayingSettings
    <DataMember> Public Property Scheduling As New SchedulingSettings
    ''' <summary>
    ''' The link to the OCP (the studio's on-air control panel).
    ''' </summary>
    <DataMember> Public Property Ocp As New StationConnectionSettings
    ''' <summary>
    ''' The link to the Myriad network (splits).
    ''' </summary>
    <DataMember> Public Property Split As New StationConnectionSettings

    ''' <summary>
    ''' Reads the settings anew: the log files of a station, and the settings by name. False
    ''' when they can't be read.
    ''' </summary>
    Friend Function Read(silent As Boolean) As Boolean
        Dim values As New Dictionary(Of String, String)
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection()
                Using command As New SqlCommand("SELECT [MainLogImportEnabled], [MainLogFilePath], [AdvertLogImportEnabled], [AdvertLogFilePath] FROM [Stations] WHERE [StationId] = @StationId", connection)
                    command.Parameters.AddWithValue("@StationId", _StationId)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        If reader.Read() Then
                            MainLogs = New LogImportSettings With {.IsImportEnabled = reader.GetBoolean(0), .FilePath = reader.GetString(1)}
                            AdvertLogs = New LogImportSettings With {.IsImportEnabled = reader.GetBoolean(2), .FilePath = reader.GetString(3)}
                        End If
                    End Using
                End Using
                Using command As New SqlCommand("SELECT [Name], [Value] FROM [StationSettings] WHERE [StationId] = 0 OR [StationId] = @StationId ORDER BY [StationId]", connection)
                    command.Parameters.AddWithValue("@StationId", _StationId)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        While reader.Read()
                            values(reader.GetString(0)) = reader.GetString(1)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"reading the settings of station {_StationId}", ex, silent)
            Return False
        End Try
        _Values = values
        NowPlaying = New NowPlayingSettings With {.NumberHoursToCheck = ReadInteger("NowPlaying.NumberHoursToCheck", 2), .SendNextItemsCount = ReadInteger("NowPlaying.SendNextItemsCount", 1)}
        Scheduling = New SchedulingSettings With {
            .AutoScheduleHoursAhead = CType([Enum].Parse(GetType(AutoScheduleHoursEnum), StringSetting("Scheduling.AutoScheduleHoursAhead", "none"), True), AutoScheduleHoursEnum),
            .AutoScheduleHoursAheadMinsPastHour = ReadInteger("Scheduling.AutoScheduleHoursAheadMinsPastHour", 0)}
        Ocp = ReadConnectionSettings("Ocp")
        Split = ReadConnectionSettings("Split")
        Return True
    End Function

    Private Function ReadConnectionSettings(prefix As String) As StationConnectionSettings
        Return New StationConnectionSettings With {.Enabled = Boolean.Parse(StringSetting(prefix & ".IsEnabled", "False")),
                                                   .ComputerAddress = StringSetting(prefix & ".ComputerAddress", ""),
                                                   .ComputerPort = ReadInteger(prefix & ".ComputerPort", 0)}
    End Function

    Private Function ReadInteger(name As String, defaultValue As Integer) As Integer
        Return Integer.Parse(StringSetting(name, defaultValue.ToInvariantString()), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The setting's value as last read (the station's own, else station 0's); defaultValue when
    ''' neither has one. Setting it keeps it as the station's own.
    ''' </summary>
    Public Property StringSetting(name As String, defaultValue As String) As String
        Get
            Dim value As String = Nothing
            Return If(_Values.TryGetValue(name, value), value, defaultValue)
        End Get
        Set(value As String)
            Try
                Using connection As SqlConnection = _Database.GetNewDbConnection(), transaction As SqlTransaction = connection.BeginTransaction(),
                      command As New SqlCommand("DELETE FROM [StationSettings] WHERE [StationId] = @StationId AND [Name] = @Name; INSERT INTO [StationSettings] ([StationId], [Name], [Value]) VALUES (@StationId, @Name, @Value)", connection, transaction)
                    command.Parameters.AddWithValue("@StationId", _StationId)
                    command.Parameters.AddWithValue("@Name", name)
                    command.Parameters.AddWithValue("@Value", If(value, ""))
                    command.ExecuteNonQuery()
                    transaction.Commit()
                End Using
                _Values(name) = If(value, "")
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ReportError($"writing the setting '{name}' of station {_StationId}", ex)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Records (Metrics, locally) the settings, with the caller's properties.
    ''' </summary>
    Public Sub SendStationSettingsMetrics(properties As Dictionary(Of String, String))
        Dim values As New Dictionary(Of String, String)(properties) From {
            {"stationId", _StationId.ToInvariantString()}, {"mainLogs.isImportEnabled", MainLogs.IsImportEnabled.ToString()},
            {"advertLogs.isImportEnabled", AdvertLogs.IsImportEnabled.ToString()}}
        For Each pair In _Values
            values(pair.Key) = pair.Value
        Next
        _Metrics.TrackEvent("StationSettings", values)
    End Sub

End Class
