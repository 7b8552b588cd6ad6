''' <summary>
''' The settings kept in a Myriad database ([Settings]), as texts by name. The playout service
''' sends them all by name as a data contract, read from the database as it is written.
''' </summary>
<DataContract>
Partial Public Class DatabaseSettings

    Private ReadOnly _Database As MyriadDatabase

    <DataMember(Name:="Settings")> Private _SentSettings As Dictionary(Of String, String)

    <OnSerializing>
    Private Sub ReadAllToSend(context As StreamingContext)
        _SentSettings = ReadAll()
    End Sub

    Friend Sub New(database As MyriadDatabase)
        _Database = database
        Media = New MediaSettings(Me)
    End Sub

    Partial Public Class MediaSettings

        Private ReadOnly _Settings As DatabaseSettings

        Friend Sub New(settings As DatabaseSettings)
            _Settings = settings
        End Sub

        ''' <summary>
        ''' The highest media id: the setting "Media.MaxMediaId", 99999 when it is not set.
        ''' </summary>
        Public ReadOnly Property MaxMediaId As Integer
            Get
                Return Integer.Parse(_Settings.Setting("Media.MaxMediaId", "99999"), Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>
        ''' New recordings get their extro found (the setting "Media.AutoExtroRecordings", False
        ''' when it is not set).
        ''' </summary>
        Public ReadOnly Property AutoExtroRecordings As Boolean
            Get
                Return Boolean.Parse(_Settings.Setting("Media.AutoExtroRecordings", "False"))
            End Get
        End Property

        ''' <summary>
        ''' The level, in percent of the peak, below which the end of an item is its extro
        ''' ("Media.AutoExtroThresholdPercent", 10 when it is not set).
        ''' </summary>
        Public ReadOnly Property AutoExtroThresholdPercent As Single
            Get
                Return Single.Parse(_Settings.Setting("Media.AutoExtroThresholdPercent", "10"), Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>
        ''' The format of new audio ("Media.NewAudioFormat", a name of AudioFormat.FormatTypeEnum;
        ''' WAV when it is not set).
        ''' </summary>
        Public ReadOnly Property NewAudioFormat As AudioFormat
            Get
                Return New AudioFormat With {.FormatType = CType([Enum].Parse(GetType(AudioFormat.FormatTypeEnum), _Settings.Setting("Media.NewAudioFormat", "WAV"), True), AudioFormat.FormatTypeEnum)}
            End Get
        End Property

        ''' <summary>
        ''' Recordings write their peak file as they record ("Media.PeakFilesCreateWhileRecording",
        ''' True when it is not set).
        ''' </summary>
        Public ReadOnly Property PeakFilesCreateWhileRecording As Boolean
            Get
                Return Boolean.Parse(_Settings.Setting("Media.PeakFilesCreateWhileRecording", "True"))
            End Get
        End Property

        Private Function Flag(name As String, defaultValue As Boolean) As Boolean
            Return Boolean.Parse(_Settings.Setting("Media." & name, defaultValue.ToString()))
        End Function

        ''' <summary>
        ''' Items have peak files for their waveforms ("Media.PeakFilesEnabled", True when it is not set).
        ''' </summary>
        Public ReadOnly Property PeakFilesEnabled As Boolean
            Get
                Return Flag("PeakFilesEnabled", True)
            End Get
        End Property

        ''' <summary>
        ''' Imported audio has its silent start found ("Media.ImportAudioAutoTop", False when it is not set).
        ''' </summary>
        Public ReadOnly Property ImportAudioAutoTop As Boolean
            Get
                Return Flag("ImportAudioAutoTop", False)
            End Get
        End Property

        ''' <summary>
        ''' Searching the web for images first warns of copyright ("Media.ImageSearchDisplayWarning", True when it is not set).
        ''' </summary>
        Public ReadOnly Property ImageSearchDisplayWarning As Boolean
            Get
                Return Flag("ImageSearchDisplayWarning", True)
            End Get
        End Property

        ''' <summary>
        ''' New items may be scheduled ("Media.SetNewItemsToAllowedToSchedule", True when it is not set).
        ''' </summary>
        Public ReadOnly Property SetNewItemsToAllowedToSchedule As Boolean
            Get
                Return Flag("SetNewItemsToAllowedToSchedule", True)
            End Get
        End Property

        ''' <summary>
        ''' The extension, without the dot, of images saved with items ("Media.DefaultImageFileExtension", JPG when it is not set).
        ''' </summary>
        Public ReadOnly Property DefaultImageFileExtension As String
            Get
                Return _Settings.Setting("Media.DefaultImageFileExtension", "JPG")
            End Get
        End Property

        ''' <summary>
        ''' The web search of the kind ("Media.SearchUrls.{kind}", no address when it is not set).
        ''' </summary>
        Public ReadOnly Property SearchUrls(kind As MediaWallSettings.SearchUrlsEnum) As MediaWallSettings.SearchUrl
            Get
                Return New MediaWallSettings.SearchUrl With {.Url = _Settings.Setting($"Media.SearchUrls.{kind}", "")}
            End Get
        End Property

        ''' <summary>
        ''' The file name (without extension) an item is exported to: the pattern, or when empty the setting
        ''' "Media.ExportFiletitle" ("{MediaId} - {Artist} - {Title}" when not set), with the item's tags filled in.
        ''' </summary>
        Public Function GetExportFiletitle(item As MediaItem, pattern As String) As String
            If String.IsNullOrEmpty(pattern) Then pattern = _Settings.Setting("Media.ExportFiletitle", "{MediaId} - {Artist} - {Title}")
            Dim tags = {"{MediaId}", item.MediaId.ToString(), "{Title}", item.ItemTitle, "{Artist}", item.ArtistNames, "{Album}", item.AlbumTitle}
            For i = 0 To tags.Length - 1 Step 2
                pattern = pattern.Replace(tags(i), If(tags(i + 1), ""))
            Next
            Return SanitiseFilename(pattern.Trim(), "_")
        End Function

    End Class

    ''' <summary>
    ''' The web searches items' tags can be filled into.
    ''' </summary>
    Public NotInheritable Class MediaWallSettings

        Public Enum SearchUrlsEnum
            Isrc
            SmoothEditImages
        End Enum

        ''' <summary>
        ''' A web search's address, with the item's tags still to be filled in.
        ''' </summary>
        Public Class SearchUrl
            Public Property Url As String
        End Class

    End Class

    Private ReadOnly _Metrics As New Metrics.ObjectWatcher(Me)

    Public ReadOnly Property Media As MediaSettings

    ''' <summary>
    ''' Smart Info: what it fetches about the items is kept with them (the setting
    ''' "SmartInfo.StoreItemInfo", False when it is not set).
    ''' </summary>
    Public ReadOnly Property SmartInfo As SmartInfoSettings
        Get
            Return New SmartInfoSettings With {.StoreItemInfo = Boolean.Parse(Setting("SmartInfo.StoreItemInfo", "False"))}
        End Get
    End Property

    Public Class SmartInfoSettings
        Public Property StoreItemInfo As Boolean
    End Class

    ''' <summary>
    ''' When SendDatabaseSettingsMetrics last ran (the setting "LastSettingsSummarisedUtc");
    ''' Date.MinValue when it never did.
    ''' </summary>
    Public ReadOnly Property LastSettingsSummarisedUtc As Date
        Get
            Return Date.Parse(Setting("LastSettingsSummarisedUtc", "0001-01-01T00:00:00Z"), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal)
        End Get
    End Property

    ''' <summary>
    ''' Records (Metrics, locally) every setting, with the caller's properties, and the time it
    ''' did in LastSettingsSummarisedUtc.
    ''' </summary>
    Public Sub SendDatabaseSettingsMetrics(properties As Dictionary(Of String, String))
        Dim values As New Dictionary(Of String, String)(properties)
        For Each pair In ReadAll()
            values(pair.Key) = pair.Value
        Next
        _Metrics.TrackEvent("DatabaseSettings", values)
        Setting("LastSettingsSummarisedUtc", "") = Date.UtcNow.ToString("o", Globalization.CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' The kinds of note items can have, each named by the setting "NoteTypes.{kind}" (the kind's
    ''' own name when it is not set).
    ''' </summary>
    Public Function ReadNoteTypes() As List(Of NoteType)
        Dim names = ReadAll()
        Return [Enum].GetValues(GetType(NoteType.NotesTypeEnum)).Cast(Of NoteType.NotesTypeEnum)().
            Select(Function(t) New NoteType(t, If(names.ContainsKey($"NoteTypes.{t}"), names($"NoteTypes.{t}"), t.ToString()))).ToList()
    End Function

    ''' <summary>
    ''' The custom fields items can have: each field's number (its key in MediaItem.CustomFields)
    ''' and caption, from the settings "CustomFields.{number}".
    ''' </summary>
    Public Function ReadCustomFields() As Dictionary(Of Integer, String)
        Dim fields As New Dictionary(Of Integer, String)
        Dim id As Integer
        For Each pair In ReadAll()
            If pair.Key.StartsWith("CustomFields.") AndAlso Integer.TryParse(pair.Key.Substring(13), id) Then fields(id) = pair.Value
        Next
        Return fields
    End Function

    ''' <summary>
    ''' Every setting kept, by name; none when they can't be read.
    ''' </summary>
    Friend Function ReadAll() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand("SELECT [Name], [Value] FROM [Settings] ORDER BY [Name]", connection),
                  reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    result(reader.GetString(0)) = reader.GetString(1)
                End While
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError("reading the settings", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The setting's value; defaultValue when it is not set or can't be read. Setting it
    ''' replaces the value kept (defaultValue is not read then).
    ''' </summary>
    Public Property Setting(name As String, defaultValue As String) As String
        Get
            Try
                Using connection As SqlConnection = _Database.GetNewDbConnection(),
                      command As New SqlCommand("SELECT [Value] FROM [Settings] WHERE [Name] = @Name", connection)
                    command.Parameters.AddWithValue("@Name", name)
                    Dim value As Object = command.ExecuteScalar()
                    Return If(value Is Nothing OrElse IsDBNull(value), defaultValue, CStr(value))
                End Using
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ReportError($"reading the setting '{name}'", ex)
                Return defaultValue
            End Try
        End Get
        Set(value As String)
            Try
                Using connection As SqlConnection = _Database.GetNewDbConnection(), transaction As SqlTransaction = connection.BeginTransaction(),
                      command As New SqlCommand("DELETE FROM [Settings] WHERE [Name] = @Name; INSERT INTO [Settings] ([Name], [Value]) VALUES (@Name, @Value)", connection, transaction)
                    command.Parameters.AddWithValue("@Name", name)
                    command.Parameters.AddWithValue("@Value", If(value, ""))
                    command.ExecuteNonQuery()
                    transaction.Commit()
                End Using
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ReportError($"writing the setting '{name}'", ex)
            End Try
        End Set
    End Property

End Class
