#If DEBUG Then
#Const debug_play = True
#Else

#End If

Imports Prism.Commands
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports GaldeLio.MyriadAXWrappers5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.Multimedia5

Partial Public Class SmoothEditWindow
    Inherits DevComponents.WpfRibbon.RibbonWindow


#Region " Private Variables "



#End Region

#Region " Properties "





#End Region

#Region " Commands "

#Region " Recording "

    ''' <summary>
    ''' Toggles recording. From Stop it prepares the item and starts recording, and from Record it
    ''' stops. Any other editor status changes no transport state.
    ''' </summary>
    Private Sub RecordAction()

        ' OrElse means OpenFullEditor is not called when the window is already in audio mode.
        ' Otherwise it must return True before anything is recorded.
        If (_OpenEditorMode = EditMediaTypeEnum.Audio OrElse OpenFullEditor(DetailsFlagsEnum.NoPrompt)) Then
            'open the item first - if open editor returns true then we are set to edit this item

            With _MediaItem
                ' A negative total length or an empty title is taken as a brand new item. Or
                ' evaluates both tests, so neither value may be null here.
                If (.TotalLength < TimeSpan.Zero _
                            Or .ItemTitle = "") Then

                    ' Reloads the stored record by MediaId and resets it as an empty audio item,
                    ' keeping the current file location.
                    Dim newItem As MediaItem = _MyriadDatabase.Media.ReadItem(.MediaId, MediaItem.AdditionalInfoEnum.None, False, True)
                    With newItem
                        .ContentType = MediaItem.ContentTypesEnum.Audio
                        .MediaLocation = _MediaItem.MediaLocation
                        ' Zero length with a zero start and end, so the saved record does not
                        ' claim audio that has not been recorded yet.
                        .TotalLength = TimeSpan.Zero
                        .MediaLength.SetStartAndEnd(TimeSpan.Zero, TimeSpan.Zero)
                        .BackColor = Colors.Red
                        .TextColor = Colors.White
                        .ItemTitle = NEW_MEDIA_STRING
                        ' Copies the placeholder title back to the open item, so the window and
                        ' the database record agree.
                        _MediaItem.ItemTitle = .ItemTitle
                        Try
                            ' Ensures artist slot 0 exists and names it after the current user. A
                            ' failure here is ignored, so the write below still runs and only the
                            ' artist copy is lost.
                            If .Artists.Count <= 0 Then .AddArtist(0, "")
                            .Artists.Item(0).ArtistName = "By " & My.Application.CurrentUser.Name
                            _MediaItem.Artists = .Artists
                        Catch ex As Exception
                        End Try
                    End With

                    ' SaveWithLength is passed so that the zeroed length is written along with the
                    ' rest of the record.
                    Dim writeFlags = MyriadMedia.WriteMediaItemFlags.SaveWithLength
                    _MyriadDatabase.Media.WriteItem(newItem, MediaItem.AdditionalInfoEnum.None, writeFlags)
                End If
            End With

            Select Case _AxEditor.Status
                Case PSQAudioEditorAx.PSQAudioEditorStatus.Stop

                    ' The item is marked as having content before Record is called.
                    _MediaItem.ContentExists = MediaItem.ContentExistsEnum.Yes

                    Dim recordLevel As Short = 0

                    If (recordLevel > 0) Then
                        _AxEditor.Editor.Recorder.AccuEnabled = True
                        _AxEditor.Editor.Recorder.AccuAttackTime = 10
                        _AxEditor.Editor.Recorder.AccuAttackLevel = CInt(ToRange(MultimediaApi.ConvertPercentageToDecibels(recordLevel), -92.0, 0.0))
                        _AxEditor.Editor.Recorder.AccuReleaseLevel = -92
                        _AxEditor.Editor.Recorder.AccuReleaseTime = 86400000
                    Else
                        _AxEditor.Editor.Recorder.AccuEnabled = False
                    End If

                    Try
                        ' If Record throws, the catch only reports the error. TransportStatus, the
                        ' edited flag and the buttons are then left as they were.
                        _AxEditor.Editor.Record()

                        ' Fallback title for an item that was not reset above but still has a
                        ' blank title.
                        If String.IsNullOrWhiteSpace(_MediaItem.ItemTitle) Then
                            _MediaItem.ItemTitle = "New item"
                        End If

                        TransportStatus = SmoothEditTransportStatusEnum.Record

                        ' The item is marked as edited as soon as recording starts, so later steps
                        ' such as FindExtro and ExternalEdit ask for a save first.
                        SetAudioEdited()

                        ' Called last, after the transport status and edited flag have both been
                        ' set.
                        UpdateButtons()

                    Catch ex As Exception
                        ReportError("starting recording because of a problem with your soundcard or the configuration of the software", ex, False)
                    End Try

                Case PSQAudioEditorAx.PSQAudioEditorStatus.Record

                    Try
                        ' A failing Stop is ignored. The transport is still marked Stop and the
                        ' times are refreshed from the editor.
                        _AxEditor.Stop()
                    Catch ex As Exception
                    End Try

                    TransportStatus = SmoothEditTransportStatusEnum.Stop

                    CheckAndUpdateTimes(True)
                    UpdateButtons()
            End Select

            'small problem - just makes sure that this control has the focus
            'otherwise events like Playout Next Item is found by the Page not this control
            Try
                _AxEditor.Focus()
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

#Region " Extro Analyst "

#Region " Find Extro "

    ''' <summary>
    ''' Plain get and set with no change notification, so a binding reads whichever command is
    ''' present when it binds.
    ''' </summary>
    Private _FindExtroCommand As DelegateCommand

    Public Property FindExtroCommand() As DelegateCommand
        Get
            Return _FindExtroCommand
        End Get
        Set(ByVal value As DelegateCommand)
            _FindExtroCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Extro detection needs an item that has a length and audio content.
    ''' </summary>
    Private Function CanFindExtro() As Boolean

        If _MediaItem Is Nothing Then Return False
        If Not _MediaItem.HasLength Then Return False
        If _MediaItem.ContentType <> MediaItem.ContentTypesEnum.Audio Then Return False

        Return True
    End Function

    Private Sub FindExtro()

        ' The saved file on disk is what gets analysed, so unsaved audio edits must be saved
        ' first. Answering No, or a failed save, stops the search with the extro unchanged.
        If (_OpenEditorMode = EditMediaTypeEnum.Audio And _IsAudioEdited) Then
            If MsgBox("Your changes must be saved before the Extro can be determined." & vbLf & vbLf &
                                  "Would you like your item to be saved now?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then

                Exit Sub
            End If

            If Not SaveMediaItem() Then Exit Sub
        End If

        ' The threshold percentage comes from the database-wide media settings, not from the item.
        Dim extroThresholdPercent As Single = _MyriadDatabase.DatabaseSettings.Media.AutoExtroThresholdPercent
        Dim extroTime As TimeSpan

        'Try to determine the extro
        _CopyAudioFile = New CopyAudioFile

        With _CopyAudioFile
            .CopyDescription = "Finding Extro..."

            ' The file is scanned up to the item's media end, and extroTime receives the detected
            ' point. Only a Success result is acted on.
            Select Case .AutoFindExtro(_MediaItem.MediaLocation, _MediaItem.MediaLength.End, extroThresholdPercent, extroTime)
                Case CopyAudioFile.CopyResultEnum.Success
                    ' A zero time counts as not found. Example: with a media end of 3:30 and a
                    ' detected time of 3:12, the extro becomes 3:12 to 3:30 and CheckTimings runs
                    ' afterwards.
                    If extroTime > TimeSpan.Zero Then
                        _MediaItem.Extro.SetStartAndEnd(extroTime, _MediaItem.MediaLength.End)
                        _MediaItem.CheckTimings()
                    End If
            End Select
        End With

        ' Runs for every result, not only for Success.
        HideProgressBar()

        _CopyAudioFile = Nothing
    End Sub

#End Region

#End Region

#Region " External Editor "

    Private _ExternalEditorActive As Boolean
    ''' <summary>
    ''' Raises NotifyPropertyChanged only when the value actually changes.
    ''' </summary>
    Public Property ExternalEditorActive() As Boolean
        Get
            Return _ExternalEditorActive
        End Get
        Set(ByVal value As Boolean)
            If _ExternalEditorActive.Equals(value) = False Then
                _ExternalEditorActive = value
                NotifyPropertyChanged("ExternalEditorActive")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the editor mode that was open when the external edit began. ExternalEdit then sets
    ''' _OpenEditorMode to None.
    ''' </summary>
    Private _WasOpenBeforeExternalEdit As EditMediaTypeEnum

    Private _ExternalEditorCommand As DelegateCommand
    Public Property ExternalEditorCommand() As DelegateCommand
        Get
            Return _ExternalEditorCommand
        End Get
        Set(ByVal value As DelegateCommand)
            _ExternalEditorCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Opens the item's audio file in the configured external editor. It first resolves the editor
    ''' path, then saves the item, closes every local user of the file, makes sure the file exists,
    ''' and starts the process.
    ''' </summary>
    Private Sub ExternalEdit()
        With My.Application.PlayoutSettings.AudioEditor
            ' A blank or missing editor path triggers a search for an installed editor. Accepting
            ' the offer saves it into the playout profile.
            If .EditorFilename = "" Then
                'Try to find an audio editor installed on this machine
                Dim ed = MediaEditorSettings.FindAudioEditor
                If ed > "" Then
                    If MessageBox.Show($"You have not specified an Audio Editor, however the following editor has been found on this computer:{vbLf}{vbLf}{ed}{vbLf}{vbLf}Do you want to use it?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        .EditorFilename = ed
                        .IsEnabled = True
                        My.Application.PlayoutSettings.SaveProfile()
                    End If
                End If
            ElseIf Not File.Exists(.EditorFilename) Then
                'Try to find an audio editor installed on this machine
                Dim ed = MediaEditorSettings.FindAudioEditor
                If ed > "" Then
                    If MessageBox.Show($"The Audio Editor you have chosen could not be found, however the following editor has been found on this computer:{vbLf}{vbLf}{ed}{vbLf}{vbLf}Do you want to use it?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        .EditorFilename = ed
                        .IsEnabled = True
                        My.Application.PlayoutSettings.SaveProfile()
                    End If
                End If
            End If

            ' Goes on only when a path is set. A path that was found missing and not replaced is
            ' still used below.
            If .EditorFilename <> "" Then

                'Close any media players with this item active in all voices
                For Each player As MediaPlayerBase In My.Application.MediaEngine.MediaPlayers.Players.Values.Where(Function(p) p.MediaId = _MediaItem.MediaId).Select(Function(p) p)
                    player.Close()
                Next

                ' Answering No cancels the edit. Yes continues, and the save itself happens below
                ' only when _IsEdited is set.
                If _IsAudioEdited Then
                    If MessageBox.Show("Before the audio can be edited it must be saved, is it ok to save this item now?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                        Exit Sub
                    End If
                End If

                ' The title and description get defaults before the save, so a new item is not
                ' stored with them blank. The description becomes the computer name.
                If _MediaItem.ItemTitle = "" Then _MediaItem.ItemTitle = NEW_MEDIA_STRING

                If String.IsNullOrWhiteSpace(_MediaItem.ItemDescription) Then
                    Dim desc = My.Computer.Name
                    _MediaItem.ItemDescription = desc
                End If

                If _IsEdited AndAlso Not SaveMediaItem() Then
                    Exit Sub
                End If

                ' From here on the internal editor is closed and the mode is None, whatever
                ' happens later in this method.
                SetAudioEdited()
                _WasOpenBeforeExternalEdit = _OpenEditorMode

                _AxEditor.Editor.Close()

                _OpenEditorMode = EditMediaTypeEnum.None


                If _Player.State.Status <> MediaPlayerState.StatusEnum.Idle Then _Player.Close()

                ' An item with a location keeps it. Otherwise the database supplies a filename
                ' built from the MediaId and the audio format type.
                If Not String.IsNullOrWhiteSpace(_MediaItem.MediaLocation) Then GoTo RunProcess

                _MediaItem.MediaLocation = _MyriadDatabase.Media.GetItemFilename(_MediaItem.MediaId, _MediaItem.AudioFormat.FormatType)

RunProcess:
                ' A file of zero length, or one with no length, is first created as an audio file
                ' in the item's format. If that creation fails the method exits.
                If GetFileLength(_MediaItem.MediaLocation) <= 0 AndAlso Multimedia5Shared.CreateAudioFile(_MediaItem.MediaLocation, _MediaItem.AudioFormat, False) = False Then
                    Exit Sub
                End If

                ExternalEditorActive = True

                ' The media path is passed as the whole argument string, and the editor window
                ' opens maximised.
                Dim startInfo As New ProcessStartInfo(.EditorFilename, _MediaItem.MediaLocation) With {.WindowStyle = ProcessWindowStyle.Maximized}
                ' EnableRaisingEvents must be True for Process to raise Exited when the editor
                ' closes.
                _ExternalEditorProcess = New Process With {.StartInfo = startInfo, .EnableRaisingEvents = True}

                Try
                    _ExternalEditorProcess.Start()
                Catch ex As Exception
                    ReportError("starting the external audio editor", ex, False)
                    _ExternalEditorProcess = Nothing
                    ExternalEditorActive = False
                    ' The exit handler is called directly with Nothing arguments, because a
                    ' process that never started raises no Exited event.
                    _ExternalEditorProcess_Exited(Nothing, Nothing)
                    Exit Sub
                End Try

                ' PriorityClass can only be set once the process is running, so it must follow
                ' Start; a failure here leaves the running editor and its state in place.
                Try
                    _ExternalEditorProcess.PriorityClass = .PriorityClass
                Catch ex As Exception
                End Try
            End If
        End With
    End Sub
#End Region

#End Region

#Region " Internet Lookup "

    ''' <summary>
    ''' Lookups are skipped when there is no item or the title is empty.
    ''' </summary>
    Private Sub InternetSearchTitleButton_Click(sender As Object, e As RoutedEventArgs) Handles InternetSearchTitleButton.Click
        If _MediaItem Is Nothing Then Exit Sub
        If _MediaItem.ItemTitle = "" Then Exit Sub
        WebUtilitiesShared.QuickTitleLookup(My.Application.MyriadDatabase, _MediaItem.ItemTitle)
    End Sub

    Private Sub InternetSearchArtistButton_Click(sender As Object, e As RoutedEventArgs) Handles InternetSearchArtistButton.Click
        ' Searches on the FirstArtist value with no item check of its own.
        WebUtilitiesShared.QuickTitleLookup(My.Application.MyriadDatabase, FirstArtist)
    End Sub

    Private Sub InternetSearchDescriptionButton_Click(sender As Object, e As RoutedEventArgs) Handles InternetSearchDescriptionButton.Click
        If _MediaItem Is Nothing Then Exit Sub
        ' A description that is empty or only whitespace is not searched.
        If String.IsNullOrWhiteSpace(_MediaItem.ItemDescription) Then Exit Sub
        WebUtilitiesShared.QuickTitleLookup(My.Application.MyriadDatabase, _MediaItem.ItemDescription)
    End Sub

#End Region

#Region " Copy Buttons "

#Region " Copy Title to Display As "

    ''' <summary>
    ''' Same plain command pattern as FindExtroCommand.
    ''' </summary>
    Private _CopyTitleToDisplayAsCommand As DelegateCommand
    Public Property CopyTitleToDisplayAsCommand() As DelegateCommand
        Get
            Return _CopyTitleToDisplayAsCommand
        End Get
        Set(ByVal value As DelegateCommand)
            _CopyTitleToDisplayAsCommand = value
        End Set
    End Property

    Private Sub CopyTitleToDisplayAs()
        If _MediaItem Is Nothing Then Exit Sub
        ' Overwrites DisplayAs with the title each time, even when DisplayAs already holds a
        ' value.
        _MediaItem.DisplayAs = _MediaItem.ItemTitle
    End Sub

#End Region

#Region " Copy Artist To Display By "

    Private _CopyArtistToDisplayByCommand As DelegateCommand
    Public Property CopyArtistToDisplayByCommand() As DelegateCommand
        Get
            Return _CopyArtistToDisplayByCommand
        End Get
        Set(ByVal value As DelegateCommand)
            _CopyArtistToDisplayByCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Builds DisplayBy from the artist count. Example for A, B, C, D: Skip(1).Take(2) gives B and
    ''' C, so the result is "A featuring B, C and D".
    ''' </summary>
    Private Sub CopyArtistToDisplayBy()
        If _MediaItem Is Nothing Then Exit Sub

        With _MediaItem
            Select Case .Artists.Count
                ' With none or one artist, the item's own ArtistNames text is used as it stands.
                Case 0, 1
                    .DisplayBy = .ArtistNames
                Case 2
                    ' Blank names are dropped, so two artists with one blank give just the other
                    ' name with no " and ".
                    .DisplayBy = String.Join(" and ", .Artists.Where(Function(a) a.ArtistName > "").Select(Function(a) a.ArtistName).ToArray)
                Case 3
                    ' The first name always leads, even if blank. A blank second or third name is
                    ' dropped, so A, blank, C gives "A featuring C".
                    .DisplayBy = .Artists.First.ArtistName & " featuring " & String.Join(" and ", .Artists.Skip(1).Where(Function(a) a.ArtistName > "").Select(Function(a) a.ArtistName).ToArray)
                Case Else
                    ' The middle artists are joined with commas. The first and last names are
                    ' always included, even if blank.
                    .DisplayBy = .Artists.First.ArtistName & " featuring " &
                                 String.Join(", ", .Artists.Skip(1).Take(.Artists.Count - 2).Where(Function(a) a.ArtistName > "").Select(Function(a) a.ArtistName).ToArray) & " and " & .Artists.Last.ArtistName
            End Select
        End With
    End Sub

#End Region

#Region " Copy Title to Copyright Title "

    Private _CopyTitleToCopyrightTitleCommand As DelegateCommand
    Public Property CopyTitleToCopyrightTitleCommand() As DelegateCommand
        Get
            Return _CopyTitleToCopyrightTitleCommand
        End Get
        Set(ByVal value As DelegateCommand)
            _CopyTitleToCopyrightTitleCommand = value
        End Set
    End Property

    Private Sub CopyTitleToCopyrightTitle()
        If _MediaItem Is Nothing Then Exit Sub
        _MediaItem.Copyright.CopyrightTitle = _MediaItem.ItemTitle
    End Sub

#End Region

#Region " Copy Artist To Performer "

    Private _CopyArtistToPerformerCommand As DelegateCommand
    Public Property CopyArtistToPerformerCommand() As DelegateCommand
        Get
            Return _CopyArtistToPerformerCommand
        End Get
        Set(ByVal value As DelegateCommand)
            _CopyArtistToPerformerCommand = value
        End Set
    End Property

    Private Sub CopyArtistToPerformer()
        If _MediaItem Is Nothing Then Exit Sub
        _MediaItem.Copyright.Performer = _MediaItem.ArtistNames
    End Sub

#End Region

#Region " Search for ISRC "

    Private _SearchForISRCCommand As DelegateCommand
    Public Property SearchForISRCCommand() As DelegateCommand
        Get
            Return _SearchForISRCCommand
        End Get
        Set(ByVal value As DelegateCommand)
            _SearchForISRCCommand = value
        End Set
    End Property

    ''' <summary>
    ''' With no item loaded this returns True. Otherwise it returns False only when both the title
    ''' and FirstArtist are blank, and And evaluates both tests.
    ''' </summary>
    Private Function CanSearchForISRC() As Boolean
        If _MediaItem Is Nothing Then Return True
        If String.IsNullOrWhiteSpace(_MediaItem.ItemTitle) And String.IsNullOrWhiteSpace(FirstArtist) Then Return False
        Return True
    End Function


    Private Sub SearchForISRC()
        If _MediaItem Is Nothing Then Exit Sub
        ' The ISRC search URL template comes from the database settings. ProcessTags fills it with
        ' this item's values before the page is opened.
        Dim website As String = _MyriadDatabase.DatabaseSettings.Media.SearchUrls(DatabaseSettings.MediaWallSettings.SearchUrlsEnum.Isrc).Url
        website = _MediaItem.ProcessTags(website)
        WebUtilitiesShared.OpenWebpage(website)
    End Sub

#End Region

#End Region

#Region " User-selectable Fields (ComboBox Autofill Data) "

    Private _AvailableCopyrightTitles As List(Of String)

    Public Property AvailableCopyrightTitles() As List(Of String)
        Get
            Return _AvailableCopyrightTitles
        End Get
        Set(ByVal value As List(Of String))
            ' List equality is reference equality. A new list instance raises a change, while
            ' changing the current list in place does not. While the field is Nothing any
            ' assignment raises a change, even of Nothing.
            If _AvailableCopyrightTitles Is Nothing OrElse _AvailableCopyrightTitles.Equals(value) = False Then
                _AvailableCopyrightTitles = value
                NotifyPropertyChanged(NameOf(AvailableCopyrightTitles))
            End If
        End Set
    End Property

    Private _AvailablePerformers As List(Of String)
    Public Property AvailablePerformers() As List(Of String)
        Get
            Return _AvailablePerformers
        End Get
        Set(ByVal value As List(Of String))
            If _AvailablePerformers Is Nothing OrElse _AvailablePerformers.Equals(value) = False Then
                _AvailablePerformers = value
                NotifyPropertyChanged(NameOf(AvailablePerformers))
            End If
        End Set
    End Property

    Private _AvailableRecordingNumbers As List(Of String)
    Public Property AvailableRecordingNumbers() As List(Of String)
        Get
            Return _AvailableRecordingNumbers
        End Get
        Set(ByVal value As List(Of String))
            If _AvailableRecordingNumbers Is Nothing OrElse _AvailableRecordingNumbers.Equals(value) = False Then
                _AvailableRecordingNumbers = value
                NotifyPropertyChanged(NameOf(AvailableRecordingNumbers))
            End If
        End Set
    End Property

    Private _AvailableISRCs As List(Of String)
    Public Property AvailableISRCs() As List(Of String)
        Get
            Return _AvailableISRCs
        End Get
        Set(ByVal value As List(Of String))
            If _AvailableISRCs Is Nothing OrElse _AvailableISRCs.Equals(value) = False Then
                _AvailableISRCs = value
                NotifyPropertyChanged(NameOf(AvailableISRCs))
            End If
        End Set
    End Property

    Private _AvailableRecordLabels As List(Of String)
    Public Property AvailableRecordLabels() As List(Of String)
        Get
            Return _AvailableRecordLabels
        End Get
        Set(ByVal value As List(Of String))
            If _AvailableRecordLabels Is Nothing OrElse _AvailableRecordLabels.Equals(value) = False Then
                _AvailableRecordLabels = value
                NotifyPropertyChanged(NameOf(AvailableRecordLabels))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Follows the same notification rule as the other Available* lists above.
    ''' </summary>
    Private _AvailableLicenses As List(Of String)
    Public Property AvailableLicenses() As List(Of String)
        Get
            Return _AvailableLicenses
        End Get
        Set(ByVal value As List(Of String))
            If _AvailableLicenses Is Nothing OrElse _AvailableLicenses.Equals(value) = False Then
                _AvailableLicenses = value
                NotifyPropertyChanged(NameOf(AvailableLicenses))
            End If
        End Set
    End Property

#End Region

End Class
