''' <summary>
''' The media items of a Myriad database: each is a row of [Media] (its title, when it was added and last
''' changed, and the rest of the MediaItem that WriteItem wrote) and its audio, a WAV file in the
''' profile's media folder (FileLocations.Media) named after its id. Ids can be reserved
''' ([ReservedMedia]) for items being made. A transport file is a zip of one item: its data in
''' MediaItem.xml (&lt;MediaItem&gt;&lt;MediaId&gt; the id it was exported from,
''' &lt;ItemTitle&gt;) and its audio in Audio.wav. Audio files of the other formats of <see cref="AudioFormat.FormatTypeEnum"/>
''' are converted from and to WAV by ffmpeg, which must be on the PATH.
''' </summary>
Public Class MyriadMedia

    Private Const TransportItemEntry As String = "MediaItem.xml"
    Private Const TransportAudioEntry As String = "Audio.wav"

    ''' <summary>
    ''' The ffmpeg output options that write each format but WAV.
    ''' </summary>
    Private Shared ReadOnly _Encoders As New Dictionary(Of AudioFormat.FormatTypeEnum, String) From {
        {AudioFormat.FormatTypeEnum.MP3, "-codec:a libmp3lame -f mp3"}, {AudioFormat.FormatTypeEnum.TWOLAME, "-codec:a libtwolame -f mp2"},
        {AudioFormat.FormatTypeEnum.Ogg, "-codec:a libvorbis -f ogg"}, {AudioFormat.FormatTypeEnum.WMA, "-codec:a wmav2 -f asf"}}

    Private ReadOnly _Database As MyriadDatabase

    Friend Sub New(database As MyriadDatabase)
        _Database = database
    End Sub

#Region "parameters and results"

    Public Class ReadItemStatusResult
        Public Property ItemTitle As String
    End Class

    Public Class ImportMediaFileResult
        Public Property Success As Boolean
        ''' <summary>
        ''' Why the import failed.
        ''' </summary>
        Public Property FailureReason As String = ""

        Public Overrides Function ToString() As String
            Return If(Success, "Success", $"Failed! {FailureReason}")
        End Function
    End Class

    ''' <summary>
    ''' What the import parameters share: the progress an import reports to.
    ''' </summary>
    Public MustInherit Class ImportParamsBase

        Public Property Progress As ProgressClass

        ''' <summary>
        ''' Captions Progress with the file imported.
        ''' </summary>
        Public Sub PrepareProgress(database As MyriadDatabase, fileName As String)
            If Progress IsNot Nothing Then Progress.CurrentActionCaption = $"Importing '{IO.Path.GetFileName(fileName)}'"
        End Sub
    End Class

    ''' <summary>
    ''' Flags: CreatePeakFile writes the audio's peak file beside it, AdjustTopOfAudio cuts the
    ''' silence at its top; AllowNonGlobalFormat changes nothing here, where the audio is always
    ''' made a WAV file.
    ''' </summary>
    Public Class ImportMediaFileParams
        Inherits ImportParamsBase

        <Flags>
        Public Enum ImportFlags
            None = 0
            CreatePeakFile = 1
            AllowNonGlobalFormat = 2
            AdjustTopOfAudio = 4
        End Enum

        Public Sub New(Optional flags As ImportFlags = ImportFlags.None)
            Me.Flags = flags
        End Sub

        Public Property Flags As ImportFlags
    End Class

    ''' <summary>
    ''' Flags: AllowNonGlobalFormat changes nothing here, where the audio is always a WAV file.
    ''' </summary>
    Public Class ImportTransportFileParams
        Inherits ImportParamsBase

        <Flags>
        Public Enum ImportFlags
            None = 0
            AllowNonGlobalFormat = 2
        End Enum

        Public Sub New(Optional flags As ImportFlags = ImportFlags.None)
            Me.Flags = flags
        End Sub

        Public Property Flags As ImportFlags
    End Class

    Public Class ExportFileParams
        Public Property Progress As ProgressClass
        Public Property AudioFormat As AudioFormat
    End Class

    Public Class ExportTransportFileParams
        Public Property Progress As ProgressClass
    End Class

    ''' <summary>
    ''' How WriteItem writes an item. SuppressErrors reports errors to the debug log only,
    ''' DontLogHistory leaves the write out of the history, SkipCheckTimingInfo writes the
    ''' timings as they are (otherwise MediaItem.CheckTimings keeps them inside the audio); the
    ''' others change nothing here.
    ''' </summary>
    <Flags>
    Public Enum WriteMediaItemFlags
        None = 0
        DontLogHistory = 1
        SuppressErrors = 2
        SkipCheckTimingInfo = 4
        FullDBUpdate = 8
        SmoothEdit = 16
        IgnoreNegativeLogTime = 32
        AllAudioTimingAndLoopData = 64
        SaveWithLength = 128
        SaveApplicationDirectory = 256
    End Enum

    ''' <summary>
    ''' How the editor normalises an item's audio (MediaRange.Settings): None, not set for the
    ''' range; PeakNormalise, by its loudest sample; RMSNormalise, by its average level.
    ''' </summary>
    Public Enum NormaliseModeEnum
        None = 0
        PeakNormalise = 1
        RMSNormalise = 2
    End Enum

    Public Class MyriadMediaEventArgsBase
        Inherits EventArgs

        ''' <summary>
        ''' What happened to the media. This class raises ItemAdded and ItemDeleted; the others
        ''' are those of other programs on the same media.
        ''' </summary>
        Public Enum ActionFlags
            ItemAdded = 1
            ItemDeleted = 2
            ItemRestored = 3
            ReplaceCollection = 4
            CheckMediaFileErrors = 5
            CheckOrphanedMediaRecords = 6
        End Enum

        Public Property Action As ActionFlags
        Public Property MediaId As Integer
    End Class

    ''' <summary>
    ''' ParamObject: the MediaItem written, for ItemAdded.
    ''' </summary>
    Public Class MyriadMediaActionEventArgs
        Inherits MyriadMediaEventArgsBase
        Public Property ParamObject As Object
    End Class

#End Region

    ''' <summary>
    ''' An item was added to or deleted from the media (by this instance).
    ''' </summary>
    Public Event ActionEvent(sender As MyriadMedia, e As MyriadMediaActionEventArgs)

#Region "items"

    ''' <summary>
    ''' Whether the id lies in 1 to the database's MaxMediaId.
    ''' </summary>
    Public Function IsMediaIdValid(mediaId As Integer) As Boolean
        Return mediaId >= 1 AndAlso mediaId <= _Database.DatabaseSettings.Media.MaxMediaId
    End Function

    ''' <summary>
    ''' The item's file name without folder or extension: its id in five digits or more.
    ''' </summary>
    Public Shared Function GetMediaItemFileTitle(mediaId As Integer) As String
        Return mediaId.ToString("00000", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The item's audio file in the media folder, a file of formatType (the items this class
    ''' imports are WAV files).
    ''' </summary>
    Public Function GetItemFilename(mediaId As Integer, Optional formatType As AudioFormat.FormatTypeEnum = AudioFormat.FormatTypeEnum.WAV) As String
        If String.IsNullOrWhiteSpace(_Database.FileLocations?.Media) Then Throw New InvalidOperationException("The profile names no media folder (FileLocations.Media)")
        Return IO.Path.Combine(_Database.FileLocations.Media, GetMediaItemFileTitle(mediaId) & AudioFormat.GetAudioFileExtension(formatType))
    End Function

    ''' <summary>
    ''' The item's title, Nothing when there is no item at the id.
    ''' </summary>
    Private Function ReadItemTitle(mediaId As Integer) As String
        Using connection As SqlConnection = _Database.GetNewDbConnection(),
              command As New SqlCommand("SELECT [ItemTitle] FROM [Media] WHERE [MediaId] = @MediaId", connection)
            command.Parameters.AddWithValue("@MediaId", mediaId)
            Return CStr(command.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' The item at the id; Nothing when there is none, or when it can't be read.
    ''' </summary>
    Public Async Function ReadItemStatusAsync(mediaId As Integer, silent As Boolean) As Task(Of ReadItemStatusResult)
        Return Await Task.Run(
            Function()
                Try
                    Dim title As String = ReadItemTitle(mediaId)
                    Return If(title Is Nothing, Nothing, New ReadItemStatusResult With {.ItemTitle = title})
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                    ReportError($"reading media item {mediaId}", ex, silent)
                    Return Nothing
                End Try
            End Function)
    End Function

    ''' <summary>
    ''' Removes the item; its audio goes to the recycle bin, the folder Recycle in the media
    ''' folder, replacing an earlier one of the same id. True also when there is no item at the id.
    ''' </summary>
    Public Async Function DeleteItemAsync(mediaId As Integer, Optional progress As ProgressClass = Nothing, Optional silent As Boolean = False) As Task(Of Boolean)
        Return Await Task.Run(
            Function()
                EnterMethod2(DbCoreShared.DebugMode, mediaId.ToString())
                Dim deleted As Boolean
                Try
                    Using connection As SqlConnection = _Database.GetNewDbConnection(), transaction As SqlTransaction = connection.BeginTransaction(),
                          command As New SqlCommand("DELETE FROM [Media] WHERE [MediaId] = @MediaId", connection, transaction)
                        command.Parameters.AddWithValue("@MediaId", mediaId)
                        deleted = command.ExecuteNonQuery() > 0
                        Dim audio As String = GetItemFilename(mediaId)
                        If deleted AndAlso IO.File.Exists(audio) Then
                            Dim recycled As String = IO.Path.Combine(_Database.FileLocations.Media, "Recycle", IO.Path.GetFileName(audio))
                            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(recycled))
                            If IO.File.Exists(recycled) Then IO.File.Delete(recycled)
                            IO.File.Move(audio, recycled)
                        End If
                        transaction.Commit()
                    End Using
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    ReportError($"deleting media item {mediaId}", ex, silent)
                    ExitMethod2(DbCoreShared.DebugMode, "failed")
                    Return False
                End Try
                If progress IsNot Nothing Then progress.CurrentActionProgress = 100
                If deleted Then RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs With {.Action = MyriadMediaEventArgsBase.ActionFlags.ItemDeleted, .MediaId = mediaId})
                ExitMethod2(DbCoreShared.DebugMode, "deleted")
                Return True
            End Function)
    End Function

    ''' <summary>
    ''' The ids in use from startMediaId to endMediaId, in order; Nothing when they can't be read.
    ''' filter, when given, is T-SQL that goes on the end of the WHERE clause on the [Media]
    ''' columns (" AND [LastModifiedDateUtc]>@LastModifiedDateUtc"), with parameters holding its
    ''' values. The callers all pass False for flag, which changes nothing here.
    ''' </summary>
    Public Function ReadIdsInUse(startMediaId As Integer, endMediaId As Integer, flag As Boolean, filter As String, parameters As List(Of SqlParameter), silent As Boolean) As List(Of Integer)
        EnterMethod2(DbCoreShared.DebugMode, $"{startMediaId} to {endMediaId}{filter}")
        Dim result As New List(Of Integer)
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand($"SELECT [MediaId] FROM [Media] WHERE [MediaId] BETWEEN @StartMediaId AND @EndMediaId{filter} ORDER BY [MediaId]", connection)
                command.Parameters.AddWithValue("@StartMediaId", startMediaId)
                command.Parameters.AddWithValue("@EndMediaId", endMediaId)
                If parameters IsNot Nothing Then command.Parameters.AddRange(parameters.ToArray())
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(reader.GetInt32(0))
                    End While
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError("reading the media ids in use", ex, silent)
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return Nothing
        End Try
        ExitMethod2(DbCoreShared.DebugMode, $"{result.Count} ids")
        Return result
    End Function

    ''' <summary>
    ''' The ids in use from startMediaId to endMediaId, in order; Nothing when they can't be read.
    ''' </summary>
    Public Function ReadIdsInUse(startMediaId As Integer, endMediaId As Integer, flag As Boolean, silent As Boolean) As List(Of Integer)
        Return ReadIdsInUse(startMediaId, endMediaId, flag, "", Nothing, silent)
    End Function

    ''' <summary>
    ''' The first id from fromMediaId to MaxMediaId that has no item and is not reserved; 0 when
    ''' there is none or the ids can't be read.
    ''' </summary>
    Public Function ReadFirstAvailableId(fromMediaId As Integer, silent As Boolean) As Integer
        Return FindFirstFreeId(fromMediaId, _Database.DatabaseSettings.Media.MaxMediaId, silent)
    End Function

    ''' <summary>
    ''' The first free id (ReadFirstAvailableId) of the user's personal range
    ''' (MyriadPermissions.MediaItems); 0 when the user has none or it is full.
    ''' </summary>
    Public Function FindFirstAvailablePersonalMediaId(user As MyriadUser, silent As Boolean) As Integer
        Dim range = user?.MyriadPermissions?.MediaItems
        If range Is Nothing OrElse range.PersonalMediaRangeStartId <= 0 Then Return 0
        Return FindFirstFreeId(range.PersonalMediaRangeStartId, range.PersonalMediaRangeEndId, silent)
    End Function

    ''' <summary>
    ''' The first free id of the media ranges ([MediaRanges]) kept for the item type (sweepers or
    ''' not); 0 when there is none. The callers all pass False for flag, which changes nothing here.
    ''' </summary>
    Public Function FindFirstAvailableIdByItemType(itemType As Integer, isSweeper As Boolean, flag As Boolean, silent As Boolean) As Integer
        Dim ranges As New List(Of (Start As Integer, [End] As Integer))
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand("SELECT [StartMediaId], [EndMediaId] FROM [MediaRanges] WHERE [ItemType] = @ItemType AND [IsSweeper] = @IsSweeper ORDER BY [StartMediaId]", connection)
                command.Parameters.AddWithValue("@ItemType", itemType)
                command.Parameters.AddWithValue("@IsSweeper", isSweeper)
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        ranges.Add((reader.GetInt32(0), reader.GetInt32(1)))
                    End While
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"reading the media ranges of item type {itemType}", ex, silent)
            Return 0
        End Try
        For Each range In ranges
            Dim mediaId As Integer = FindFirstFreeId(range.Start, range.End, silent)
            If mediaId > 0 Then Return mediaId
        Next
        Return 0
    End Function

    ''' <summary>
    ''' The first id from startMediaId to endMediaId (within 1 to MaxMediaId) that has no item and
    ''' is not reserved; 0 when there is none or the ids can't be read.
    ''' </summary>
    Private Function FindFirstFreeId(startMediaId As Integer, endMediaId As Integer, silent As Boolean) As Integer
        EnterMethod2(DbCoreShared.DebugMode, $"{startMediaId} to {endMediaId}")
        Dim inUse As New HashSet(Of Integer)
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand("SELECT [MediaId] FROM [Media] WHERE [MediaId] BETWEEN @StartMediaId AND @EndMediaId " &
                                            "UNION SELECT [MediaId] FROM [ReservedMedia] WHERE [MediaId] BETWEEN @StartMediaId AND @EndMediaId", connection)
                command.Parameters.AddWithValue("@StartMediaId", startMediaId)
                command.Parameters.AddWithValue("@EndMediaId", endMediaId)
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        inUse.Add(reader.GetInt32(0))
                    End While
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError("reading the media ids in use", ex, silent)
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return 0
        End Try
        For mediaId As Integer = Math.Max(startMediaId, 1) To Math.Min(endMediaId, _Database.DatabaseSettings.Media.MaxMediaId)
            If Not inUse.Contains(mediaId) Then
                ExitMethod2(DbCoreShared.DebugMode, mediaId.ToString())
                Return mediaId
            End If
        Next
        ExitMethod2(DbCoreShared.DebugMode, "none")
        Return 0
    End Function

    ''' <summary>
    ''' Holds the free id for an item being made (itemStatus: MediaItem.ItemStatusFlags), so that
    ''' the first available ids pass it by, until the item is written or the id released. False
    ''' when it is reserved already or can't be.
    ''' </summary>
    Public Function ReserveItem(mediaId As Integer, itemStatus As MediaItem.ItemStatusFlags, itemTitle As String, itemDescription As String, locationName As String, silent As Boolean) As Task(Of Boolean)
        Return Task.Run(
            Function()
                Try
                    Using connection As SqlConnection = _Database.GetNewDbConnection(),
                          command As New SqlCommand("INSERT INTO [ReservedMedia] ([MediaId], [ItemStatus], [ItemTitle], [ItemDescription], [LocationName], [ReservedDateUtc]) " &
                                                    "VALUES (@MediaId, @ItemStatus, @ItemTitle, @ItemDescription, @LocationName, @ReservedDateUtc)", connection)
                        command.Parameters.AddWithValue("@MediaId", mediaId)
                        command.Parameters.AddWithValue("@ItemStatus", CInt(itemStatus))
                        command.Parameters.AddWithValue("@ItemTitle", itemTitle)
                        command.Parameters.AddWithValue("@ItemDescription", itemDescription)
                        command.Parameters.AddWithValue("@LocationName", locationName)
                        command.Parameters.AddWithValue("@ReservedDateUtc", Date.UtcNow)
                        command.ExecuteNonQuery()
                    End Using
                    Return True
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                    ReportError($"reserving media item {mediaId}", ex, silent)
                    Return False
                End Try
            End Function)
    End Function

    ''' <summary>
    ''' Frees an id that ReserveItem held; True also when it was not reserved.
    ''' </summary>
    Public Function ReleaseReservedItemAsync(mediaId As Integer, silent As Boolean) As Task(Of Boolean)
        Return Task.Run(
            Function()
                Try
                    Using connection As SqlConnection = _Database.GetNewDbConnection()
                        ReleaseReservedItem(connection, Nothing, mediaId)
                    End Using
                    Return True
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                    ReportError($"releasing media item {mediaId}", ex, silent)
                    Return False
                End Try
            End Function)
    End Function

    Private Shared Sub ReleaseReservedItem(connection As SqlConnection, transaction As SqlTransaction, mediaId As Integer)
        Using command As New SqlCommand("DELETE FROM [ReservedMedia] WHERE [MediaId] = @MediaId", connection, transaction)
            command.Parameters.AddWithValue("@MediaId", mediaId)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The item at the id, with everything WriteItem wrote of it unless additionalInfo is None
    ''' (then its id, title and audio file); Nothing when there is none or it can't be read. The
    ''' callers pass either value for flag, which changes nothing here.
    ''' </summary>
    Public Function ReadItem(mediaId As Integer, Optional additionalInfo As MediaItem.AdditionalInfoEnum = MediaItem.AdditionalInfoEnum.All, Optional flag As Boolean = False, Optional silent As Boolean = True) As MediaItem
        EnterMethod2(DbCoreShared.DebugMode, mediaId.ToString())
        Dim item As MediaItem
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand("SELECT [ItemTitle], [ItemData], [CreatedDateUtc], [LastModifiedDateUtc] FROM [Media] WHERE [MediaId] = @MediaId", connection)
                command.Parameters.AddWithValue("@MediaId", mediaId)
                Using reader As SqlDataReader = command.ExecuteReader()
                    If Not reader.Read() Then
                        ExitMethod2(DbCoreShared.DebugMode, "none")
                        Return Nothing
                    End If
                    Dim data As String = reader.GetString(1)
                    If additionalInfo = MediaItem.AdditionalInfoEnum.None OrElse data = "" Then
                        item = New MediaItem(mediaId)
                    Else
                        item = ReadItemData(data)
                    End If
                    item.MediaId = mediaId
                    item.ItemTitle = reader.GetString(0)
                    item.CreatedDateTime = Date.SpecifyKind(reader.GetDateTime(2), DateTimeKind.Utc).ToLocalTime()
                    item.LastModifiedDateTime = Date.SpecifyKind(reader.GetDateTime(3), DateTimeKind.Utc).ToLocalTime()
                End Using
            End Using
            If item.MediaLocation = "" AndAlso Not String.IsNullOrWhiteSpace(_Database.FileLocations?.Media) Then item.MediaLocation = GetItemFilename(mediaId)
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is SerializationException OrElse TypeOf ex Is Xml.XmlException
            ReportError($"reading media item {mediaId}", ex, silent)
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return Nothing
        End Try
        ExitMethod2(DbCoreShared.DebugMode, item.ToString())
        Return item
    End Function

    ''' <summary>
    ''' The item as WriteItem keeps it in [ItemData].
    ''' </summary>
    Friend Shared Function ReadItemData(data As String) As MediaItem
        Using stream As New IO.StringReader(data), xml As System.Xml.XmlReader = System.Xml.XmlReader.Create(stream)
            Return DirectCast(New DataContractSerializer(GetType(MediaItem)).ReadObject(xml), MediaItem)
        End Using
    End Function

    ''' <summary>
    ''' Writes the item at its id, adding it or replacing the one there, and frees the id if it
    ''' was reserved. With additionalInfo None only its title is written (an item added so has
    ''' nothing more); otherwise the whole item, its timings, custom fields and scheduling too.
    ''' Unless flags say otherwise, the write goes into the history (LogActionToHistory).
    ''' </summary>
    Public Function WriteItem(item As MediaItem, Optional additionalInfo As MediaItem.AdditionalInfoEnum = MediaItem.AdditionalInfoEnum.All, Optional flags As WriteMediaItemFlags = WriteMediaItemFlags.None) As Boolean
        EnterMethod2(DbCoreShared.DebugMode, item.ToString())
        Dim added As Boolean
        Try
            If (flags And WriteMediaItemFlags.SkipCheckTimingInfo) = 0 Then item.CheckTimings()
            Dim data As String = Nothing
            If additionalInfo <> MediaItem.AdditionalInfoEnum.None Then
                Dim text As New Text.StringBuilder
                Using xml As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(text)
                    Call New DataContractSerializer(GetType(MediaItem)).WriteObject(xml, item)
                End Using
                data = text.ToString()
            End If
            Using connection As SqlConnection = _Database.GetNewDbConnection(), transaction As SqlTransaction = connection.BeginTransaction()
                Using command As New SqlCommand("UPDATE [Media] SET [ItemTitle] = @ItemTitle, [LastModifiedDateUtc] = @LastModifiedDateUtc" &
                                                If(data Is Nothing, "", ", [ItemData] = @ItemData") & " WHERE [MediaId] = @MediaId", connection, transaction)
                    command.Parameters.AddWithValue("@MediaId", item.MediaId)
                    command.Parameters.AddWithValue("@ItemTitle", item.ItemTitle)
                    command.Parameters.AddWithValue("@LastModifiedDateUtc", Date.UtcNow)
                    If data IsNot Nothing Then command.Parameters.AddWithValue("@ItemData", data)
                    added = command.ExecuteNonQuery() = 0
                    If added Then
                        command.CommandText = "INSERT INTO [Media] ([MediaId], [ItemTitle], [LastModifiedDateUtc], [ItemData]) VALUES (@MediaId, @ItemTitle, @LastModifiedDateUtc, @ItemData)"
                        If data Is Nothing Then command.Parameters.AddWithValue("@ItemData", "")
                        command.ExecuteNonQuery()
                    End If
                End Using
                ReleaseReservedItem(connection, transaction, item.MediaId)
                transaction.Commit()
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is SerializationException
            ReportError($"writing media item {item.MediaId}", ex, (flags And WriteMediaItemFlags.SuppressErrors) <> 0)
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return False
        End Try
        If (flags And WriteMediaItemFlags.DontLogHistory) = 0 Then
            LogActionToHistory(If(added, SecurityLogging.MediaWallEventIdsEnum.CreateNewAudio, SecurityLogging.MediaWallEventIdsEnum.UpdateMediaItem), item.MediaId)
        End If
        If added Then RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs With {.Action = MyriadMediaEventArgsBase.ActionFlags.ItemAdded, .MediaId = item.MediaId, .ParamObject = item})
        ExitMethod2(DbCoreShared.DebugMode, If(added, "added", "updated"))
        Return True
    End Function

    ''' <summary>
    ''' Keeps which of the list's items ([NextToPlayIndex], 0 based) plays next; False when there
    ''' is no list at the id or it can't be written.
    ''' </summary>
    Public Function WriteMediaListItemNextToPlay(mediaId As Integer, index As Integer, Optional silent As Boolean = True) As Boolean
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand("UPDATE [Media] SET [NextToPlayIndex] = @Index WHERE [MediaId] = @MediaId", connection)
                command.Parameters.AddWithValue("@MediaId", mediaId)
                command.Parameters.AddWithValue("@Index", index)
                Return command.ExecuteNonQuery() > 0
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"writing the next item of media list {mediaId}", ex, silent)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets when the item last changed ([LastModifiedDateUtc]) to lastUpdatedUtc, leaving the
    ''' rest of it; False when it can't be written.
    ''' </summary>
    Public Function WriteItemLastUpdatedAsync(mediaId As Integer, lastUpdatedUtc As Date) As Task(Of Boolean)
        Return Task.Run(
            Function()
                Try
                    Using connection As SqlConnection = _Database.GetNewDbConnection(),
                          command As New SqlCommand("UPDATE [Media] SET [LastModifiedDateUtc] = @LastModifiedDateUtc WHERE [MediaId] = @MediaId", connection)
                        command.Parameters.AddWithValue("@MediaId", mediaId)
                        command.Parameters.AddWithValue("@LastModifiedDateUtc", lastUpdatedUtc)
                        command.ExecuteNonQuery()
                    End Using
                    Return True
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                    ReportError($"writing when media item {mediaId} last changed", ex, True)
                    Return False
                End Try
            End Function)
    End Function

    ''' <summary>
    ''' The media range ([MediaRanges]) the id is in; Nothing when it is in none, or they can't
    ''' be read.
    ''' </summary>
    Public Function ReadMediaRangeForId(mediaId As Integer) As MediaRange
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand("SELECT [StartMediaId], [EndMediaId], [ItemType], [IsSweeper], [BackColor], [TextColor], [NormaliseMode], [NormaliseLevel] " &
                                            "FROM [MediaRanges] WHERE @MediaId BETWEEN [StartMediaId] AND [EndMediaId] ORDER BY [StartMediaId]", connection)
                command.Parameters.AddWithValue("@MediaId", mediaId)
                Using reader As SqlDataReader = command.ExecuteReader()
                    If Not reader.Read() Then Return Nothing
                    Dim range As New MediaRange With {.StartMediaId = reader.GetInt32(0), .EndMediaId = reader.GetInt32(1), .ItemType = reader.GetInt32(2), .IsSweeper = reader.GetBoolean(3)}
                    With range.Settings
                        If Not reader.IsDBNull(4) Then .BackColor = reader.GetInt32(4)
                        If Not reader.IsDBNull(5) Then .TextColor = reader.GetInt32(5)
                        .NormaliseMode = CType(reader.GetInt32(6), NormaliseModeEnum)
                        .NormaliseLevel = reader.GetInt32(7)
                    End With
                    Return range
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"reading the media range of id {mediaId}", ex, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Moves the item to the id toMediaId, which must be free, with its files (audio, peak file,
    ''' images); False when it can't be. The callers pass either Nothing or a ProgressClass for
    ''' progress, which is set to 100 when done.
    ''' </summary>
    Public Function MoveItemAsync(fromMediaId As Integer, toMediaId As Integer, progress As ProgressClass, silent As Boolean) As Task(Of Boolean)
        Return Task.Run(Function() TransferItem(fromMediaId, toMediaId, progress, silent, True))
    End Function

    ''' <summary>
    ''' Copies the item to the id toMediaId, which must be free, with its files (audio, peak
    ''' file, images); False when it can't be.
    ''' </summary>
    Public Function CopyItemAsync(fromMediaId As Integer, toMediaId As Integer, progress As ProgressClass, silent As Boolean) As Task(Of Boolean)
        Return Task.Run(Function() TransferItem(fromMediaId, toMediaId, progress, silent, False))
    End Function

    ''' <summary>
    ''' Writes the item at fromMediaId at toMediaId, its files (those in the media folder named
    ''' after its file title) renamed to the new one, and, to move it, removes it from
    ''' fromMediaId.
    ''' </summary>
    Private Function TransferItem(fromMediaId As Integer, toMediaId As Integer, progress As ProgressClass, silent As Boolean, move As Boolean) As Boolean
        EnterMethod2(DbCoreShared.DebugMode, $"{fromMediaId} to {toMediaId}, move {move}")
        Try
            Dim item As MediaItem = ReadItem(fromMediaId, MediaItem.AdditionalInfoEnum.All, False, silent)
            If item Is Nothing Then Throw New InvalidOperationException($"There is no media item {fromMediaId}")
            If Not IsMediaIdValid(toMediaId) OrElse ReadItemTitle(toMediaId) IsNot Nothing Then Throw New InvalidOperationException($"Media id {toMediaId} is not free")
            Dim fromTitle As String = GetMediaItemFileTitle(fromMediaId), toTitle As String = GetMediaItemFileTitle(toMediaId)
            Dim folder As String = _Database.FileLocations.Media
            For Each file In IO.Directory.GetFiles(folder, fromTitle & ".*").Concat(IO.Directory.GetFiles(folder, fromTitle & "_*"))
                Dim target As String = IO.Path.Combine(folder, toTitle & IO.Path.GetFileName(file).Substring(fromTitle.Length))
                If move Then IO.File.Move(file, target) Else IO.File.Copy(file, target)
                If String.Equals(file, item.MediaLocation, StringComparison.OrdinalIgnoreCase) Then item.MediaLocation = target
            Next
            item.MediaId = toMediaId
            If Not WriteItem(item, MediaItem.AdditionalInfoEnum.All, WriteMediaItemFlags.SkipCheckTimingInfo Or If(silent, WriteMediaItemFlags.SuppressErrors, WriteMediaItemFlags.None)) Then
                ExitMethod2(DbCoreShared.DebugMode, "failed")
                Return False
            End If
            If move Then
                ' The moved item keeps when it was added.
                Using connection As SqlConnection = _Database.GetNewDbConnection(),
                      command As New SqlCommand("UPDATE [Media] SET [CreatedDateUtc] = @CreatedDateUtc WHERE [MediaId] = @ToMediaId; DELETE FROM [Media] WHERE [MediaId] = @MediaId", connection)
                    command.Parameters.AddWithValue("@ToMediaId", toMediaId)
                    command.Parameters.AddWithValue("@CreatedDateUtc", item.CreatedDateTime.Value.ToUniversalTime())
                    command.Parameters.AddWithValue("@MediaId", fromMediaId)
                    command.ExecuteNonQuery()
                End Using
                RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs With {.Action = MyriadMediaEventArgsBase.ActionFlags.ItemDeleted, .MediaId = fromMediaId})
            End If
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ReportError($"{If(move, "moving", "copying")} media item {fromMediaId} to {toMediaId}", ex, silent)
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return False
        End Try
        If progress IsNot Nothing Then progress.CurrentActionProgress = 100
        ExitMethod2(DbCoreShared.DebugMode, "Success")
        Return True
    End Function

    ''' <summary>
    ''' The album titles of the items, each once, in order, with current among them when it is
    ''' not empty (so that a list of them shows the item's own).
    ''' </summary>
    Public Function ReadAllAlbumTitlesAsync(current As String) As Task(Of List(Of String))
        Return Task.Run(Function() ReadAllValues(Function(item) item.AlbumTitle, current))
    End Function

    ''' <summary>
    ''' The values of a field of the items' copyright information (fieldName: a property of
    ''' MediaCopyright, "Performer" say), each once, in order, with current among them when it is
    ''' not empty.
    ''' </summary>
    Public Function ReadAllCopyrightFieldEntriesAsync(fieldName As String, current As String) As Task(Of List(Of String))
        Dim field = GetType(MediaCopyright).GetProperty(fieldName)
        Return Task.Run(Function() ReadAllValues(Function(item) If(item.Copyright Is Nothing, Nothing, CStr(field.GetValue(item.Copyright))), current))
    End Function

    ''' <summary>
    ''' A value of every item written whole, each once, in order, with current; empty when the
    ''' items can't be read.
    ''' </summary>
    Private Function ReadAllValues(valueOf As Func(Of MediaItem, String), current As String) As List(Of String)
        Dim values As New SortedSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
        If current > "" Then values.Add(current)
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand("SELECT [ItemData] FROM [Media] WHERE [ItemData] <> @Empty", connection)
                command.Parameters.AddWithValue("@Empty", "")
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim value As String = valueOf(ReadItemData(reader.GetString(0)))
                        If value > "" Then values.Add(value)
                    End While
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is SerializationException OrElse TypeOf ex Is Xml.XmlException
            ReportError("reading the media items' values", ex, True)
        End Try
        Return values.ToList()
    End Function

    ''' <summary>
    ''' Puts an event of the Media Wall area (eventId: SecurityLogging.MediaWallEventIdsEnum) on
    ''' the item into the history: the database's LogActionEvent, which the program adds to the
    ''' directory, as done by the current user.
    ''' </summary>
    Public Sub LogActionToHistory(eventId As Integer, mediaId As Integer, Optional action As String = "", Optional strDetails As String = "", Optional eventStatus As EventItem.DirectoryEventStatusEnum = EventItem.DirectoryEventStatusEnum.Success)
        Dim details As String = String.Join(": ", {$"Media item {mediaId}", action, strDetails}.Where(Function(s) s > ""))
        _Database.OnLogAction(New EventItem(SecurityLogging.ApplicationAreaEnum.MediaWall, eventId, details, eventStatus) With {.ContactReference = If(_Database.CurrentUser?.Reference, 0)})
    End Sub

#End Region

#Region "import"

    ''' <summary>
    ''' Makes an item at the id, which must be free, of the audio file, titled with the file's
    ''' name. A WAV file is taken as it is; the other formats are converted to WAV.
    ''' </summary>
    Public Async Function ImportMediaFileAsync(mediaId As Integer, fileName As String, p As ImportMediaFileParams, silent As Boolean) As Task(Of ImportMediaFileResult)
        Return Await Task.Run(
            Function() ImportItem(mediaId, fileName, p.Progress, silent,
                                  Function(audio)
                                      If (p.Flags And ImportMediaFileParams.ImportFlags.AdjustTopOfAudio) <> 0 Then
                                          If New CopyAudioFile With {.AutoTop = True}.CopyAudioFile(fileName, audio, Nothing, silent) <> CopyAudioFile.CopyResultEnum.Success Then
                                              Throw New IO.InvalidDataException($"The top of '{fileName}' can't be cut")
                                          End If
                                      Else
                                          Select Case AudioFormat.GetAudioFormatTypeFromFileExtension(fileName)
                                              Case AudioFormat.FormatTypeEnum.WAV
                                                  IO.File.Copy(fileName, audio, True)
                                              Case AudioFormat.FormatTypeEnum.Unknown
                                                  Throw New IO.InvalidDataException($"'{fileName}' is not an audio file")
                                              Case Else
                                                  ConvertAudioFile(fileName, audio, "-codec:a pcm_s16le -f wav")
                                          End Select
                                      End If
                                      If (p.Flags And ImportMediaFileParams.ImportFlags.CreatePeakFile) <> 0 Then Call New PeakFile().ScanAudioFile(audio, PeakFile.GetPeakFilename(audio), True)
                                      Return IO.Path.GetFileNameWithoutExtension(fileName)
                                  End Function))
    End Function

    ''' <summary>
    ''' Makes an item at the id, which must be free, of the transport file's data and audio.
    ''' </summary>
    Public Async Function ImportTransportFileAsync(mediaId As Integer, fileName As String, p As ImportTransportFileParams, silent As Boolean) As Task(Of ImportMediaFileResult)
        Return Await Task.Run(
            Function() ImportItem(mediaId, fileName, p.Progress, silent,
                                  Function(audio)
                                      Using zip As ZipArchive = ZipFile.OpenRead(fileName)
                                          Dim item As ZipArchiveEntry = zip.GetEntry(TransportItemEntry)
                                          Dim audioEntry As ZipArchiveEntry = zip.GetEntry(TransportAudioEntry)
                                          If item Is Nothing OrElse audioEntry Is Nothing Then Throw New IO.InvalidDataException($"'{fileName}' is not a transport file")
                                          audioEntry.ExtractToFile(audio, True)
                                          Using stream As IO.Stream = item.Open()
                                              Return ReadXmlValue(XElement.Load(stream), "ItemTitle", "")
                                          End Using
                                      End Using
                                  End Function))
    End Function

    ''' <summary>
    ''' writeAudio writes the item's audio to the file it is given and returns the item's title;
    ''' the audio must then be a WAV file. The item is as long as its audio.
    ''' </summary>
    Private Function ImportItem(mediaId As Integer, fileName As String, progress As ProgressClass, silent As Boolean, writeAudio As Func(Of String, String)) As ImportMediaFileResult
        EnterMethod2(DbCoreShared.DebugMode, $"'{fileName}' into {mediaId}")
        Dim result As New ImportMediaFileResult
        Dim audio As String = Nothing
        Try
            If ReadItemTitle(mediaId) IsNot Nothing Then Throw New InvalidOperationException($"Media id {mediaId} is in use")
            audio = GetItemFilename(mediaId)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(audio)))
            Dim title As String = writeAudio(audio)
            If Not IsWavFile(audio) Then Throw New IO.InvalidDataException($"The audio of '{fileName}' is not a WAV file")
            Dim item As New MediaItem(mediaId, title, ReadAudioFileLength(audio))
            If progress IsNot Nothing Then progress.CurrentActionProgress = 50
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand("INSERT INTO [Media] ([MediaId], [ItemTitle], [LastModifiedDateUtc]) VALUES (@MediaId, @ItemTitle, @LastModifiedDateUtc)", connection)
                command.Parameters.AddWithValue("@MediaId", mediaId)
                command.Parameters.AddWithValue("@ItemTitle", title)
                command.Parameters.AddWithValue("@LastModifiedDateUtc", Date.UtcNow)
                command.ExecuteNonQuery()
                ReleaseReservedItem(connection, Nothing, mediaId)
            End Using
            WriteItem(item, , WriteMediaItemFlags.DontLogHistory Or WriteMediaItemFlags.SuppressErrors)
            item.MediaLocation = audio
            result.Success = True
            RaiseEvent ActionEvent(Me, New MyriadMediaActionEventArgs With {.Action = MyriadMediaEventArgsBase.ActionFlags.ItemAdded, .MediaId = mediaId, .ParamObject = item})
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException OrElse
                                   TypeOf ex Is IO.InvalidDataException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException OrElse
                                   TypeOf ex Is Xml.XmlException
            result.FailureReason = ReportError($"importing '{fileName}' into media item {mediaId}", ex, silent)
            If audio IsNot Nothing AndAlso IO.File.Exists(audio) Then IO.File.Delete(audio)
        End Try
        If result.Success AndAlso progress IsNot Nothing Then progress.CurrentActionProgress = 100
        ExitMethod2(DbCoreShared.DebugMode, result.ToString())
        Return result
    End Function

#End Region

#Region "export"

    ''' <summary>
    ''' Writes the item's audio to the file in the format p.AudioFormat gives, at its BitRate
    ''' (kbit/s) when that is above 0. False when there is no such item or the file can't be
    ''' written.
    ''' </summary>
    Public Function ExportMediaFile(mediaId As Integer, fileName As String, p As ExportFileParams, silent As Boolean) As Boolean
        Return ExportItem(mediaId, fileName, p.Progress, silent,
                          Sub(audio)
                              Dim format As AudioFormat = If(p.AudioFormat, New AudioFormat)
                              If format.FormatType = AudioFormat.FormatTypeEnum.WAV Then
                                  IO.File.Copy(audio, fileName, True)
                              ElseIf _Encoders.ContainsKey(format.FormatType) Then
                                  ConvertAudioFile(audio, fileName, _Encoders(format.FormatType) & If(format.BitRate > 0, $" -b:a {format.BitRate}k", ""))
                              Else
                                  Throw New NotSupportedException($"Audio files of format {format.FormatType} can't be written")
                              End If
                          End Sub)
    End Function

    ''' <summary>
    ''' Writes the item's data and audio to a transport file. False when there is no such item
    ''' or the file can't be written.
    ''' </summary>
    Public Function ExportTransportFile(mediaId As Integer, fileName As String, p As ExportTransportFileParams, silent As Boolean) As Boolean
        Return ExportItem(mediaId, fileName, p.Progress, silent,
                          Sub(audio)
                              Using zip As New ZipArchive(IO.File.Create(fileName), ZipArchiveMode.Create)
                                  Using stream As IO.Stream = zip.CreateEntry(TransportItemEntry).Open()
                                      Call New XElement("MediaItem", ToXElement(mediaId, "MediaId"), ToXElement(ReadItemTitle(mediaId), "ItemTitle")).Save(stream)
                                  End Using
                                  zip.CreateEntryFromFile(audio, TransportAudioEntry)
                              End Using
                          End Sub)
    End Function

    ''' <summary>
    ''' writeFile writes the file from the item's audio file, which it is given.
    ''' </summary>
    Private Function ExportItem(mediaId As Integer, fileName As String, progress As ProgressClass, silent As Boolean, writeFile As Action(Of String)) As Boolean
        EnterMethod2(DbCoreShared.DebugMode, $"{mediaId} to '{fileName}'")
        Try
            If ReadItemTitle(mediaId) Is Nothing Then Throw New InvalidOperationException($"There is no media item {mediaId}")
            Dim audio As String = GetItemFilename(mediaId)
            If Not IO.File.Exists(audio) Then Throw New IO.FileNotFoundException($"The audio of media item {mediaId} is missing", audio)
            writeFile(audio)
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException OrElse
                                   TypeOf ex Is IO.InvalidDataException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            ReportError($"exporting media item {mediaId} to '{fileName}'", ex, silent)
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return False
        End Try
        If progress IsNot Nothing Then progress.CurrentActionProgress = 100
        ExitMethod2(DbCoreShared.DebugMode, "exported")
        Return True
    End Function

#End Region

#Region "images"

    Private Shared ReadOnly _ImageExtensions As String() = {".jpg", ".jpeg", ".png", ".gif", ".bmp"}

    ''' <summary>
    ''' The item's images: the image files in the media folder named after the item, its file
    ''' title and "_" and a number (ImportImageForMediaItem), in order of the number. The callers
    ''' pass either value for flag, which changes nothing here.
    ''' </summary>
    Public Function ReadItemImages(mediaId As Integer, Optional flag As Boolean = False) As List(Of MediaImage)
        Dim folder As String = _Database.FileLocations?.Media
        If String.IsNullOrWhiteSpace(folder) OrElse Not IO.Directory.Exists(folder) Then Return New List(Of MediaImage)
        Dim index = Function(file As String) CInt(Val(IO.Path.GetFileNameWithoutExtension(file).Substring(GetMediaItemFileTitle(mediaId).Length + 1)))
        Return IO.Directory.GetFiles(folder, GetMediaItemFileTitle(mediaId) & "_*").
            Where(Function(f) _ImageExtensions.Contains(IO.Path.GetExtension(f).ToLowerInvariant())).
            OrderBy(index).Select(Function(f) New MediaImage With {.Location = f}).ToList()
    End Function

    ''' <summary>
    ''' The file of the item's first image, of imageType; "" when the item has no image. The
    ''' items of mediaType keep their images as ReadItemImages reads them.
    ''' </summary>
    Public Function GetMediaItemImageFilename(mediaId As Integer, mediaType As MediaType, imageType As MediaImage.ImageTypeEnum) As String
        Dim image As MediaImage = ReadItemImages(mediaId).FirstOrDefault()
        Return If(image Is Nothing, "", image.GetLocation(imageType))
    End Function

    ''' <summary>
    ''' Copies the image file in as the item's image number index (from 1), replacing one of
    ''' that number. Nothing when it can't be copied.
    ''' </summary>
    Public Function ImportImageForMediaItem(mediaId As Integer, fileName As String, index As Integer, silent As Boolean) As MediaImage
        Try
            If Not _ImageExtensions.Contains(IO.Path.GetExtension(fileName).ToLowerInvariant()) Then Throw New IO.InvalidDataException($"'{fileName}' is not an image file")
            Dim title As String = $"{GetMediaItemFileTitle(mediaId)}_{index}"
            For Each earlier In ReadItemImages(mediaId).Where(Function(i) IO.Path.GetFileNameWithoutExtension(i.Location) = title)
                IO.File.Delete(earlier.Location)
            Next
            Dim image As New MediaImage With {.Location = IO.Path.Combine(_Database.FileLocations.Media, title & IO.Path.GetExtension(fileName).ToLowerInvariant())}
            IO.File.Copy(fileName, image.Location, True)
            Return image
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
            ReportError($"importing '{fileName}' as an image of media item {mediaId}", ex, silent)
            Return Nothing
        End Try
    End Function

#End Region

#Region "audio files"

    ''' <summary>
    ''' Scans the item's audio file (MediaLocation) and writes its peak file beside it
    ''' (Multimedia5.PeakFile); progress, when given, shows how far the scan has got and how it
    ''' ended. False when the audio can't be scanned or the peak file written.
    ''' </summary>
    Public Shared Function CreatePeakFile(item As MediaItem, progress As ProgressItem, silent As Boolean) As Boolean
        EnterMethod2(DbCoreShared.DebugMode, item.MediaLocation)
        Dim peaks As New PeakFile()
        Dim result As PeakFile.PeakFileErrorEnum = peaks.ScanAudioFile(item.MediaLocation, PeakFile.GetPeakFilename(item.MediaLocation), True,
                                                                       If(progress Is Nothing, Nothing, New Progress(Of Double)(Sub(percent) progress.Progress = percent)))
        If progress IsNot Nothing Then progress.Success = If(result = PeakFile.PeakFileErrorEnum.None, ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.Failure)
        If result <> PeakFile.PeakFileErrorEnum.None Then
            ReportError($"creating the peak file of media item {item.MediaId}: {peaks.LastErrorDescription}", Nothing, silent)
            ExitMethod2(DbCoreShared.DebugMode, result.ToString())
            Return False
        End If
        ExitMethod2(DbCoreShared.DebugMode, "created")
        Return True
    End Function

    ''' <summary>
    ''' Whether the file is a RIFF WAVE file with a format chunk before its data chunk.
    ''' </summary>
    Private Shared Function IsWavFile(fileName As String) As Boolean
        Using reader As New IO.BinaryReader(IO.File.OpenRead(fileName))
            Dim readId = Function() Text.Encoding.ASCII.GetString(reader.ReadBytes(4))
            If reader.BaseStream.Length < 12 OrElse readId() <> "RIFF" Then Return False
            reader.ReadUInt32()
            If readId() <> "WAVE" Then Return False
            Dim hasFormat As Boolean = False
            Do While reader.BaseStream.Position + 8 <= reader.BaseStream.Length
                Dim id As String = readId()
                Dim size As Long = reader.ReadUInt32()
                If id = "data" Then Return hasFormat
                hasFormat = hasFormat OrElse id = "fmt "
                reader.BaseStream.Seek(size + size Mod 2, IO.SeekOrigin.Current)
            Loop
            Return False
        End Using
    End Function

#End Region

End Class
