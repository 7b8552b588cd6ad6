''' <summary>
''' The media items of a Myriad database: each is a row of [Media] (its title, and when it last
''' changed) and its audio, a WAV file in the profile's media folder (FileLocations.Media) named
''' after its id. A transport file is a zip of one item: its data in MediaItem.xml
''' (&lt;MediaItem&gt;&lt;MediaId&gt; the id it was exported from, &lt;ItemTitle&gt;) and its audio in
''' Audio.wav. Audio files of the other formats of <see cref="AudioFormat.FormatTypeEnum"/>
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

    Public Class ImportMediaFileParams
        Public Property Progress As ProgressClass
    End Class

    Public Class ImportTransportFileParams
        Public Property Progress As ProgressClass
    End Class

    Public Class ExportFileParams
        Public Property Progress As ProgressClass
        Public Property AudioFormat As AudioFormat
    End Class

    Public Class ExportTransportFileParams
        Public Property Progress As ProgressClass
    End Class

#End Region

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
    ''' The item's audio file in the media folder.
    ''' </summary>
    Private Function GetItemFilename(mediaId As Integer) As String
        If String.IsNullOrWhiteSpace(_Database.FileLocations?.Media) Then Throw New InvalidOperationException("The profile names no media folder (FileLocations.Media)")
        Return IO.Path.Combine(_Database.FileLocations.Media, GetMediaItemFileTitle(mediaId) & ".wav")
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
    ''' Removes the item and its audio; True also when there is no item at the id.
    ''' </summary>
    Public Async Function DeleteItemAsync(mediaId As Integer, progress As ProgressClass, silent As Boolean) As Task(Of Boolean)
        Return Await Task.Run(
            Function()
                EnterMethod2(DbCoreShared.DebugMode, mediaId.ToString())
                Try
                    Using connection As SqlConnection = _Database.GetNewDbConnection(), transaction As SqlTransaction = connection.BeginTransaction(),
                          command As New SqlCommand("DELETE FROM [Media] WHERE [MediaId] = @MediaId", connection, transaction)
                        command.Parameters.AddWithValue("@MediaId", mediaId)
                        If command.ExecuteNonQuery() > 0 AndAlso IO.File.Exists(GetItemFilename(mediaId)) Then IO.File.Delete(GetItemFilename(mediaId))
                        transaction.Commit()
                    End Using
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    ReportError($"deleting media item {mediaId}", ex, silent)
                    ExitMethod2(DbCoreShared.DebugMode, "failed")
                    Return False
                End Try
                If progress IsNot Nothing Then progress.CurrentActionProgress = 100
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
                                      Select Case AudioFormat.GetAudioFormatTypeFromFileExtension(fileName)
                                          Case AudioFormat.FormatTypeEnum.WAV
                                              IO.File.Copy(fileName, audio, True)
                                          Case AudioFormat.FormatTypeEnum.Unknown
                                              Throw New IO.InvalidDataException($"'{fileName}' is not an audio file")
                                          Case Else
                                              ConvertAudioFile(fileName, audio, "-codec:a pcm_s16le -f wav")
                                      End Select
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
    ''' the audio must then be a WAV file.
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
            If progress IsNot Nothing Then progress.CurrentActionProgress = 50
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand("INSERT INTO [Media] ([MediaId], [ItemTitle], [LastModifiedDateUtc]) VALUES (@MediaId, @ItemTitle, @LastModifiedDateUtc)", connection)
                command.Parameters.AddWithValue("@MediaId", mediaId)
                command.Parameters.AddWithValue("@ItemTitle", title)
                command.Parameters.AddWithValue("@LastModifiedDateUtc", Date.UtcNow)
                command.ExecuteNonQuery()
            End Using
            result.Success = True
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

#Region "audio files"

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
