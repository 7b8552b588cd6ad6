' Lets a user pick a legacy Playout 4 SQL Server database and copy selected fields from it onto
' the media items passed in by the calling window. A chosen LegacyDatabaseDescription together
' with at least one ticked option in Params enables StartProcessCommand, and changes to either
' make the command re-evaluate. Running the command builds one SELECT for the Songs table and one
' for the Links table from the ticked options. For each media item it then reads the full record
' from the Myriad database, looks its MediaId up by HDReference in the legacy tables, and merges
' the returned columns through UpdateStringField and UpdateField. An item is written back only
' when something changed, and IsBusy is held true for the whole run, which blocks closing the
' window.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports Prism.Commands

''' <summary>
''' Window to import Media Info fromn Legacy Playout 4 Database
''' </summary>
Public Class ImportInfoFromPlayout4Window : Implements INotifyPropertyChanged
#Region " INotifyPropertyChanged Implementation "

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with this window as sender; passing Nothing as the name, as the
    ''' Params setter does, tells WPF bindings that every property may have changed.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

    ''' <inheritdoc cref="MyriadDatabase"/>
    Public Property MyriadDatabase As MyriadDatabase
    ''' <inheritdoc cref="WindowWatcher"/>
    Private ReadOnly _MetricsWatcher As New WindowWatcher(Me)
    ''' <inheritdoc cref="MediaItemViewModel"/>
    Private ReadOnly _mediaItems As List(Of MediaItemViewModel)
    ''' <inheritdoc cref="_StationId"/>
    Private _StationId As Integer = 0

    ''' <inheritdoc cref="StationId"/>
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            ' The equality guard keeps bindings from being notified when the same station id is
            ' assigned again.
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged(NameOf(StationId))
            End If
        End Set
    End Property

    ''' <inheritdoc cref="_IsBusy"/>
    Private _IsBusy As Boolean
    ''' <summary>
    ''' Flag indicating whether or not this UI is busy reading or writing from the database
    ''' </summary>
    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            ' Only a real change notifies; the command requery lets controls bound to
            ' StartProcessCommand refresh their enabled state when a run starts or ends.
            If Not _IsBusy.Equals(value) Then
                _IsBusy = value
                NotifyPropertyChanged(NameOf(IsBusy))
                StartProcessCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    ''' <inheritdoc cref="_LegacyDatabaseDescription"/>
    Private _LegacyDatabaseDescription As DatabaseDescription
    ''' <summary>
    ''' Gets or sets the <see cref="DatabaseDescription"/> used for this process
    ''' </summary>
    Public Property LegacyDatabaseDescription As DatabaseDescription
        Get
            Return _LegacyDatabaseDescription
        End Get
        Set(value As DatabaseDescription)
            ' The Nothing check is needed because Equals cannot be called on a missing
            ' description; as a result, assigning while the field is Nothing always notifies, even
            ' when the new value is also Nothing.
            If _LegacyDatabaseDescription Is Nothing OrElse Not _LegacyDatabaseDescription.Equals(value) Then
                _LegacyDatabaseDescription = value
                NotifyPropertyChanged(NameOf(LegacyDatabaseDescription))
                ' The chosen database is one of the two inputs to CanExecuteStartProcess, so the
                ' command is told to re-evaluate whenever it changes.
                StartProcessCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backing field for <see cref="Params"/>
    ''' </summary>
    WithEvents _Params As New ImportInfoFromPlayout4Params

    ''' <summary>
    ''' Paramaters needed for the import process
    ''' </summary>
    Public Property Params As ImportInfoFromPlayout4Params
        Get
            Return _Params
        End Get
        Set(value As ImportInfoFromPlayout4Params)
            ' Because _Params is declared WithEvents, assigning a new instance here also moves the
            ' _Params_PropertyChanged handler from the old object to the new one.
            If _Params Is Nothing OrElse Not _Params.Equals(value) Then
                _Params = value
                ' Nothing as the property name makes every binding reread, since all option values
                ' may differ on the new instance.
                NotifyPropertyChanged(Nothing)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Command to start the process
    ''' </summary>
    Public ReadOnly Property StartProcessCommand As New DelegateCommand(AddressOf ExecuteStartProcessAsync, AddressOf CanExecuteStartProcess)

    ''' <summary>
    ''' <see cref="StartProcessCommand.CanExecute"/>
    ''' </summary>
    ''' <returns></returns>
    Private Function CanExecuteStartProcess() As Boolean

        ' can only execute a process if we have a legacy database and any import options selected
        Return LegacyDatabaseDescription IsNot Nothing AndAlso
            Params.HasAnyImportOptions

    End Function

    ''' <summary>
    ''' Update the field if necessary
    ''' </summary>
    ''' <param name="reader"></param>
    ''' <param name="fieldName"></param>
    ''' <param name="currentValue"></param>
    ''' <returns></returns>
    Private Function UpdateStringField(reader As SqlClient.SqlDataReader, fieldName As String,
                                       currentValue As String, ByRef isEdited As Boolean) As String

        ' SafeItem is given Nothing as its default, and the next two checks treat that Nothing as
        ' no legacy value, leaving the current one in place.
        Dim readerValue As String = reader.SafeItem(fieldName, DirectCast(Nothing, String))

        If readerValue Is Nothing Then Return currentValue
        ' Blank against blank counts as unchanged, so a legacy empty string neither overwrites a
        ' Nothing or whitespace value nor flags the item. Example: current Nothing with legacy ""
        ' returns Nothing unflagged; current "Pop" with legacy "" returns "" and flags the edit,
        ' clearing the field.
        If String.IsNullOrWhiteSpace(readerValue) AndAlso String.IsNullOrWhiteSpace(currentValue) Then Return currentValue

        ' String.Equals here is ordinal and case-sensitive, so "abba" arriving for "ABBA" counts
        ' as an edit. isEdited is only ever set, never cleared, so successive calls accumulate
        ' into one flag.
        If Not readerValue.Equals(currentValue) Then
            isEdited = True
        End If

        ' The legacy value is returned even when it is equal, so callers can always assign the
        ' result straight back to the property.
        Return readerValue

    End Function
    ''' <summary>
    ''' Update the field if necessary
    ''' </summary>
    Private Function UpdateField(Of t As Structure)(reader As SqlClient.SqlDataReader, fieldName As String,
                                       currentValue As t, ByRef isEdited As Boolean) As t

        ' With Nothing as the default, the fallback is the type's default value, such as 0, False
        ' or DateTime.MinValue, which the year and date callers below test against.
        Dim readerValue As t = reader.SafeItem(Of t)(fieldName, Nothing)

        ' Unlike UpdateStringField there is no blank check, so a legacy value equal to the type's
        ' default still replaces a different current value. Callers that pass a literal False for
        ' isEdited lose this flag, because VB passes a temporary for a ByRef literal.
        If Not readerValue.Equals(currentValue) Then
            isEdited = True
        End If

        Return readerValue

    End Function

    ''' <summary>
    ''' This is raised when someone attempts to close this window
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Me_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' While a run is in progress the close is refused; ExecuteStartProcessAsync clears IsBusy
        ' at the end of both its normal path and its error path.
        If _IsBusy Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Setting paramaters inside this window are transmitted to the <see cref="CanExecuteStartProcess"/> 
    ''' Method
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub _Params_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Params.PropertyChanged
        ' Each option tick on Params arrives here, so the start command can become enabled once
        ' HasAnyImportOptions turns true.
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
    End Sub

    ''' <summary>
    ''' Initialisation from parameters
    ''' </summary>
    ''' <param name="mediaItems">Media Items selected in the calling window to be updated</param>
    ''' <param name="myriadDatabase"></param>
    Public Sub New(mediaItems As List(Of MediaItemViewModel), myriadDatabase As MyriadDatabase)

        ' The list is kept by reference and only read when the import runs, where its Count drives
        ' both the confirmation text and the progress percentages. Field initializers such as
        ' StartProcessCommand and the metrics watcher have already run before these assignments.
        _mediaItems = mediaItems
        Me.MyriadDatabase = myriadDatabase

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Split this off as an async task, so Initialised can be properly waited for
    ''' </summary>
    ''' <returns></returns>
    Public Async Function InitialiseAsync() As Task

        ' Completes at once, so awaiting this method only yields an already finished task.
        Await Task.CompletedTask

    End Function

    Private Sub MediaMassChangerWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' WPF formats bound dates and numbers using the element's Language, which defaults to
        ' en-US, so it is set from the current thread culture to make displayed values follow the
        ' user's settings.
        Language = Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        HelperWpf.RemoveWindowControlBoxes(Me)

    End Sub

    ''' <summary>
    ''' Select a Legacy Database
    ''' </summary>
    Private Sub SelectLegacyDatabaseButton_Click(sender As Object, e As RoutedEventArgs) Handles SelectLegacyDatabaseButton.Click

        ' The current legacy database, if any, is passed so the selection window can preselect it.
        Dim selectionParams As New SelectDatabaseWindow.SelectDatabaseWindowParams
        If LegacyDatabaseDescription IsNot Nothing Then
            selectionParams.SelectedDatabase = LegacyDatabaseDescription.DBName
        End If
        ' Only Playout 4 type databases reachable through the shared SQL connection settings are
        ' offered; the returned value is the chosen database name.
        Dim selectedDatabase = SelectDatabaseWindow.Show(Me, My.Application.SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.Playout4, "Select database", selectionParams)

        ' An empty name means no database was chosen, and the existing LegacyDatabaseDescription
        ' is kept.
        If selectedDatabase = "" Then Exit Sub

        Using New WaitCursor

            Try
                ' The connection is opened against the chosen database only long enough to read
                ' its description, and the Using block disposes it afterwards.
                Using sqlConnection = My.Application.SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnection(selectedDatabase, False)
                    Dim databaseDescriptons As List(Of DatabaseDescription) = DatabaseDescription.ReadFromDatabase(sqlConnection, Nothing, False)
                    ' The first description read is taken; a Nothing list gives Nothing, which
                    ' leaves the start command disabled through the property setter.
                    LegacyDatabaseDescription = If(databaseDescriptons Is Nothing, Nothing, databaseDescriptons.FirstOrDefault)
                End Using
            Catch ex As Exception
                ' Failures are reported without rethrowing, and LegacyDatabaseDescription keeps
                ' its previous value.
                ReportError($"reading the database information from '{selectedDatabase}'", ex, False)
            End Try

        End Using

    End Sub

    ''' <summary>
    ''' Start importing data from the legacy database
    ''' </summary>
    Private Async Sub ExecuteStartProcessAsync()

        ' The default button is No, so pressing Enter cancels; only Yes goes on to record the
        ' click and start the import.
        If MessageBox.Show($"Are you sure you want to import the selected information from AutoTrack to {_mediaItems.Count} Media Items ?", GetApplicationTitle(),
                                MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
            Exit Sub
        Else
            ' The confirmation is recorded before any work starts, so it is counted even if the
            ' import later fails.
            _MetricsWatcher.UserClickedOk()
        End If

        ' Declared outside the Try so the outer Catch can close the progress window if anything
        ' fails after it was shown.
        Dim progressBar As ProgressBarWindow = Nothing

        Try

            ' Set before any work, so closing the window is refused and bound controls requery the
            ' command for the whole run.
            IsBusy = True

            ' Show the progress bar
            progressBar = New ProgressBarWindow() With {.Owner = Me}
            progressBar.Show()
            ' progress is checked for Nothing before each update in the item loop.
            Dim progress As ProgressClass = progressBar.Progress

            ' Timing covers connecting, querying and writing, and is reported as timeToCompletion
            ' in seconds.
            Dim sw As Stopwatch = Stopwatch.StartNew

            ' errorReported decides at the end whether DialogResult is set, while updated feeds
            ' both the metric and the final message.
            Dim errorReported As Boolean = False
            Dim updated As Integer = 0

            Try

                ' A single connection to the legacy database serves every query of the run, and
                ' both commands below are bound to it.
                Using conn As SqlClient.SqlConnection = Await My.Application.SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(LegacyDatabaseDescription.DBName, False)

                    ' two different commands depending on whether this is a song or a link in the legacy data
                    Dim sqlCommandTextSong As String = ""
                    Dim sqlCommandTextLink As String = ""

                    ' Pass 1 builds the Songs query and pass 2 the Links query, both from the same
                    ' ticked options.
                    For i = 1 To 2
                        With Params
                            ' LastEdited and LastEditedDate are always selected, so the list is
                            ' never empty and each optional column can be appended with a leading
                            ' comma.
                            Dim sqlCommandText = "LastEdited,LastEditedDate"

                            ' Title Type Commands: each column is selected when its own box
                            ' is ticked, as the reading below takes it.
                            If i = 1 Then
                                ' For songs ItemTitle comes from the joined SongTitles row, while
                                ' for links it comes straight from the Links table.
                                If .ImportTitle Then
                                    sqlCommandText += ",SongTitles.ItemTitle as ItemTitle"
                                End If
                                If .ImportArtists Then
                                    ' Up to three artist names are aliased Artist1Name to
                                    ' Artist3Name, the names the reading code asks for later.
                                    sqlCommandText += ", Artists_1.ArtistName AS Artist1Name, Artists_2.ArtistName AS Artist2Name,Artists_3.ArtistName AS Artist3Name"
                                End If
                                If .ImportDisplayAs Then
                                    sqlCommandText += ",DisplayTitle,DisplayBy"
                                End If
                                If .ImportAlbum Then
                                    sqlCommandText += ",Albums.AlbumTitle"
                                End If
                            Else
                                If .ImportTitle Then
                                    sqlCommandText += ",LinkSubType,ItemTitle"
                                End If
                                If .ImportDescription Then
                                    sqlCommandText += ",OtherInformation"
                                End If
                                If .ImportIsSweeper Then
                                    sqlCommandText += ", IsSweeper"
                                End If
                            End If

                            ' ItemType and Category
                            If .ImportItemType AndAlso .ImportCategory Then
                                ' Category is only selected when both options are ticked, matching
                                ' the read below, which looks at Category only inside the
                                ' ImportItemType branch.
                                sqlCommandText += ", Category"
                            End If

                            ' Year
                            If .ImportYear Then
                                ' The brackets quote the column name, which is also the name of a
                                ' T-SQL function.
                                sqlCommandText += ",[Year]"
                            End If

                            ' Hour Restrictions
                            If .ImportHourRestrictions Then
                                ' There is one column per weekday, each holding the hour letters
                                ' decoded further down.
                                sqlCommandText += ",HourRestrictions1,HourRestrictions2,HourRestrictions3,HourRestrictions4,HourRestrictions5,HourRestrictions6,HourRestrictions7"
                            End If

                            ' Run dates
                            If .ImportRunDates Then
                                ' KillDate is later stored as the item's DeleteDateTime.
                                sqlCommandText += ",StartDate,EndDate,KillDate"
                            End If

                            ' Copyright
                            If .ImportCRTitle Then
                                sqlCommandText += ",MusicTitle"
                            End If
                            If .ImportCRISRC Then
                                sqlCommandText += ",ISRC"
                            End If
                            If .ImportCRPerformer Then
                                sqlCommandText += ",Performer"
                            End If
                            If .ImportCRRecordingNumber Then
                                sqlCommandText += ",RecordingNumber"
                            End If
                            If .ImportCRRecordLabel Then
                                sqlCommandText += ",RecordLabel"
                            End If
                            If .ImportCRComposer Then
                                sqlCommandText += ",Composer"
                            End If
                            If .ImportCRPublisher Then
                                sqlCommandText += ",Publisher"
                            End If
                            If .ImportCRPromoter Then
                                sqlCommandText += ",Promoter"
                            End If
                            If .ImportCRLicense Then
                                sqlCommandText += ",License"
                            End If
                            If .ImportCRLyricist Then
                                sqlCommandText += ",Lyricist"
                            End If
                            If .ImportCRCustom1 Then
                                sqlCommandText += ",CustomCopyright1"
                            End If
                            If .ImportCRCustom2 Then
                                sqlCommandText += ",CustomCopyright2"
                            End If
                            If .ImportCRCustom3 Then
                                sqlCommandText += ",CustomCopyright3"
                            End If

                            ' Joins are only added for tables whose columns were selected, and
                            ' LEFT OUTER joins keep the song row when a title, album or artist is
                            ' missing. Example with only Year ticked: SELECT
                            ' LastEdited,LastEditedDate,[Year] FROM Songs  WHERE
                            ' HDReference=@HDReference.
                            If i = 1 Then
                                sqlCommandText = "SELECT " & sqlCommandText & " FROM Songs "
                                If .ImportTitle Then
                                    sqlCommandText += " LEFT OUTER JOIN SongTitles ON Songs.TitleNumber = SongTitles.TitleNumber "
                                End If
                                If .ImportAlbum Then
                                    sqlCommandText += " LEFT OUTER JOIN Albums ON Songs.AlbumNumber = Albums.AlbumNumber"
                                End If
                                If .ImportArtists Then
                                    sqlCommandText += " LEFT OUTER JOIN Artists AS Artists_1 ON Songs.ArtistNumber1 = Artists_1.ArtistNumber " & vbCrLf &
                                        "LEFT OUTER JOIN Artists AS Artists_2 ON Songs.ArtistNumber2 = Artists_2.ArtistNumber " & vbCrLf &
                                        "LEFT OUTER JOIN Artists AS Artists_3 ON Songs.ArtistNumber3 = Artists_3.ArtistNumber"
                                End If
                            Else
                                ' Links needs no joins, since every link column comes from that
                                ' one table.
                                sqlCommandText = "SELECT " & sqlCommandText & " FROM [Links]"
                            End If

                            ' The item is matched through a parameter, so each MediaId is passed
                            ' as a value rather than pasted into the SQL text.
                            sqlCommandText += " WHERE HDReference=@HDReference"

                            If i = 1 Then
                                sqlCommandTextSong = sqlCommandText
                            Else
                                sqlCommandTextLink = sqlCommandText
                            End If

                        End With
                    Next

                    ' Each command is built once and only its parameter value is replaced per
                    ' item, so the SQL text is not rebuilt inside the loop.
                    Using cmd1 As New SqlClient.SqlCommand(sqlCommandTextSong, conn)
                        ' The parameter is added without a value, which is set on each attempt
                        ' before execution.
                        cmd1.Parameters.Add("@HDReference", SqlDbType.NVarChar)

                        Using cmd2 As New SqlClient.SqlCommand(sqlCommandTextLink, conn)
                            cmd2.Parameters.Add("@HDReference", SqlDbType.NVarChar)

                            ' Items are processed in list order; a Nothing entry, or an id that no
                            ' longer reads from the Myriad database, is skipped without a message
                            ' and without being counted.
                            For i As Integer = 0 To _mediaItems.Count - 1
                                Dim item As MediaItem
                                Dim dbItem As MediaItem = Nothing

                                If _mediaItems(i) Is Nothing Then
                                    Continue For
                                End If

                                If progress IsNot Nothing Then
                                    progress.CurrentActionCaption = $"Updating Media Item {_mediaItems(i).MediaId}..."

                                    ' VB's / operator yields a Double, so the third of ten items
                                    ' (i = 2) shows 20; the last of ten items shows 90.
                                    progress.CurrentActionProgress = i / _mediaItems.Count * 100
                                End If

                                ' We must read the full object to ensure that old OtherInformation links are correctly converted to the new information format
                                dbItem = MyriadDatabase.Media.ReadItem(_mediaItems(i).MediaId, MediaItem.AdditionalInfoEnum.All, False, True)
                                If dbItem Is Nothing Then
                                    Continue For
                                End If

                                ' item and dbItem are the same object, so edits made through item
                                ' are what WriteItem later saves from dbItem.
                                item = dbItem

                                ' These flags are reset for each item and record which table
                                ' attempt 1 already queried, so attempts 2 and 3 do not repeat
                                ' that table.
                                Dim isSong As Boolean = False
                                Dim isLink As Boolean = False

                                Dim itemType As MediaItemTypes
                                Dim cmd As SqlClient.SqlCommand

                                ' Because a song could be a link or link a song !
                                For attempt = 1 To 3

                                    ' cmd and itemType are reset on each attempt; itemType records
                                    ' which table the current query reads, and becomes the item's
                                    ' type when ImportItemType is ticked.
                                    cmd = Nothing
                                    itemType = MediaItemTypes.Song

                                    ' Traced order: a Song tries Songs then Links, a Link tries
                                    ' Links then Songs, and any other type skips attempt 1 and
                                    ' tries Songs then Links. The first attempt that returns a row
                                    ' wins, and Exit For stops the rest.
                                    Select Case attempt
                                        Case 1
                                            Select Case item.ItemType
                                                Case MediaItemTypes.Song
                                                    isSong = True
                                                    cmd = cmd1
                                                    itemType = MediaItemTypes.Song
                                                Case MediaItemTypes.Link
                                                    isLink = True
                                                    cmd = cmd2
                                                    itemType = MediaItemTypes.Link
                                                Case Else
                                                    Continue For
                                            End Select
                                        Case 2
                                            If isSong Then
                                                Continue For
                                            Else
                                                cmd = cmd1
                                                itemType = MediaItemTypes.Song
                                            End If
                                        Case 3
                                            If isLink Then
                                                Continue For
                                            Else
                                                cmd = cmd2
                                                itemType = MediaItemTypes.Link
                                            End If
                                    End Select

                                    ' The id is formatted with the invariant culture, so local
                                    ' number formatting cannot change the text sent for
                                    ' HDReference.
                                    If cmd IsNot Nothing Then
                                        cmd.Parameters("@HDReference").Value = item.MediaId.ToInvariantString
                                    End If

                                    ' The Using disposes each reader before the next attempt or
                                    ' item runs a command on the same connection; a Nothing result
                                    ' skips this attempt.
                                    Using reader = Await ExecuteReaderRetryAsync(cmd, 5, 50)
                                        If reader IsNot Nothing Then

                                            ' Only the first row is read; when no row matches, the
                                            ' loop moves on to the next attempt.
                                            If Await reader.ReadAsync Then
                                                ' isEdited starts False for each matched row, is set
                                                ' by any field that changes, and decides whether the
                                                ' item is written.
                                                Dim isEdited As Boolean = False

                                                ' The item type is taken from the table the row was
                                                ' found in, so a Song found only in Links becomes a
                                                ' Link.
                                                If Params.ImportItemType Then
                                                    ' Take the Item Type from the ItemType

                                                    If item.ItemType <> itemType Then
                                                        item.ItemType = itemType
                                                        isEdited = True
                                                    End If

                                                    If Params.ImportCategory Then
                                                        ' The legacy value replaces the current first
                                                        ' Category attribute whenever the two differ,
                                                        ' including when the read falls back to 0.
                                                        Dim currentValue As Integer = item.GetFirstAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category)
                                                        ' The comparison below decides isEdited, because the
                                                        ' literal False passed here cannot carry the flag
                                                        ' back.
                                                        Dim newValue As Integer = UpdateField(reader, "Category", 0, False)

                                                        If newValue <> currentValue Then
                                                            item.SetFirstAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category, newValue)

                                                            isEdited = True
                                                        End If
                                                    End If
                                                End If

                                                ' The title applies to both songs and links, since
                                                ' both queries select ItemTitle when this option is
                                                ' ticked.
                                                If Params.ImportTitle Then
                                                    item.ItemTitle = UpdateStringField(reader, "ItemTitle", item.ItemTitle, isEdited)
                                                End If

                                                ' These are song-only fields, whose columns exist
                                                ' only in the Songs query.
                                                If itemType = MediaItemTypes.Song Then
                                                    If Params.ImportArtists Then
                                                        ' Artists !
                                                        Dim artist1 = UpdateStringField(reader, "Artist1Name", "", False)
                                                        ' Passing "" as the current value makes a missing or
                                                        ' blank legacy name come back as "", which this test
                                                        ' skips, so existing artists are never cleared. A
                                                        ' different name replaces the one at that position
                                                        ' and resets its ArtistId to 0; when the item has
                                                        ' fewer artists, the name is added through
                                                        ' AddArtist.
                                                        If artist1 > "" Then
                                                            If item.Artists.Count >= 1 Then
                                                                If Not item.Artists(0).ArtistName.Equals(artist1, StringComparison.CurrentCulture) Then
                                                                    item.Artists(0).ArtistId = 0
                                                                    item.Artists(0).ArtistName = artist1
                                                                    isEdited = True
                                                                End If
                                                            Else
                                                                item.AddArtist(0, artist1)
                                                                isEdited = True
                                                            End If
                                                        End If
                                                        ' The second position follows the same rules:
                                                        ' replace the name at index 1 when it exists,
                                                        ' otherwise add it.
                                                        Dim artist2 = UpdateStringField(reader, "Artist2Name", "", False)
                                                        If artist2 > "" Then
                                                            If item.Artists.Count >= 2 Then
                                                                If Not item.Artists(1).ArtistName.Equals(artist2, StringComparison.CurrentCulture) Then
                                                                    item.Artists(1).ArtistId = 0
                                                                    item.Artists(1).ArtistName = artist2
                                                                    isEdited = True
                                                                End If
                                                            Else
                                                                item.AddArtist(0, artist2)
                                                                isEdited = True
                                                            End If
                                                        End If
                                                        ' The third position is handled like the first two.
                                                        Dim artist3 = UpdateStringField(reader, "Artist3Name", "", False)
                                                        If artist3 > "" Then
                                                            If item.Artists.Count >= 3 Then
                                                                If Not item.Artists(2).ArtistName.Equals(artist3, StringComparison.CurrentCulture) Then
                                                                    item.Artists(2).ArtistId = 0
                                                                    item.Artists(2).ArtistName = artist3
                                                                    isEdited = True
                                                                End If
                                                            Else
                                                                item.AddArtist(0, artist3)
                                                                isEdited = True
                                                            End If
                                                        End If
                                                    End If

                                                    If Params.ImportDisplayAs Then
                                                        ' DisplayTitle feeds DisplayAs, and both fields use
                                                        ' the blank-aware rules of UpdateStringField.
                                                        item.DisplayAs = UpdateStringField(reader, "DisplayTitle", item.DisplayAs, isEdited)
                                                        item.DisplayBy = UpdateStringField(reader, "DisplayBy", item.DisplayBy, isEdited)
                                                    End If

                                                    If Params.ImportAlbum Then
                                                        item.AlbumTitle = UpdateStringField(reader, "AlbumTitle", item.AlbumTitle, isEdited)
                                                    End If

                                                End If

                                                ' These are link-only fields, since OtherInformation
                                                ' and IsSweeper are selected only in the Links
                                                ' query.
                                                If itemType = MediaItemTypes.Link Then
                                                    If Params.ImportDescription Then
                                                        item.ItemDescription = UpdateStringField(reader, "OtherInformation", item.ItemDescription, isEdited)
                                                    End If

                                                    If Params.ImportIsSweeper Then
                                                        ' The real isEdited is passed here, so a changed
                                                        ' sweeper flag marks the item for writing.
                                                        item.IsSweeper = UpdateField(reader, "IsSweeper", item.IsSweeper, isEdited)
                                                    End If

                                                End If

                                                If Params.ImportYear Then
                                                    ' The year is read as Int16; 0, whether stored or
                                                    ' the fallback, and negative values leave the
                                                    ' current year alone.
                                                    Dim year As Int16 = UpdateField(Of Int16)(reader, "Year", 0, False)
                                                    If year > 0 Then
                                                        If item.FirstReleaseYear Is Nothing OrElse item.FirstReleaseYear.Value <> year Then
                                                            item.FirstReleaseYear = year
                                                            isEdited = True
                                                        End If
                                                    End If
                                                End If

                                                If Params.ImportHourRestrictions Then
                                                    ' Scheduling is created on demand so there is always
                                                    ' an entry to write into; a new one is keyed 0 with
                                                    ' scheduling not inhibited.
                                                    If item.ItemScheduling Is Nothing Then
                                                        item.ItemScheduling = New Dictionary(Of Integer, MediaItemScheduling)
                                                    End If
                                                    If item.ItemScheduling.Count = 0 Then
                                                        item.ItemScheduling.Add(0, New MediaItemScheduling(0) With {.SchedulingInhibited = False})
                                                    End If

                                                    ' The first entry the dictionary yields is the one
                                                    ' that gets updated.
                                                    Dim itemScheduling = item.ItemScheduling.Values.FirstOrDefault

                                                    ' Days 1 to 7 map to the columns HourRestrictions1
                                                    ' to HourRestrictions7 and to the same keys in
                                                    ' DayHourRestrictions, but for 7, Sunday, which is
                                                    ' DayOfWeek 0.
                                                    For day As Integer = 1 To 7
                                                        ' A missing column falls back to an empty string.
                                                        ' Example: "ABC" gives 0 for hours 0, 1 and 2 and 1
                                                        ' for hours 3 to 23, while an empty string gives 1
                                                        ' for every hour; letters match regardless of case.
                                                        Dim DaysTimeSlots As String = reader.SafeItem("HourRestrictions" & day.ToInvariantString, "")
                                                        Dim dayKey As Integer = day Mod 7

                                                        Dim currentValue As Integer
                                                        For timeSlot As Integer = 0 To 23
                                                            ' Convert A - X to 0 or 1
                                                            currentValue = If(DaysTimeSlots.IndexOf(Chr(65 + timeSlot).ToString, StringComparison.CurrentCultureIgnoreCase) >= 0, 0, 1)

                                                            ' A day missing from DayHourRestrictions gets a new
                                                            ' DayHourRestriction before its hours are compared.
                                                            If Not itemScheduling.DayHourRestrictions.ContainsKey(dayKey) Then
                                                                itemScheduling.DayHourRestrictions.Add(dayKey, New DayHourRestriction)
                                                            End If
                                                            ' Slots are only written when the day's
                                                            ' HourRestrictions list already holds entries; the
                                                            ' list is never grown here, so a new
                                                            ' DayHourRestriction keeps whatever size its
                                                            ' constructor gives it.
                                                            If itemScheduling.DayHourRestrictions(dayKey).HourRestrictions.Count >= 23 Then
                                                                If itemScheduling.DayHourRestrictions(dayKey).HourRestrictions(timeSlot) <> currentValue Then
                                                                    itemScheduling.DayHourRestrictions(dayKey).HourRestrictions(timeSlot) = currentValue
                                                                    isEdited = True
                                                                End If
                                                            End If
                                                        Next
                                                    Next

                                                End If

                                                If Params.ImportRunDates Then
                                                    ' DateTime's default is DateTime.MinValue, so a
                                                    ' missing start date fails the test below and keeps
                                                    ' the current value; only a real date replaces it.
                                                    Dim newStartDate = UpdateField(Of DateTime)(reader, "StartDate", Nothing, False)
                                                    If newStartDate > DateTime.MinValue Then
                                                        If item.StartDateTime Is Nothing OrElse newStartDate <> item.StartDateTime Then
                                                            item.StartDateTime = newStartDate
                                                            isEdited = True
                                                        End If
                                                    End If

                                                    ' The end date follows the same rule as the start
                                                    ' date.
                                                    Dim newEndDate = UpdateField(Of DateTime)(reader, "EndDate", Nothing, False)
                                                    If newEndDate > DateTime.MinValue Then
                                                        If item.EndDateTime Is Nothing OrElse newEndDate <> item.EndDateTime Then
                                                            item.EndDateTime = newEndDate
                                                            isEdited = True
                                                        End If
                                                    End If

                                                    ' KillDate becomes DeleteDateTime under the same
                                                    ' rule.
                                                    Dim newKillDate = UpdateField(Of DateTime)(reader, "KillDate", Nothing, False)
                                                    If newKillDate > DateTime.MinValue Then
                                                        If item.DeleteDateTime Is Nothing OrElse newKillDate <> item.DeleteDateTime Then
                                                            item.DeleteDateTime = newKillDate
                                                            isEdited = True
                                                        End If
                                                    End If
                                                End If

                                                ' Copyright Info
                                                If item.Copyright Is Nothing Then
                                                    item.Copyright = New MediaCopyright
                                                End If
                                                With item.Copyright
                                                    If Params.ImportCRTitle Then
                                                        .CopyrightTitle = UpdateStringField(reader, "MusicTitle", .CopyrightTitle, isEdited)
                                                    End If
                                                    If Params.ImportCRPerformer Then
                                                        .Performer = UpdateStringField(reader, "Performer", .Performer, isEdited)
                                                    End If
                                                    If Params.ImportCRComposer Then
                                                        .Composer = UpdateStringField(reader, "Composer", .Composer, isEdited)
                                                    End If
                                                    If Params.ImportCRPublisher Then
                                                        .Publisher = UpdateStringField(reader, "Publisher", .Publisher, isEdited)
                                                    End If
                                                    If Params.ImportCRLyricist Then
                                                        .Lyricist = UpdateStringField(reader, "Lyricist", .Lyricist, isEdited)
                                                    End If
                                                    If Params.ImportCRPublisher Then
                                                        .Publisher = UpdateStringField(reader, "Publisher", .Publisher, isEdited)
                                                    End If
                                                    If Params.ImportCRPromoter Then
                                                        .Promoter = UpdateStringField(reader, "Promoter", .Promoter, isEdited)
                                                    End If
                                                    If Params.ImportCRISRC Then
                                                        .ISRC = UpdateStringField(reader, "ISRC", .ISRC, isEdited)
                                                    End If
                                                    If Params.ImportCRRecordLabel Then
                                                        .RecordLabel = UpdateStringField(reader, "RecordLabel", .RecordLabel, isEdited)
                                                    End If
                                                    If Params.ImportCRRecordingNumber Then
                                                        .RecordingNumber = UpdateStringField(reader, "RecordingNumber", .RecordingNumber, isEdited)
                                                    End If
                                                    If Params.ImportCRLicense Then
                                                        .License = UpdateStringField(reader, "License", .License, isEdited)
                                                    End If
                                                    If Params.ImportCRCustom1 Then
                                                        .Custom1 = UpdateStringField(reader, "CustomCopyright1", .Custom1, isEdited)
                                                    End If
                                                    If Params.ImportCRCustom2 Then
                                                        .Custom2 = UpdateStringField(reader, "CustomCopyright2", .Custom2, isEdited)
                                                    End If
                                                    If Params.ImportCRCustom3 Then
                                                        .Custom3 = UpdateStringField(reader, "CustomCopyright3", .Custom3, isEdited)
                                                    End If
                                                End With

                                                ' Items whose values all matched are not written, so
                                                ' a run over unchanged items makes no database
                                                ' writes.
                                                If isEdited Then

                                                    ' Writing with All matches the All used when
                                                    ' reading, so every section that was read is written
                                                    ' back.
                                                    If Not MyriadDatabase.Media.WriteItem(dbItem, MediaItem.AdditionalInfoEnum.All, MyriadMedia.WriteMediaItemFlags.FullDBUpdate) Then
                                                        ' The default is Yes, so Enter continues; choosing
                                                        ' No leaves the inner Try through Exit Try, which
                                                        ' skips the remaining items but still shows the
                                                        ' count and sets DialogResult.
                                                        If MessageBox.Show($"There was a problem updating Media Item '{item}' - do you want to continue", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                                                            Exit Try
                                                        End If
                                                    End If

                                                    updated += 1
                                                End If

                                                ' A matched row ends the attempts for this item,
                                                ' whether or not anything changed.
                                                Exit For
                                            End If
                                        End If
                                    End Using
                                Next

                            Next

                        End Using

                    End Using

                End Using

            Catch ex As Exception
                ' Any failure inside the run stops the remaining items without being rethrown, and
                ' errorReported keeps the window open afterwards.
                ReportError("reading the data in from the v4 Database", ex, False)
                errorReported = True
            End Try

            sw.Stop()

            ' Metrics are only sent when at least one item was counted, combining the option
            ' values from GetMetrics with the count and the elapsed seconds.
            If updated <> 0 Then
                Dim metrics As Dictionary(Of String, Double) = Params.GetMetrics()
                metrics.Add("changedItems", updated)
                metrics.Add("timeToCompletion", sw.Elapsed.TotalSeconds)
                _MetricsWatcher.TrackEvent("massChangeMedia", Nothing, metrics)
            End If

            ' The progress window is closed here on the normal path; the outer Catch closes it on
            ' failure.
            If progressBar IsNot Nothing Then
                progressBar.Close()
                progressBar = Nothing
            End If

            ' Plural example: 1 gives "1 Media Item was updated." and 3 gives "3 Media Items were
            ' updated."
            MessageBox.Show($"{updated} Media Item{If(updated = 1, " was", "s were")} updated.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)

            ' IsBusy is cleared before DialogResult is set, so the Closing handler no longer
            ' cancels the close that setting DialogResult starts.
            IsBusy = False

            If Not errorReported Then
                ' Setting DialogResult closes a window shown with ShowDialog and returns True to
                ' the caller; after a reported error the window stays open.
                DialogResult = True
            End If

        Catch ex As Exception

            ' Failures outside the inner Try, such as showing the progress window, land here; the
            ' window is closed, the error is reported and IsBusy is cleared so the window can be
            ' closed again.
            If progressBar IsNot Nothing Then
                progressBar.Close()
                progressBar = Nothing
            End If

            ReportError("Mass Changing Media", ex, False)

            IsBusy = False

        End Try

    End Sub
End Class
