' Holds the construction, change-tracking and data-binding side of the media item editor window.
' The constructor creates the preset and shortcut commands. Handlers bound with Handles on the
' media item and its scheduling object set IsEdited on every change they receive, and some also
' refresh bound properties or timing markers. Assigning MediaItem notifies dependent properties
' and rebuilds the artist, custom-field, timing, related-item, note and loop state. It also
' decides which timing panels to reveal from the item's data. Assigning CurrentUser copies the
' user's editor display preferences.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Data
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Common5.StringSplitter
Imports GaldeLio.Common5.WPF
Imports GaldeLio.Directory5
Imports GaldeLio.Licensing5.WPF
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.Publishing5
Imports DevComponents.WpfRibbon
Imports GongSolutions.Wpf.DragDrop
Imports Prism.Commands

Partial Public Class SmoothEditWindow
    Inherits RibbonWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The apply and delete preset commands take CanExecute predicates, so they are enabled only
    ''' when those predicates allow. The save command has no predicate, so Prism always treats it as
    ''' executable. The category cache starts empty and is keyed by item type.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _CategoriesByItemType = New Dictionary(Of MediaItemTypes, Collections.ObjectModel.ObservableCollection(Of StationAttribute))
        ShowKeyboardShortcutsCommand = New DelegateCommand(AddressOf ShowKeyboardShortcuts)
        _ApplyHourRestrictionsPresetCommand = New DelegateCommand(AddressOf ExecuteApplyHourRestrictionsPreset, AddressOf CanExecuteApplyHourRestrictionsPreset)
        _DeleteHourRestrictionsPresetCommand = New DelegateCommand(AddressOf ExecuteDeleteHourRestrictionsPreset, AddressOf CanExecuteDeleteHourRestrictionsPreset)
        _SaveHourRestrictionsPresetCommand = New DelegateCommand(AddressOf ExecuteSaveHourRestrictionsPreset)
    End Sub

    ''' <summary>
    ''' CallerMemberName fills propName with the calling member's name when no argument is given.
    ''' The explicit strings used elsewhere notify properties other than the caller.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' The field initializer runs before the constructor body, so the watcher is created with this
    ''' window before InitializeComponent.
    ''' </summary>
    Private _MetricsWatcher As New ViewWatcher(Me)
    Public ReadOnly Property MetricsWatcher As ViewWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property


    ''' <summary>
    ''' Because these handlers use Handles, they detach from the old item and attach to the new one
    ''' whenever the _MediaItem field is reassigned.
    ''' </summary>
    Private Sub _MediaItem_CopyrightPropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _MediaItem.CopyrightPropertyChanged
        IsEdited = True
    End Sub
    Private Sub _MediaItem_CustomFieldsPropertyChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _MediaItem.CustomFieldsPropertyChanged
        IsEdited = True
    End Sub
    Private Sub _MediaItem_MediaTimingPropertyChangedEvent(sender As MediaTiming, e As PropertyChangedEventArgs) Handles _MediaItem.MediaTimingPropertyChangedEvent
        ' Only a Length change on the MediaLength timing triggers CheckTimings. Changes to intro,
        ' hook or other timings skip it.
        If sender Is _MediaItem.MediaLength And e.PropertyName = "Length" Then
            _MediaItem.CheckTimings()
        End If
        ' In loop editing mode, every timing change regenerates the markers and redraws the
        ' waveform.
        If _OpenEditorMode = EditMediaTypeEnum.Loop Then
            _MediaItem.CreateMarkersFromTiming()
            WaveFormDisplay.UpdateDisplay(True)
        End If
        IsEdited = True
    End Sub
    Private Sub _MediaItem_NotesPropertyChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _MediaItem.NotesPropertyChanged
        IsEdited = True
        NotifyPropertyChanged("NotesByType[]")
    End Sub
    Private Sub _MediaItem_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _MediaItem.PropertyChanged
        Select Case e.PropertyName
            Case "ItemTitle", "Artists"
                ' Posting through the application dispatcher runs the caption update and the ISRC
                ' command re-check later on the UI thread, after this handler returns.
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                UpdateCaption()
                                                                SearchForISRCCommand.RaiseCanExecuteChanged()
                                                            End Sub)
            ' These names get no extra notification and fall through to IsEdited below.
            Case "Intro"
            Case "Hook"
            Case "Loops"
            Case "Extro"
            ' Available categories depend on the item type, so both category properties are
            ' re-raised.
            Case "ItemType"
                NotifyPropertyChanged("AvailableCategories")
                NotifyPropertyChanged("FirstCategoryNumber")
            Case "ContentType"
                NotifyPropertyChanged("IsPlayableContentType")
        End Select
        ' Reached for every property name, including ones not listed above.
        IsEdited = True
    End Sub
    Public Property MediaItem As MediaItem
        Get
            Return _MediaItem
        End Get
        Private Set(value As MediaItem)
            ' While the current item is Nothing, any assignment proceeds. Otherwise the item's own
            ' Equals decides whether anything is rebuilt.
            If _MediaItem Is Nothing OrElse Not _MediaItem.Equals(value) Then
                _MediaItem = value
                NotifyPropertyChanged("MediaItem")
                NotifyPropertyChanged("FirstArtist")
                NotifyPropertyChanged("IsPlayableContentType")
                PopulateAdditionalArtists()
                NotifyPropertyChanged("HasArtistSplitSuggestions")
                If _MediaItem Is Nothing Then
                    TitlePanelExtended = False
                Else
                    ' VB string comparison treats Nothing like an empty string, so the title panel
                    ' expands only when DisplayBy or DisplayAs has text.
                    TitlePanelExtended = _MediaItem.DisplayBy > "" Or _MediaItem.DisplayAs > ""
                End If
                PopulateCustomFields()
                AttachTimingEditors()
                NotifyPropertyChanged("AvailableCategories")
                NotifyPropertyChanged("FirstCategoryNumber")
                If _MediaItem IsNot Nothing Then
                    ' Each related item is wrapped and filled from the database using the
                    ' MyriadDatabase and StationId values current at this moment. Setting those
                    ' later does not refresh these view models.
                    RelatedMediaItemsViewModel = New MediaItemsViewModel(_MediaItem.RelatedMediaItems.Select(Function(m)
                                                                                                                  Dim mivm As New MediaItemViewModel(m, False)
                                                                                                                  DbCoreShared.SetMediaItemViewModelFromDatabase(mivm, MyriadDatabase, StationId)
                                                                                                                  Return mivm
                                                                                                              End Function).ToList) _
                        With {.SelectedIndex = _MediaItem.SelectedRelatedMediaItemIndex}

                    With _MediaItem
                        ' These Show flags are only ever set True here and never reset. A panel
                        ' revealed for an earlier item stays revealed.
                        If .Loops.Count > 0 Then
                            ShowLoops = True
                        End If
                        ' Any nonzero trigger media id on the intro, hook or extro reveals the
                        ' trigger items panel.
                        If .Intro.StartMediaId <> 0 Or .Intro.MiddleMediaId <> 0 Or .Intro.EndMediaId <> 0 _
                                Or .Hook.StartMediaId <> 0 Or .Hook.EndMediaId <> 0 _
                                Or .Extro.StartMediaId <> 0 Then
                            ShowTriggerItems = True
                        End If
                        If .MediaLength.StartMediaId <> 0 Or .MediaLength.EndMediaId <> 0 Then
                            ShowTriggerItems = True
                            ShowMediaLength = True
                        End If
                        ' This is skipped when TotalLength is zero. Otherwise a MediaLength that
                        ' starts after zero reveals the panel, for example a start of 0:02 with a
                        ' total of 3:00, whatever the end is. So does an end that IsTimeNear, with
                        ' 0.01, does not match to TotalLength.
                        If .TotalLength > TimeSpan.Zero And (.MediaLength.Start > TimeSpan.Zero Or Not IsTimeNear(.MediaLength.End, .TotalLength, 0.01)) Then
                            ShowMediaLength = True
                        End If
                        ' Notes and loops are copied into new collections for binding rather than
                        ' bound to the item's lists directly.
                        Notes = New TrulyObservableCollection(Of MediaNote)(.Notes)
                        Loops = New TrulyObservableCollection(Of MediaLoopTiming)(.Loops)
                    End With
                    ' The sort description sorts the loop list by Start ascending. It is added
                    ' each time a non-null item is assigned.
                    Dim loopsView As CollectionView = DirectCast(CollectionViewSource.GetDefaultView(LoopsListbox.ItemsSource), CollectionView)
                    If loopsView IsNot Nothing Then
                        loopsView.SortDescriptions.Add(New SortDescription("Start", ListSortDirection.Ascending))
                    End If

                Else
                    ' Clearing the item also clears the related-item, note and loop bindings.
                    RelatedMediaItemsViewModel = Nothing
                    Notes = Nothing
                    Loops = Nothing
                End If

            End If
        End Set
    End Property
    ''' <summary>
    ''' Edits to scheduling mark the window edited, but replacing the scheduling object through the
    ''' setter does not.
    ''' </summary>
    Private Sub _MediaItemScheduling_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _MediaItemScheduling.PropertyChanged
        IsEdited = True
    End Sub
    Public Property MediaItemScheduling As MediaItemScheduling
        Get
            Return _MediaItemScheduling
        End Get
        Set(value As MediaItemScheduling)
            If _MediaItemScheduling Is Nothing OrElse Not _MediaItemScheduling.Equals(value) Then
                _MediaItemScheduling = value
                NotifyPropertyChanged("MediaItemScheduling")
            End If
        End Set
    End Property

    Public Property MyriadDatabase As MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Private Set(value As MyriadDatabase)
            ' NoteTypes and CustomFieldsDisplay are re-raised because their values depend on the
            ' database.
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                _MyriadDatabase = value
                NotifyPropertyChanged("MyriadDatabase")
                NotifyPropertyChanged("NoteTypes")
                NotifyPropertyChanged("CustomFieldsDisplay")
            End If
        End Set
    End Property

    Public Property CurrentUser As MyriadUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
                _CurrentUser = value
                NotifyPropertyChanged("CurrentUser")
                If _CurrentUser IsNot Nothing Then
                    ' Preferences are copied only when a non-null user is assigned. Assigning
                    ' Nothing keeps the previous ShowDescriptions and ShowTimings values.
                    With _CurrentUser.Preferences.SmoothEdit
                        ShowDescriptions = .ShowDescriptions
                        ShowTimings = .ShowTimings
                    End With
                End If
            End If
        End Set
    End Property

    Private _StationId As Integer = 0
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property

    Public Property TemporaryPathOverride As String
        Get
            Return _TemporaryPathOverride
        End Get
        Set(value As String)
            If _TemporaryPathOverride Is Nothing OrElse Not _TemporaryPathOverride.Equals(value) Then
                _TemporaryPathOverride = value
                NotifyPropertyChanged("TemporaryPathOverride")
                ' The folder is created only for a non-empty path. Any exception from creating it
                ' is caught and ignored, so the setter never throws for it.
                If _TemporaryPathOverride > "" Then
                    Try
                        Directory.CreateDirectory(_TemporaryPathOverride)
                    Catch ex As Exception

                    End Try
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to pad features on. There is no setter, so it changes only through the backing
    ''' field.
    ''' </summary>
    Private _ShowPadFeatures As Boolean = True
    Public ReadOnly Property ShowPadFeatures As Boolean
        Get
            Return _ShowPadFeatures
        End Get
    End Property

    ''' <summary>
    ''' Defaults to standalone features off. Like the property above, it is read-only here.
    ''' </summary>
    Private _ShowStandaloneFeatures As Boolean = False
    Public ReadOnly Property ShowStandaloneFeatures As Boolean
        Get
            Return _ShowStandaloneFeatures
        End Get
    End Property

    ''' <summary>
    ''' Declared WithEvents and created at field initialization, so it exists before the constructor
    ''' body runs.
    ''' </summary>
    Private WithEvents _AudioSettingsCommand As New DelegateCommand(AddressOf ShowAudioSettings)


End Class
