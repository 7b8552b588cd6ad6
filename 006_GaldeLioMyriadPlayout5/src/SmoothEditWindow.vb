' Part of a WPF ribbon window that edits one media item's information and timings. It keeps the
' first artist and an observable list of further artists in step with the item's Artists list, and
' can split a combined artist string into separate artists. It can also swap text between title,
' artist and description. Panel-visibility flags are exposed for binding, and two of them are
' written back to the current user's preferences. Five timing-editor properties wrap the item's
' timing ranges, and each editor's change event redraws its matching marker. CheckAndUpdateTimes
' reconciles the item's stored total length with the length reported by the audio editor or
' player.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaItem
Imports GaldeLio.MyriadPlayoutCore5
Imports Prism.Commands

Partial Public Class SmoothEditWindow
    Inherits DevComponents.WpfRibbon.RibbonWindow
    Implements INotifyPropertyChanged

#Region "Fields"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the <see cref="_PadMediaListPlayer"/> which is only used to
    ''' buffer the next media which is to start playing smoothly when <see cref="MediaListPlayer.PlayNextItem"/>
    ''' for that player is forced (requested).
    ''' </summary>
    Private WithEvents _PadMediaListPlayer As MediaListPlayer

    ''' <summary>
    ''' The pad player can raise this event off the UI thread, so the CanExecute re-query is queued
    ''' on the window's Dispatcher. BeginInvoke does not block the raising thread while it waits for
    ''' the UI.
    ''' </summary>
    Private Sub _PadMediaListPlayer_MediaListChangedEvent(mediaListPlayer As MediaListPlayer, e As NotifyCollectionChangedEventArgs) Handles _PadMediaListPlayer.MediaListChangedEvent
        Dispatcher.BeginInvoke(
            Sub()
                AudioEditorActionCommand.RaiseCanExecuteChanged()
            End Sub)
    End Sub

#Region "AudioSettingsCommand"

    Public ReadOnly Property AudioSettingsCommand As DelegateCommand
        Get
            Return _AudioSettingsCommand
        End Get
    End Property

    ''' <summary>
    ''' The media engine's settings (the players' outputs and the preview device this window plays
    ''' to), shown as the main window shows them.
    ''' </summary>
    Private Sub ShowAudioSettings()
        ' TryCast gives Nothing when the main window is not a MainWindow, and the ?. then skips
        ' the call silently instead of throwing.
        TryCast(Application.Current.MainWindow, MainWindow)?.MediaEngineSettingsCommand.Execute(Nothing)
    End Sub

#End Region

    ''' <summary>
    ''' Read from the local clock each time the property is evaluated; nothing is cached.
    ''' </summary>
    Public ReadOnly Property CurrentYear As Integer
        Get
            Return DateTime.Now.Year
        End Get
    End Property

    ''' <summary>
    ''' False both when no collection exists (no item loaded) and when it is empty, so one binding
    ''' covers both cases.
    ''' </summary>
    Public ReadOnly Property HasAdditionalArtists As Boolean
        Get
            Return _AdditionalArtists IsNot Nothing AndAlso _AdditionalArtists.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the first artist name in the list of artists for the item.
    ''' </summary>
    Public Property FirstArtist As String
        Get
            ' Returns an empty string rather than failing when no item is loaded or the item has
            ' no artists.
            If _MediaItem Is Nothing OrElse _MediaItem.Artists.Count = 0 Then
                Return ""
            Else
                Return _MediaItem.Artists(0).ArtistName
            End If
        End Get
        Set(value As String)
            ' Edits are ignored while no item is loaded.
            If _MediaItem Is Nothing Then Exit Property

            If _MediaItem.Artists.Count = 0 Then
                ' An item with no artists gets a new first entry with id 0, the same id given to
                ' every artist this window creates.
                _MediaItem.Artists.Add(New ArtistInfo(0, [value]))
            Else
                ' The existing first entry is renamed in place and its id is reset to 0, so it no
                ' longer carries the id that belonged to the replaced name.
                Dim a = _MediaItem.Artists(0)
                a.ArtistName = [value]
                a.ArtistId = 0
            End If

            NotifyPropertyChanged(NameOf(FirstArtist))
            ' The split suggestion is computed from FirstArtist, so it must be re-read whenever
            ' the name changes.
            NotifyPropertyChanged(NameOf(HasArtistSplitSuggestions))

            IsEdited = True
        End Set
    End Property

    ''' <summary>
    ''' Gets if Myriad thinks that the Artist set in <see cref="ArtistName"/> might be more than 1 actual
    ''' artist, ie 'David Bowie & Tina Turner', and that they might want to be considered separately.
    ''' If so the the artist text in the 'artist' field might be more suited to the 'Display By' field, and
    ''' the artists properly entered.
    ''' </summary>
    Public ReadOnly Property HasArtistSplitSuggestions As Boolean
        Get
            ' Returns True only when the first artist's name is non-blank, that artist is not
            ' verified, and the name parses into more than one artist.
            Dim s = FirstArtist

            If String.IsNullOrWhiteSpace(s) Then Return False

            ' If we already know this artist is actually valid then return no => Has no suggestions
            Dim artist = MediaItem.Artists.FirstOrDefault
            ' Reaching here means FirstArtist was non-blank, so a loaded item with at least one
            ' artist exists. A Verified value above 0 suppresses the suggestion permanently.
            If artist.Verified.HasValue AndAlso artist.Verified.Value > 0 Then Return False

            ' For example, if the parser returns three names, the count of 3 passes the check
            ' below and the property is True. A single name or Nothing gives False.
            Dim list = MediaEngCoreShared.SmartProcessArtistNameString(s)

            If list Is Nothing OrElse list.Count <= 1 Then Return False

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Re-runs the same parse that HasArtistSplitSuggestions uses, and stops unless it yields at
    ''' least two names.
    ''' </summary>
    Private Sub SplitArtistNamesSuggestionButton_Click(sender As Object, e As RoutedEventArgs) Handles SplitArtistNamesSuggestionButton.Click
        Dim s = FirstArtist

        Dim list = MediaEngCoreShared.SmartProcessArtistNameString(s)

        If list Is Nothing OrElse list.Count <= 1 Then Exit Sub

        ' The default button is No, so pressing Enter does not apply the split.
        Dim r = MessageBox.Show(
            $"Myriad has detected that the 'Artist' you have entered ('{FirstArtist}') might actually be the names of 2 or more artists joined together." _
                & ControlChars.NewLine _
                & ControlChars.NewLine _
                & "The recommendation is that these are split into separate individual Artists as this helps get the best SmartInfo Results, as " _
                & "well as the best possible artist separation when scheduling the Log." _
                & ControlChars.NewLine _
                & ControlChars.NewLine _
                & "The text you have entered should then be entered in the 'Display By' field so that it is displayed correctly to your users." _
                & ControlChars.NewLine _
                & ControlChars.NewLine _
                & "Would you like Myriad to try to automatically split this text up for you and set the 'Display By' correctly?",
            GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)

        If r = MessageBoxResult.No Then Exit Sub

        ' Every name after the first is appended to the additional artists. Each Add raises
        ' CollectionChanged, which rebuilds the item's Artists list from index 1. Artists already
        ' in the list stay ahead of the new ones.
        For i = 1 To list.Count - 1
            _AdditionalArtists.Add(New ArtistInfo(0, list(i)))
        Next

        ' The FirstArtist setter renames entry 0, resets its id and marks the window edited.
        FirstArtist = list(0)

        ' The original combined text was captured in s before renaming, so it is kept whole as
        ' DisplayBy.
        _MediaItem.DisplayBy = s

        ' The title panel is expanded so the newly added artist rows are visible.
        TitlePanelExtended = True
    End Sub

    Private Sub VerifyArtistNamesSuggestionButton_Click(sender As Object, e As RoutedEventArgs) Handles VerifyArtistNamesSuggestionButton.Click
        If MediaItem?.Artists?.Count <= 0 Then Exit Sub

        ' Setting Verified to 1 makes HasArtistSplitSuggestions return False from now on, and
        ' SetTextEdited records the change.
        MediaItem.Artists.FirstOrDefault.Verified = 1
        SetTextEdited()

        NotifyPropertyChanged(NameOf(HasArtistSplitSuggestions))
    End Sub

    ''' <summary>
    ''' Builds a new collection from every artist after the first. Assigning it through the property
    ''' moves the WithEvents handlers to the new instance and notifies the bindings.
    ''' </summary>
    Private Sub PopulateAdditionalArtists()
        If _MediaItem Is Nothing Then
            AdditionalArtists = Nothing
        Else
            AdditionalArtists =
                New TrulyObservableCollection(Of ArtistInfo)(_MediaItem.Artists.Skip(1))
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the item's Artists list: everything after index 0 is removed, then each additional
    ''' artist is appended in order. For example, Artists [A, B, C] with additional artists [B, D]
    ''' becomes [A, B, D].
    ''' </summary>
    Private Sub UpdateMediaItemAdditionalArtists()
        Dim m = _MediaItem?.Artists
        If m Is Nothing Then Exit Sub

        While m.Count > 1
            m.RemoveAt(1)
        End While

        If _AdditionalArtists IsNot Nothing AndAlso _AdditionalArtists.Count <> 0 Then
            ' If the item has no first artist, assigning an empty FirstArtist creates one. This
            ' keeps index 0 reserved, so the additional artists land at index 1 onward.
            If m.Count <= 0 Then
                FirstArtist = ""
            End If

            For Each a In _AdditionalArtists
                m.Add(a)
            Next
        End If

        ' Set unconditionally, even when the rebuild left the list unchanged.
        IsEdited = True
    End Sub

    ''' <summary>
    ''' WithEvents means the CollectionChanged and ItemPropertyChangedEvent handlers follow
    ''' whichever instance the property assigns.
    ''' </summary>
    Private WithEvents _AdditionalArtists As TrulyObservableCollection(Of ArtistInfo)

    Public Property AdditionalArtists As TrulyObservableCollection(Of ArtistInfo)
        Get
            Return _AdditionalArtists
        End Get
        Set(value As TrulyObservableCollection(Of ArtistInfo))
            ' Only set and update values if there is a change.
            If _AdditionalArtists Is Nothing OrElse Not _AdditionalArtists.Equals(value) Then
                _AdditionalArtists = value
                ' HasAdditionalArtists is derived from this collection, so both properties are
                ' raised together.
                NotifyPropertyChanged("AdditionalArtists")
                NotifyPropertyChanged("HasAdditionalArtists")
            End If
        End Set
    End Property

    Private Sub _AdditionalArtists_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _AdditionalArtists.CollectionChanged
        If TypeOf e Is TrulyObservableCollection(Of ArtistInfo).NotifyCollectionItemPropertyChangedEventArgs Then
            ' This is a change in an item in the ArtistInfo object
            Exit Sub
        End If

        ' Any add, remove or replace rewrites the item's artists, so the item and this collection
        ' stay in the same order.
        UpdateMediaItemAdditionalArtists()
        NotifyPropertyChanged(NameOf(HasAdditionalArtists))
    End Sub

    ''' <summary>
    ''' The item's artist structure is unchanged here, so only the edited flag is set.
    ''' </summary>
    Private Sub _AdditionalArtists_ItemPropertyChangedEvent(sender As Object, e As PropertyChangedEventArgs) Handles _AdditionalArtists.ItemPropertyChangedEvent
        IsEdited = True
    End Sub

    Private _AddArtistCommand As DelegateCommand

    Public Property AddArtistCommand As DelegateCommand
        Get
            Return _AddArtistCommand
        End Get
        Set(value As DelegateCommand)
            _AddArtistCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Appends a blank artist, which CollectionChanged copies into the item's artists. This needs a
    ''' loaded item, because PopulateAdditionalArtists leaves the collection Nothing when there is
    ''' none.
    ''' </summary>
    Private Sub AddArtist()
        _AdditionalArtists.Add(New ArtistInfo())
    End Sub

    Private _RemoveArtistCommand As DelegateCommand(Of ArtistInfo)

    Public Property RemoveArtistCommand As DelegateCommand(Of ArtistInfo)
        Get
            Return _RemoveArtistCommand
        End Get
        Set(value As DelegateCommand(Of ArtistInfo))
            _RemoveArtistCommand = value
        End Set
    End Property

    ''' <summary>
    ''' A Nothing command parameter is ignored. A successful Remove triggers the same rebuild of the
    ''' item's artists.
    ''' </summary>
    Private Sub RemoveArtist(artist As ArtistInfo)
        If artist Is Nothing Then Exit Sub

        _AdditionalArtists.Remove(artist)
    End Sub

    ''' <summary>
    ''' The old title is held in temp. The FirstArtist setter then creates the artist if needed,
    ''' notifies the bindings and marks the window edited.
    ''' </summary>
    Private Sub SwapTitleArtistButton_Click(sender As Object, e As RoutedEventArgs) Handles SwapTitleArtistButton.Click
        If _MediaItem Is Nothing Then Exit Sub

        With _MediaItem
            Dim temp = .ItemTitle

            .ItemTitle = FirstArtist
            FirstArtist = temp
        End With
    End Sub

    ''' <summary>
    ''' FirstArtist is read before it is overwritten, so the old artist name ends up in
    ''' ItemDescription.
    ''' </summary>
    Private Sub SwapArtistDescriptionButton_Click(sender As Object, e As RoutedEventArgs) Handles SwapArtistDescriptionButton.Click
        If _MediaItem Is Nothing Then Exit Sub

        With _MediaItem
            Dim temp = FirstArtist

            FirstArtist = .ItemDescription
            .ItemDescription = temp
        End With
    End Sub

    Private _TitlePanelExtended As Boolean

    ''' <summary>
    ''' Gets or sets if the 'Title' information panel is expanded.
    ''' </summary>
    Public Property TitlePanelExtended As Boolean
        Get
            Return _TitlePanelExtended
        End Get
        Set(value As Boolean)
            ' PropertyChanged is raised only when the value actually changes.
            If Not _TitlePanelExtended.Equals(value) Then
                _TitlePanelExtended = value
                NotifyPropertyChanged(NameOf(TitlePanelExtended))
            End If
        End Set
    End Property

    Private _AvailableAlbumTitles As List(Of String)

    ''' <summary>
    ''' For an <see cref="MediaItem"/> with a <see cref="MediaItem.ContentTypesEnum.Song"/>
    ''' <see cref="MediaItem.ContentType"/> this <see cref="List(Of String)"/> contains all known
    ''' albums for the current known artists.
    ''' </summary>
    Public Property AvailableAlbumTitles As List(Of String)
        Get
            Return _AvailableAlbumTitles
        End Get
        Set(value As List(Of String))
            ' When the current list is Nothing, any assignment is stored and raised.
            If _AvailableAlbumTitles Is Nothing OrElse Not _AvailableAlbumTitles.Equals(value) Then
                _AvailableAlbumTitles = value
                NotifyPropertyChanged(NameOf(AvailableAlbumTitles))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hook, Music and NonSmartHook items take their timings from the related item and return.
    ''' SongSweeper, Imaging and Other items are left untouched. Every other content type has its
    ''' total length re-read from the audio editor or player, and its dependent ranges and markers
    ''' are adjusted.
    ''' </summary>
    Private Sub CheckAndUpdateTimes(Optional updateMarkers As Boolean = True)
        With _MediaItem
            Select Case .ContentType
                Case ContentTypesEnum.Hook,
                     ContentTypesEnum.Music,
                     ContentTypesEnum.NonSmartHook

                    ' The markers are not redrawn on this path, even when updateMarkers is True.
                    .UpdateTimingFromRelated()
                    Return

                Case ContentTypesEnum.SongSweeper,
                     ContentTypesEnum.Imaging

                    ' Do not update the Intro, Extro, Loop or FadeOut information
                    Exit Select

                Case ContentTypesEnum.Other
                    Exit Select

                Case Else
                    ' This flag is set while several timings change at once, and it is cleared
                    ' again on each exit path below.
                    InhibitUpdatingMarkers = True

                    Dim newTime As TimeSpan

                    ' Get the new length.
                    If _OpenEditorMode = EditMediaTypeEnum.AudioEditor Then
                        ' In audio-editor mode the length comes from the editor's sample position,
                        ' converted to a time.
                        newTime = _AxEditor.GetTimeFromSamples(_AxEditor.Editor.Position.TotalSamples)
                    Else
                        ' A player that is not ready has no length to report, so the flag is
                        ' cleared and nothing is changed.
                        If _Player.State.Status = MediaPlayerState.StatusEnum.NotReady Then
                            InhibitUpdatingMarkers = False
                            Exit Sub
                        End If

                        newTime = _Player.State.MediaItem.TotalLength
                    End If

                    ' A negative length is clamped to zero.
                    newTime = Max(newTime, TimeSpan.Zero)

                    Dim oldTime = .TotalLength

                    If newTime <> oldTime Then
                        ' The first time a length is known, the media length spans the whole item
                        ' and the extro collapses onto the end. For example, 0 to 3:30 gives
                        ' MediaLength 0 to 3:30 and Extro 3:30 to 3:30, and the markers are forced
                        ' to redraw.
                        If oldTime = TimeSpan.Zero Then
                            .TotalLength = newTime

                            .MediaLength.SetStartAndEnd(TimeSpan.Zero, newTime)
                            .Extro.SetStartAndEnd(newTime, newTime)

                            updateMarkers = True
                        Else
                            ' For a known length, only the end points follow it: the MediaLength
                            ' end and the overall range end of the MediaLength and Hook editors.
                            .TotalLength = newTime

                            .MediaLength.End = .TotalLength
                            _MediaLengthTimingEditor.OverallMediaLength.End = .TotalLength
                            _HookTimingEditor.OverallMediaLength.End = .TotalLength

                            ' The extro moves only if it sat at the old end, within 0.1 s. With an
                            ' old length of 200 s, an extro starting at 199.95 s moves to the new
                            ' end, while one starting at 190 s stays put.
                            If .Extro.Start >= oldTime - TimeSpan.FromSeconds(0.1) Then
                                .Extro.SetStartAndEnd(newTime, newTime)
                            End If
                        End If
                    End If

                    ' CheckTimings runs after every adjustment and before the markers are redrawn.
                    .CheckTimings()

                    InhibitUpdatingMarkers = False

                    ' Me. is needed because the updateMarkers parameter shadows the UpdateMarkers
                    ' method.
                    If updateMarkers Then Me.UpdateMarkers()
            End Select
        End With
    End Sub

    ''' <summary>
    ''' The section checks run in order: Extro, then PostIntro, then Intro, then PreIntro. Extro is
    ''' considered only when its start is above zero. With an intro from 0 to 10 s and an extro at
    ''' 180 s, 5 s gives Intro, exactly 10 s gives PostIntro, and 200 s gives Extro.
    ''' </summary>
    Private Sub UpdateAudioPosition(newPosition As TimeSpan, updateWaveDisplay As Boolean)
        CurrentPosition = newPosition

        With _MediaItem
            If .Extro.Start > TimeSpan.Zero And newPosition >= .Extro.Start Then
                CurrentPositionSection = MediaPlayerState.CurrentSectionEnum.Extro
            ElseIf newPosition >= .Intro.End Then
                CurrentPositionSection = MediaPlayerState.CurrentSectionEnum.PostIntro
            ElseIf newPosition >= .Intro.Start And newPosition <= .Intro.End Then
                CurrentPositionSection = MediaPlayerState.CurrentSectionEnum.Intro
            Else
                CurrentPositionSection = MediaPlayerState.CurrentSectionEnum.PreIntro
            End If
        End With

        ' The command re-query must run on the UI thread. Any exception from the dispatch is
        ' swallowed, so a position update never throws.
        Try
            DispatchService.Invoke(
                Sub()
                    CommandManager.InvalidateRequerySuggested()
                End Sub)
        Catch ex As Exception

        End Try
    End Sub

    Private _ShowDescriptions As Boolean

    ''' <summary>
    ''' Gets or sets if the 'Descriptions' are to be shown in the <see cref="MediaItem"/> Information
    ''' panel.
    ''' </summary>
    Public Property ShowDescriptions As Boolean
        Get
            Return _ShowDescriptions
        End Get
        Set(value As Boolean)
            ' When a user is signed in, the change is also stored in that user's SmoothEdit
            ' preferences.
            If Not _ShowDescriptions.Equals(value) Then
                _ShowDescriptions = value
                NotifyPropertyChanged(NameOf(ShowDescriptions))

                ' Update user preference
                If _CurrentUser IsNot Nothing Then
                    _CurrentUser.Preferences.SmoothEdit.ShowDescriptions = value
                End If
            End If
        End Set
    End Property

    Private _ShowTimings As Boolean

    ''' <summary>
    ''' Gets or sets if the 'Timings' are to be shown in the <see cref="MediaItem"/> Information
    ''' panel.
    ''' </summary>
    Public Property ShowTimings As Boolean
        Get
            Return _ShowTimings
        End Get
        Set(value As Boolean)
            If Not _ShowTimings.Equals(value) Then
                _ShowTimings = value
                NotifyPropertyChanged(NameOf(ShowTimings))

                ' Update user preference
                If _CurrentUser IsNot Nothing Then
                    _CurrentUser.Preferences.SmoothEdit.ShowTimings = value
                End If

            End If
        End Set
    End Property

    Private _ShowTriggerItems As Boolean

    ''' <summary>
    ''' Gets or sets if the 'Trigger Items' are to be shown in the <see cref="MediaItem"/> Information
    ''' panel.
    ''' </summary>
    Public Property ShowTriggerItems As Boolean
        Get
            Return _ShowTriggerItems
        End Get
        Set(value As Boolean)
            ' Unlike ShowDescriptions and ShowTimings, this value is not written to user
            ' preferences.
            If Not _ShowTriggerItems.Equals(value) Then
                _ShowTriggerItems = value
                NotifyPropertyChanged(NameOf(ShowTriggerItems))
            End If
        End Set
    End Property

    Private _ShowMediaLength As Boolean

    Public Property ShowMediaLength As Boolean
        Get
            Return _ShowMediaLength
        End Get
        Set(value As Boolean)
            If Not _ShowMediaLength.Equals(value) Then
                _ShowMediaLength = value
                NotifyPropertyChanged(NameOf(ShowMediaLength))
            End If
        End Set
    End Property

    Private _ShowLoops As Boolean

    Public Property ShowLoops As Boolean
        Get
            Return _ShowLoops
        End Get
        Set(value As Boolean)
            If Not _ShowLoops.Equals(value) Then
                _ShowLoops = value
                NotifyPropertyChanged(NameOf(ShowLoops))
            End If
        End Set
    End Property

    ''' <summary>
    ''' CheckAndUpdateTimes reads the backing field to choose between the audio editor and the
    ''' player as the source of the length.
    ''' </summary>
    Public Property OpenEditorMode As EditMediaTypeEnum
        Get
            Return _OpenEditorMode
        End Get
        Set(value As EditMediaTypeEnum)
            If Not _OpenEditorMode.Equals(value) Then
                _OpenEditorMode = value
                NotifyPropertyChanged(NameOf(OpenEditorMode))
            End If
        End Set
    End Property

    Private _AllowEditInformation As Boolean

    Public Property AllowEditInformation As Boolean
        Get
            Return _AllowEditInformation
        End Get
        Set(value As Boolean)
            If Not _AllowEditInformation.Equals(value) Then
                _AllowEditInformation = value
                NotifyPropertyChanged(NameOf(AllowEditInformation))
            End If
        End Set
    End Property

    ''' <summary>
    ''' With no item loaded, all five editors are cleared. Otherwise MediaLength and Hook are
    ''' bounded by 0 to TotalLength, clamped at zero. Intro and Extro are bounded by the item's
    ''' MediaLength range. Only the no-item path assigns LoopInfoTimingEditor.
    ''' </summary>
    Private Sub AttachTimingEditors()
        If _MediaItem Is Nothing Then
            MediaLengthTimingEditor = Nothing
            IntroTimingEditor = Nothing
            HookTimingEditor = Nothing
            LoopInfoTimingEditor = Nothing
            ExtroTimingEditor = Nothing

            Exit Sub
        End If

        MediaLengthTimingEditor =
            New MediaTimingEditor(_MediaItem.MediaLength,
                                  MediaItemTimingPointsEnum.MediaLength,
                                  New MediaTiming(TimeSpan.Zero, Max(_MediaItem.TotalLength, TimeSpan.Zero)))

        IntroTimingEditor =
            New MediaTimingEditor(_MediaItem.Intro,
                                  MediaItemTimingPointsEnum.IntroStart,
                                  _MediaItem.MediaLength)

        HookTimingEditor =
            New MediaTimingEditor(_MediaItem.Hook,
                                  MediaItemTimingPointsEnum.HookStart,
                                  New MediaTiming(TimeSpan.Zero, Max(_MediaItem.TotalLength, TimeSpan.Zero)))

        ExtroTimingEditor =
            New MediaTimingEditor(_MediaItem.Extro,
                                  MediaItemTimingPointsEnum.ExtroStart,
                                  _MediaItem.MediaLength)
    End Sub

    ''' <summary>
    ''' WithEvents moves TimingChangedEvent handling to each new editor assigned through the private
    ''' setter.
    ''' </summary>
    Private WithEvents _MediaLengthTimingEditor As MediaTimingEditor

    ''' <summary>
    ''' Gets the <see cref="MediaTimingEditor"/> used to edit the <see cref="MediaItem.MediaLength"/> part
    ''' of the <see cref="MediaItem"/>.
    ''' </summary>
    Public Property MediaLengthTimingEditor As MediaTimingEditor
        Get
            Return _MediaLengthTimingEditor
        End Get
        Private Set(value As MediaTimingEditor)
            If _MediaLengthTimingEditor Is Nothing OrElse Not _MediaLengthTimingEditor.Equals(value) Then
                _MediaLengthTimingEditor = value
                NotifyPropertyChanged(NameOf(MediaLengthTimingEditor))
            End If
        End Set
    End Property

    Private Sub _MediaLengthTimingEditor_TimingChangedEvent(sender As Object, e As PropertyChangedEventArgs) Handles _MediaLengthTimingEditor.TimingChangedEvent
        UpdateMarker(MediaItemTimingPointsEnum.MediaLength)
    End Sub

    Private WithEvents _IntroTimingEditor As MediaTimingEditor

    ''' <summary>
    ''' Gets the <see cref="MediaTimingEditor"/> used to edit the <see cref="MediaItem.Intro"/> part
    ''' of the <see cref="MediaItem"/>.
    ''' </summary>
    Public Property IntroTimingEditor As MediaTimingEditor
        Get
            Return _IntroTimingEditor
        End Get
        Private Set(value As MediaTimingEditor)
            If _IntroTimingEditor Is Nothing OrElse Not _IntroTimingEditor.Equals(value) Then
                _IntroTimingEditor = value
                NotifyPropertyChanged(NameOf(IntroTimingEditor))
            End If
        End Set
    End Property

    Private Sub _IntroTimingEditor_TimingChangedEvent(sender As Object, e As PropertyChangedEventArgs) Handles _IntroTimingEditor.TimingChangedEvent
        ' The property name is compared case-insensitively. "middle" redraws the intro middle
        ' marker, and any other name redraws the intro start marker.
        Select Case e.PropertyName.ToLower
            Case "middle"
                UpdateMarker(MediaItemTimingPointsEnum.IntroMiddle)
            Case Else
                UpdateMarker(MediaItemTimingPointsEnum.IntroStart)
        End Select
    End Sub

    Private WithEvents _HookTimingEditor As MediaTimingEditor

    ''' <summary>
    ''' Gets the <see cref="MediaTimingEditor"/> used to edit the <see cref="MediaItem.Hook"/> part
    ''' of the <see cref="MediaItem"/>.
    ''' </summary>
    Public Property HookTimingEditor As MediaTimingEditor
        Get
            Return _HookTimingEditor
        End Get
        Private Set(value As MediaTimingEditor)
            If _HookTimingEditor Is Nothing OrElse Not _HookTimingEditor.Equals(value) Then
                _HookTimingEditor = value
                NotifyPropertyChanged(NameOf(HookTimingEditor))
            End If
        End Set
    End Property

    Private Sub _HookTimingEditor_TimingChangedEvent(sender As Object, e As PropertyChangedEventArgs) Handles _HookTimingEditor.TimingChangedEvent
        UpdateMarker(MediaItemTimingPointsEnum.HookStart)
    End Sub

    Private WithEvents _LoopInfoTimingEditor As MediaTimingEditor

    ''' <summary>
    ''' Gets the <see cref="MediaTimingEditor"/> used to edit the <see cref="MediaLoopInfo"/> part
    ''' of the <see cref="MediaItem"/>.
    ''' </summary>
    Public Property LoopInfoTimingEditor As MediaTimingEditor
        Get
            Return _LoopInfoTimingEditor
        End Get
        Private Set(value As MediaTimingEditor)
            If _LoopInfoTimingEditor Is Nothing OrElse Not _LoopInfoTimingEditor.Equals(value) Then
                _LoopInfoTimingEditor = value
                NotifyPropertyChanged(NameOf(LoopInfoTimingEditor))
            End If
        End Set
    End Property

    Private Sub _LoopInfoTimingEditor_TimingChangedEvent(sender As Object, e As PropertyChangedEventArgs) Handles _LoopInfoTimingEditor.TimingChangedEvent
        ' Any loop timing change redraws the loop start marker.
        UpdateMarker(MediaItemTimingPointsEnum.LoopStart)
    End Sub

    Private WithEvents _ExtroTimingEditor As MediaTimingEditor

    ''' <summary>
    ''' Gets the <see cref="MediaTimingEditor"/> used to edit the <see cref="MediaItem.Extro"/> part
    ''' of the <see cref="MediaItem"/>.
    ''' </summary>
    Public Property ExtroTimingEditor As MediaTimingEditor
        Get
            Return _ExtroTimingEditor
        End Get
        Private Set(value As MediaTimingEditor)
            If _ExtroTimingEditor Is Nothing OrElse Not _ExtroTimingEditor.Equals(value) Then
                _ExtroTimingEditor = value
                NotifyPropertyChanged(NameOf(ExtroTimingEditor))
            End If
        End Set
    End Property

    Private Sub _ExtroTimingEditor_TimingChangedEvent(sender As Object, e As PropertyChangedEventArgs) Handles _ExtroTimingEditor.TimingChangedEvent
        ' Any extro timing change redraws the extro start marker.
        UpdateMarker(MediaItemTimingPointsEnum.ExtroStart)
    End Sub

#End Region

End Class
