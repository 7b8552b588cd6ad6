' Hosts a media library view in a window and runs ribbon commands on the rows selected in its
' search results grid. The commands fix stored track lengths, export audio files, transport files
' or a CSV, move or copy items to new ids, and open mass change, mass delete and import tools.
' Every command's CanExecute reads the library control's selection, and both selection changes and
' IsBusy changes re-raise all of them. Long operations set IsBusy, which disables the ribbon and
' makes Closing cancel; they show a ProgressBarWindow and clear IsBusy in their Finally blocks.
' The public constructor subscribes to the database's media action events so that added, restored
' and deleted items are mirrored into the displayed list, and Closing removes that subscription.
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.Multimedia5
Imports DevComponents.WpfRibbon
Imports Prism.Commands
Imports Xceed.Wpf.DataGrid

''' <summary>
''' Raises PropertyChanged for IsBusy so bindings can follow the busy state. The window is meant to
''' be built with the public constructor taking a database and station id, because the parameterless
''' constructor is private and leaves both fields unset.
''' </summary>
Public Class MediaReportWindow
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with the given property name; within this class only the IsBusy
    ''' setter calls it.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub
    ''' <summary>
    ''' The WindowWatcher built for this window; export, move, copy and mass delete send their
    ''' telemetry events through it.
    ''' </summary>
    Public ReadOnly Property MetricsWatcher As WindowWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property
    ''' <summary>
    ''' Created by the field initialiser with this window, so it already exists when either
    ''' constructor body runs InitializeComponent.
    ''' </summary>
    Private _MetricsWatcher As WindowWatcher = New WindowWatcher(Me)
    ''' <summary>
    ''' Database given to the public constructor; media file and transport exports and the media
    ''' event subscription use it, while move, copy and fix timing go through the library control's
    ''' own database reference.
    ''' </summary>
    Private _MyriadDatabase As MyriadDatabase
    ''' <summary>
    ''' Station id passed to the view tile setup when the window loads.
    ''' </summary>
    Private _StationId As Integer
    ''' <summary>
    ''' Designer-only constructor; it leaves _MyriadDatabase as Nothing, which is why Closing checks
    ''' for Nothing before removing the event handler.
    ''' </summary>
    Private Sub New()
        ' This call is required by the designer.
        InitializeComponent()

    End Sub
    Public Sub New(database As MyriadDatabase, stationId As Integer)
        ' This call is required by the designer.
        InitializeComponent()

        _MyriadDatabase = database
        _StationId = stationId
        ' The database's Media event now holds a reference to this window, keeping it reachable
        ' until Closing removes the handler; every add, restore or delete reported there updates
        ' the grid through MediaActionEvent.
        AddHandler _MyriadDatabase.Media.ActionEvent, AddressOf MediaActionEvent
        ' Add any initialization after the InitialiseComponent() call.

    End Sub
    ''' <summary>
    ''' Turns on the library view model's extra fields at Initialized, which happens before Loaded
    ''' sets up the view tile.
    ''' </summary>
    Private Sub MediaReportWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        MediaLibraryControl.ViewModel.ShowExtraFields = True
    End Sub
    Private Sub MediaReportWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' WPF formats bound dates and numbers with en-US unless Language is set, so this applies
        ' the thread's current culture to the whole window.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        ' Connects the library control to the database and station; TeardownViewTile in Closing
        ' undoes it.
        My.Application.SetupViewTile(MediaLibraryControl, _MyriadDatabase, _StationId)

    End Sub
    ''' <summary>
    ''' Cancels the close while an operation is running. Teardown and unhooking happen only when the
    ''' close goes ahead, so a cancelled close leaves the view tile and the media event handler in
    ''' place.
    ''' </summary>
    Private Sub MediaReportWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        e.Cancel = IsBusy
        If Not IsBusy Then
            My.Application.TeardownViewTile(MediaLibraryControl)
            If _MyriadDatabase IsNot Nothing Then RemoveHandler _MyriadDatabase.Media.ActionEvent, AddressOf MediaActionEvent
        End If
    End Sub

    ''' <summary>
    ''' Gives focus back to the owner after closing; the empty Catch discards any exception from
    ''' Focus so it cannot surface from the Closed event.
    ''' </summary>
    Private Sub Me_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            If Owner IsNot Nothing Then Owner.Focus()
        Catch ex As Exception
        End Try
    End Sub

#Region "Ribbon Button Methods"


#Region "FixTimingCommand"

    ''' <summary>
    ''' Enabled only after the library has run a timing-discrepancy search and while at least one
    ''' row is selected.
    ''' </summary>
    Public ReadOnly Property FixTimingCommand() As New DelegateCommand(AddressOf FixTiming, AddressOf CanFixTiming)
    Private Function CanFixTiming() As Boolean
        Return MediaLibraryControl IsNot Nothing AndAlso MediaLibraryControl.ViewModel.DidSearchForTimingDiscrepancy AndAlso MediaLibraryControl.HasSelectedItems
    End Function
    ''' <summary>
    ''' For each selected music item, reads the real length of its audio file. When that differs
    ''' from the stored TotalLength beyond the tolerance, the item takes the file length, recomputes
    ''' its timings and is written back. After a failed write the user is asked whether to go on,
    ''' unless it was the last item. A final message reports the number fixed.
    ''' </summary>
    Private Sub FixTiming()
        EnterMethod2(DebugMode.Normal, "")
        Try
            If MediaLibraryControl?.ViewModel?.MyriadMedia Is Nothing Then Return
            ' Keeps only MusicTrak rows. The query is deferred, so Any, Count and every
            ' ElementAtOrDefault call below run it again against the grid's current selection.
            Dim invalidTimingItems = (From item As MediaItemViewModel In MediaLibraryControl.SearchResultsGrid.SelectedItems Where item.ContentType = MediaItem.ContentTypesEnum.MusicTrak)
            If invalidTimingItems Is Nothing OrElse Not invalidTimingItems.Any Then Return

            Dim fixedCount As Integer

            ' The upper bound is computed once when the loop starts; each pass then fetches the
            ' item at that position from the query.
            For index = 0 To invalidTimingItems.Count - 1
                Dim mediaItemViewModel = invalidTimingItems.ElementAtOrDefault(index)
                Dim sourceLength = Multimedia5Shared.ReadAudioFileLength(mediaItemViewModel.MediaItem.MediaLocation)
                ' A negative length is taken as an unreadable file, and the item is left
                ' unchanged.
                If sourceLength < TimeSpan.Zero Then Continue For
                Dim timingLength = mediaItemViewModel.MediaItem.TotalLength
                ' The tolerance is 10 ms passed as seconds:
                ' TimeSpan.FromMilliseconds(10).TotalSeconds gives 0.01. Items inside it keep
                ' their stored length and are not written.
                If ModGeneral.IsTimeNear(sourceLength, timingLength, TimeSpan.FromMilliseconds(10).TotalSeconds) Then Continue For

                mediaItemViewModel.MediaItem.TotalLength = sourceLength
                ' Recomputes the timing info after the length change, so the write below passes
                ' SkipCheckTimingInfo and does not run the check a second time.
                mediaItemViewModel.MediaItem.CheckTimings()
                Dim dbResult = MediaLibraryControl.MyriadDatabase.Media.WriteItem(mediaItemViewModel.MediaItem, , MyriadMedia.WriteMediaItemFlags.SkipCheckTimingInfo)

                ' Only successful writes count toward the total shown at the end.
                fixedCount += If(dbResult, 1, 0)
                ' Asks only while items remain. For example, a failure at index 2 of 5 items
                ' reports 5 - 2 - 1 = 2 remaining.
                If Not dbResult AndAlso index < invalidTimingItems.Count - 1 Then
                    If (MessageBox.Show("Do you want to continue fixing timing discrepancies on the remaining " & (invalidTimingItems.Count - index - 1) & " Media Items ?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No) Then Exit For
                End If
            Next

            ' fixedCount leaves out items that were skipped as near enough or unreadable, so it
            ' can be smaller than the selection.
            MessageBox.Show("The timing has been fixed on " & fixedCount & " Media Items.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)


        Catch ex As Exception
            AppendException2(ex)
        Finally
            ExitMethod2(DebugMode.Normal, "")
        End Try

    End Sub
#End Region

#Region "ExportMediaFilesCommand"

    ''' <summary>
    ''' The Async function is wrapped in a Sub lambda so that DelegateCommand gets an Action. The
    ''' returned Task is discarded, so the function handles its own exceptions.
    ''' </summary>
    Public ReadOnly Property ExportMediaFilesCommand() As New DelegateCommand(Sub() ExportMediaFilesAsync(), AddressOf CanExportMediaFiles)
    Private Function CanExportMediaFiles() As Boolean
        Return MediaLibraryControl IsNot Nothing AndAlso MediaLibraryControl.HasSelectedItems
    End Function
    ''' <summary>
    ''' Exports the audio of the selected music items to a chosen folder in a chosen format, one
    ''' file per item, each export on a background task. It updates the progress window, asks
    ''' whether to continue after a failure, sends telemetry and offers to open the folder in
    ''' Explorer.
    ''' </summary>
    Private Async Function ExportMediaFilesAsync() As Task
        EnterMethod2(DebugMode.Normal, "")
        Dim progressBarWindow As ProgressBarWindow = Nothing
        Try
            If MediaLibraryControl?.ViewModel?.MyriadMedia Is Nothing Then Return

            ' Repeats the CanExecute check, so a call made without a selection stops here.
            If Not CanExportMediaFiles() Then Return

            ' Counts selected rows that are not MusicTrak; only MusicTrak rows are exported.
            Dim invalidContentTypeCount As Integer
            For Each item In MediaLibraryControl.SearchResultsGrid.SelectedItems
                If CType(item, MediaItemViewModel).ContentType <> MediaItem.ContentTypesEnum.MusicTrak Then invalidContentTypeCount += 1
            Next
            ' An Integer used as a condition: any non-zero count counts as True.
            If invalidContentTypeCount Then
                Dim invalidContentTypeText As String
                ' When the only selected row is not audio, nothing is left to export, so the
                ' method warns and stops without asking.
                If MediaLibraryControl.SearchResultsGrid.SelectedItems.Count = 1 Then
                    invalidContentTypeText = "The selected Media Item is not an Audio Media Item"
                    MessageBox.Show(invalidContentTypeText & " and so cannot be exported.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                ElseIf invalidContentTypeCount = 1 Then
                    invalidContentTypeText = "1 of the selected Media Items is not an Audio Media Item"
                Else
                    invalidContentTypeText = String.Format("{0} of the items you have selected are not Audio Media Items", invalidContentTypeCount)
                End If
                ' The default button is No, so pressing Enter cancels the export instead of going
                ' on with the audio items only.
                If MessageBox.Show(invalidContentTypeText & " and so cannot be exported." & Environment.NewLine & Environment.NewLine & "Do you want to export only the Audio items anyway ?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Return
            End If

            ' An empty or whitespace result means the folder dialog was cancelled.
            Dim exportDirectory = BrowseForFolder.ShowDialog(Me, "Select the directory to export Media Files to", "")
            If String.IsNullOrWhiteSpace(exportDirectory) Then Return

            Dim exportFormat As New AudioFormat
            ' False means the format chooser was cancelled. The chosen FormatType also sets the
            ' file extension used below.
            If Not exportFormat.ShowFormatChooser(Me, Multimedia5.AudioFormat.FormatTypeEnum.MusicTrak, AudioFormat.FormatChooserSectionEnum.All) Then Return

            ' From this point the Finally block must reset IsBusy; until it does, the ribbon is
            ' disabled and the window refuses to close.
            IsBusy = True
            Dim progress As New ProgressClass
            progressBarWindow = New ProgressBarWindow With {.Owner = Me, .Progress = progress}

            Dim exportFileParams As New MyriadMedia.ExportFileParams With {.AudioFormat = exportFormat}
            progress.SetStarted()
            progress.CurrentActionCaption = "Exporting Media Items..."
            progressBarWindow.Show()
            ' Copies the selection into an array so the loop works on a fixed snapshot even if the
            ' grid selection changes while the exports are awaited.
            Dim selectedContent = New MediaItemViewModel(MediaLibraryControl.SearchResultsGrid.SelectedItems.Count - 1) {}
            MediaLibraryControl.SearchResultsGrid.SelectedItems.CopyTo(selectedContent, 0)
            ' Keeps only MusicTrak items. lastIndex, the captions and the percentage all use this
            ' filtered count.
            selectedContent = selectedContent.Where(Function(c) c.ContentType = MediaItem.ContentTypesEnum.MusicTrak).ToArray()
            Dim lastIndex = selectedContent.Count - 1
            Dim exportedCount As Integer
            For index = 0 To lastIndex
                Dim mediaItem = selectedContent(index).MediaItem
                ' Items without content are skipped silently: they add no progress and no count.
                If mediaItem.ContentExists Then
                    progress.CurrentActionCaption = $"Exporting {index + 1} of {selectedContent.Count} Media Items..."
                    progress.CurrentActionCaption = String.Format("Exporting item {0} of {1} (Media item {2}) to a file...", index + 1, selectedContent.Count, mediaItem.MediaId.ToString())
                    ' The file name is the database's export title for the item plus the extension
                    ' of the chosen format type, placed in the chosen folder.
                    Dim exportFilename = System.IO.Path.Combine(exportDirectory, _MyriadDatabase.DatabaseSettings.Media.GetExportFiletitle(mediaItem, "") & "." & AudioFormat.GetAudioFileExtension(exportFormat.FormatType))
                    ' The export runs on a thread-pool thread so the UI and the progress window
                    ' stay responsive; the await resumes on the UI thread for the progress update.
                    Dim exportSuccess = Await Task.Run(Function() _MyriadDatabase.Media.ExportMediaFile(mediaItem.MediaId, exportFilename, exportFileParams, False))

                    ' Percentage done after this item. For example, index 1 of 4 items gives 2 / 4
                    ' * 100 = 50.
                    progress.CurrentActionProgress = CDbl(index + 1) / selectedContent.Count * 100

                    exportedCount += If(exportSuccess, 1, 0)
                    ' No prompt after the last item, because nothing remains to ask about.
                    If Not exportSuccess AndAlso index < selectedContent.Count - 1 Then
                        Dim remainingItemCount = selectedContent.Count - index - 1
                        Dim userMessage As String
                        If remainingItemCount = 1 Then
                            userMessage = "Do you want to continue exporting the remaining 1 Media Item ?"
                        Else
                            userMessage = String.Format("Do you want to continue exporting the remaining {0} Media Items ?", remainingItemCount)
                        End If
                        If MessageBox.Show(userMessage, GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then Exit For
                    End If
                End If
            Next
            progress.SetFinished()

            ' Passes a stack trace from this point so the shared helper can work out what invoked
            ' the command; the result is recorded as callerType.
            Dim watcherCallerType = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)
            Dim eventProps As New Dictionary(Of String, String) From {{"callerType", watcherCallerType.ToString}}
            ' The Integer values are converted to String implicitly to fit the string dictionary.
            eventProps.Add("invalidContentTypeCount", invalidContentTypeCount)
            eventProps.Add("exportedCount", exportedCount)
            MetricsWatcher.TrackEvent("ExportMediaFiles", eventProps, Nothing)

            ' exportedCount counts successes only, so it can be smaller than the number of items
            ' selected.
            If MessageBox.Show(exportedCount & " Media Items were Exported to " & exportDirectory & "." & Environment.NewLine & Environment.NewLine & "Do you want to open this folder in Explorer ?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                Try
                    Using foldernameExplorer As New Process
                        foldernameExplorer.StartInfo.FileName = "explorer.exe"
                        ' /root opens Explorer rooted at the export folder; the quotes keep a path
                        ' that contains spaces as one argument.
                        foldernameExplorer.StartInfo.Arguments = $"/root,""{exportDirectory}"""
                        foldernameExplorer.Start()
                    End Using
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
            AppendException2(ex)
        Finally
            ' Runs on every exit after the dialogs, whether by early return or by exception, so
            ' the progress window closes and IsBusy is cleared.
            If progressBarWindow IsNot Nothing Then progressBarWindow.Close()
            IsBusy = False
            ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function
    ''' <summary>
    ''' Keeps FilteredDisplayItems in step with database changes: added and restored items are
    ''' inserted in MediaId order, and a deleted item is removed.
    ''' </summary>
    Private Sub MediaActionEvent(sender As MyriadMedia, e As MyriadMedia.MyriadMediaActionEventArgs)
        Select Case e.Action
            Case MyriadMedia.MyriadMediaEventArgsBase.ActionFlags.ItemAdded
                Dim items = MediaLibraryControl.ViewModel.FilteredDisplayItems
                ' Defaults to appending at the end when no displayed item has a larger id.
                Dim index = items.Count
                Dim newItemVM = New MediaItemViewModel(CType(e.ParamObject, MediaItem), False)
                ' Fills the new view model from the library's database and station before it
                ' appears in the list.
                DbCoreShared.SetMediaItemViewModelFromDatabase(newItemVM, MediaLibraryControl.ViewModel.MyriadDatabaseBasic, MediaLibraryControl.ViewModel.StationId)
                ' Linear scan for the first item with a larger MediaId. For example, with ids 3, 7
                ' and 9 a new id 8 goes in at index 2, ahead of 9. The order stays ascending only
                ' if the list was already sorted by id.
                For i = 0 To items.Count - 1
                    If items(i).MediaId > newItemVM.MediaId Then
                        index = i
                        Exit For
                    End If
                Next
                items.Insert(index, newItemVM)
            ' A restored item is inserted exactly as an added one is.
            Case MyriadMedia.MyriadMediaEventArgsBase.ActionFlags.ItemRestored
                Dim items = MediaLibraryControl.ViewModel.FilteredDisplayItems
                Dim index = items.Count
                Dim newItemVM = New MediaItemViewModel(CType(e.ParamObject, MediaItem), False)
                DbCoreShared.SetMediaItemViewModelFromDatabase(newItemVM, MediaLibraryControl.ViewModel.MyriadDatabaseBasic, MediaLibraryControl.ViewModel.StationId)
                For i = 0 To items.Count - 1
                    If items(i).MediaId > newItemVM.MediaId Then
                        index = i
                        Exit For
                    End If
                Next
                items.Insert(index, newItemVM)
            Case MyriadMedia.MyriadMediaEventArgsBase.ActionFlags.ItemDeleted
                ' Scans from the end, removes the first match it finds and returns, so at most one
                ' row is removed per event.
                For i = MediaLibraryControl.ViewModel.FilteredDisplayItems.Count - 1 To 0 Step -1
                    If MediaLibraryControl.ViewModel.FilteredDisplayItems(i).MediaId = e.MediaId Then
                        MediaLibraryControl.ViewModel.FilteredDisplayItems.RemoveAt(i)
                        Return
                    End If
                Next
        End Select
    End Sub
#End Region

#Region "MoveMediaCommand"

    ''' <summary>
    ''' Enabled whenever rows are selected; edit permission is checked only when the command runs.
    ''' </summary>
    Public ReadOnly Property MoveMediaCommand() As New DelegateCommand(AddressOf MoveMedia, AddressOf CanMoveMedia)
    Private Function CanMoveMedia() As Boolean
        Return MediaLibraryControl IsNot Nothing AndAlso MediaLibraryControl.HasSelectedItems
    End Function

#End Region

#Region "CopyMediaCommand"

    ''' <summary>
    ''' Enabled whenever rows are selected; CopyMedia makes no edit-permission check.
    ''' </summary>
    Public ReadOnly Property CopyMediaCommand() As New DelegateCommand(AddressOf CopyMedia, AddressOf CanCopyMedia)
    Private Function CanCopyMedia() As Boolean
        Return MediaLibraryControl IsNot Nothing AndAlso MediaLibraryControl.HasSelectedItems
    End Function

#End Region

#Region "ExportTransportFilesCommand"

    ''' <summary>
    ''' Wrapped in a Sub lambda like the media file export, so the returned Task is discarded.
    ''' </summary>
    Public ReadOnly Property ExportTransportFilesCommand() As New DelegateCommand(Sub() ExportTransportFiles(), AddressOf CanExportTransportFiles)
    Private Function CanExportTransportFiles() As Boolean
        Return MediaLibraryControl IsNot Nothing AndAlso MediaLibraryControl.HasSelectedItems
    End Function
#End Region

#Region "RefreshDisplayCommand"

    ''' <summary>
    ''' Always enabled; while busy, it is the disabled ribbon that blocks the button.
    ''' </summary>
    Public ReadOnly Property RefreshDisplayCommand() As New DelegateCommand(AddressOf RefreshDisplay, AddressOf CanRefreshDisplay)
    Private Function CanRefreshDisplay() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' In advanced search mode the search runs without a CanExecute check; otherwise it runs only
    ''' when the search command allows it.
    ''' </summary>
    Private Sub RefreshDisplay()
        If MediaLibraryControl.ViewModel.SearchMediaParams.AdvancedMode Then
            MediaLibraryControl.ViewModel.SearchMediaCommand.Execute()
        Else
            If MediaLibraryControl.ViewModel.SearchMediaCommand.CanExecute Then
                MediaLibraryControl.ViewModel.SearchMediaCommand.Execute()
            End If
        End If
    End Sub
#End Region

#Region "ExportToCSVCommand"

    ''' <summary>
    ''' ExportToCSVAsync is an Async Sub, so it fits DelegateCommand's Action directly.
    ''' </summary>
    Public ReadOnly Property ExportToCSVCommand() As New DelegateCommand(AddressOf ExportToCSVAsync, AddressOf CanExportToCSV)
    Private Function CanExportToCSV() As Boolean
        Return MediaLibraryControl IsNot Nothing AndAlso MediaLibraryControl.HasSelectedItems
    End Function

    ''' <summary>
    ''' Returns the items the current user may not edit, asking DbCoreShared.CanEditMediaItem once
    ''' per item; an empty list means all of them can be edited. Callers then remove these same
    ''' instances from their local list or from the grid selection.
    ''' </summary>
    Private Function GetCannotEditItems(selectedItems As List(Of MediaItemViewModel)) As List(Of MediaItemViewModel)
        Dim cannotEditItems = New List(Of MediaItemViewModel)()
        For Each item As MediaItemViewModel In selectedItems
            If Not DbCoreShared.CanEditMediaItem(item.MediaId, My.Application.CurrentUser, True) Then cannotEditItems.Add(item)
        Next
        Return cannotEditItems
    End Function
#End Region

#Region "IsBusy and gui enable/disable"
    ''' <summary>
    ''' Busy flag for long operations. A change pushes the value to the library view model, disables
    ''' the ribbon while busy, raises PropertyChanged and re-evaluates every DelegateCommand's
    ''' CanExecute.
    ''' </summary>
    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            ' Setting the current value again does nothing, so Finally blocks can set False
            ' without raising extra notifications.
            If Not _IsBusy.Equals(value) Then
                _IsBusy = value
                MediaLibraryControl.ViewModel.IsBusy = value
                RibbonControl.IsEnabled = Not _IsBusy
                NotifyPropertyChanged("IsBusy")
                HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
            End If
        End Set
    End Property

    Private _IsBusy As Boolean
#End Region

#Region "MassChangeCommand"

    ''' <summary>
    ''' Enabled whenever rows are selected; the edit-permission filter runs inside
    ''' ExecuteMassChange.
    ''' </summary>
    Public ReadOnly Property MassChangeCommand() As New DelegateCommand(AddressOf ExecuteMassChange, AddressOf CanExecuteMassChange)
    Private Function CanExecuteMassChange() As Boolean
        Return MediaLibraryControl IsNot Nothing AndAlso MediaLibraryControl.HasSelectedItems
    End Function
#End Region '#Region "MassChangeCommand"

#Region "MassDeleteCommand"
    ''' <summary>
    ''' Enabled whenever rows are selected; permission filtering and the confirmations happen inside
    ''' ExecuteMassDelete.
    ''' </summary>
    Public ReadOnly Property MassDeleteCommand() As New DelegateCommand(AddressOf ExecuteMassDelete, AddressOf CanExecuteMassDelete)
    Private Function CanExecuteMassDelete() As Boolean
        Return MediaLibraryControl IsNot Nothing AndAlso MediaLibraryControl.HasSelectedItems
    End Function
#End Region '#Region "MassDeleteCommand"

#Region "ImportFromAutoTrackCommand"
    ''' <summary>
    ''' Enabled whenever rows are selected; permission filtering happens inside
    ''' ExecuteImportFromAutoTrack.
    ''' </summary>
    Public ReadOnly Property ImportFromAutoTrackCommand() As New DelegateCommand(AddressOf ExecuteImportFromAutoTrack, AddressOf CanExecuteImportFromAutoTrack)
    Private Function CanExecuteImportFromAutoTrack() As Boolean
        Return MediaLibraryControl IsNot Nothing AndAlso MediaLibraryControl.HasSelectedItems
    End Function
#End Region '#Region "ImportFromAutoTrackCommand"

#End Region 'Ribbon Button Methods


    ''' <summary>
    ''' Every command's CanExecute depends on the selection, so each selection change re-raises all
    ''' of them.
    ''' </summary>
    Private Sub MediaLibraryControl_SelectionChanged(sender As Object, e As DataGridSelectionChangedEventArgs) Handles MediaLibraryControl.SelectionChanged
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
    End Sub

    ''' <summary>
    ''' A double-click on a row opens the item's info through the library control's own command.
    ''' </summary>
    Private Sub MediaLibraryControl_MediaItemLeftDoubleClicked(sender As Object, e As MediaLibraryView.MediaItemLeftDoubleClickedArgs) Handles MediaLibraryControl.MediaItemLeftDoubleClicked
        MediaLibraryControl.DisplayItemInfoCommand.Execute()
    End Sub

    ''' <summary>
    ''' Flat row shape for the CSV export. CsvHelper writes one column per public property and takes
    ''' the header from the property names. Missing values become empty strings, and flags become
    ''' YES or an empty string.
    ''' </summary>
    Private Class ExportMediaItem
        Public Sub New()
        End Sub

        Public Sub New(item As MediaItemViewModel)
            With item
                ' Null texts become empty strings so the CSV gets blank cells.
                ItemType = If(.ItemTypeInfo.ItemTypeDescription, "")
                MediaId = .MediaId
                Title = If(.ItemTitle, "")
                Artists = If(.MediaItem.ArtistNames, "")
                Description = If(.ItemDescription, "")
                Category = If(.CategoryAttribute?.Description, "")
                Intro = .IntroEnd
                Extro = .Extro
                HasHook = If(.HasHook, "YES", "")
                HasLoops = If(.MediaItem.HasLoops, "YES", "")
                ' Lifts the year into a nullable. When it is Nothing, If falls back to an empty
                ' string; otherwise the year is converted to text.
                Dim releaseYear? As Short = .MediaItem?.FirstReleaseYear
                FirstReleaseYear = If(releaseYear, "")
                Ending = .Ending.ToString
                ' Dates are converted to text by implicit conversion, which uses the current
                ' culture's date format.
                Dim createdDateTime? As Date = .MediaItem.CreatedDateTime
                AddedDate = If(createdDateTime, "")
                ' LastModifiedDateTime is already nullable, so HasValue chooses between the date
                ' and an empty string.
                LastModifiedDate = If(.MediaItem.LastModifiedDateTime.HasValue, .MediaItem.LastModifiedDateTime, "")
                Dim startDateTime? As Date = .MediaItem?.StartDateTime
                StartDate = If(startDateTime, "")
                Dim endDateTime? As Date = .MediaItem?.EndDateTime
                EndDate = If(endDateTime, "")
                Dim deleteDateTime? As Date = .MediaItem?.DeleteDateTime
                DeleteDate = If(deleteDateTime, "")
            End With
        End Sub

        Public Property ItemType As String
        Public Property MediaId As Integer
        Public Property Title As String
        Public Property Artists As String
        Public Property Description As String
        Public Property Category As String
        Public Property Intro As TimeSpan
        Public Property Extro As TimeSpan
        Public Property HasHook As String
        Public Property HasLoops As String
        Public Property FirstReleaseYear As String
        Public Property Ending As String
        Public Property AddedDate As String
        Public Property LastModifiedDate As String
        Public Property StartDate As String
        Public Property EndDate As String
        Public Property DeleteDate As String
    End Class

    ''' <summary>
    ''' Moves the selected items to free ids from an id the user picks. It filters out items the
    ''' user cannot edit, checks that the range fits under MaxMediaId and warns about ids already in
    ''' use. It then moves each item to the next available id, reports progress and sends telemetry.
    ''' </summary>
    Private Async Function MoveMedia() As Task
        EnterMethod2(DebugMode.Normal, "")
        Dim selectedContent = New List(Of MediaItemViewModel)
        For Each item In MediaLibraryControl.SearchResultsGrid.SelectedItems
            selectedContent.Add(item)
        Next
        ' If the user declines to go on without the items they cannot edit, they may have those
        ' rows deselected, and the move is abandoned.
        Dim cannotEditItems = GetCannotEditItems(selectedContent)
        If cannotEditItems IsNot Nothing AndAlso cannotEditItems.Count > 0 Then
            If MessageBox.Show($"There are {cannotEditItems.Count} items that you do not have permission to edit/delete - these will NOT be deleted, do you want to continue?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                If MessageBox.Show("Do you want the items that you don't have permission to edit to be de-selected?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    cannotEditItems.ForEach(Sub(i) MediaLibraryControl.SearchResultsGrid.SelectedItems.Remove(i))
                End If
                ' This early return happens before the Try, so its exit is logged here rather than
                ' in Finally.
                ExitMethod2(DebugMode.Normal, "user cancelled due to not having edit permissions to some items")
                Return
            Else
                ' Going on removes the items the user cannot edit from the local list only; the
                ' grid selection is left as it is.
                cannotEditItems.ForEach(Sub(i) selectedContent.Remove(i))
            End If
        End If

        Dim progressBarWindow As ProgressBarWindow = Nothing
        Dim progress As ProgressClass = Nothing

        Try
            ' A result of zero or less means no target id was chosen.
            Dim moveToMediaId = DbCoreShared.BrowseForMediaId(MediaLibraryControl.MyriadDatabase, MediaLibraryControl.StationId, MediaLibraryControl.CurrentUser, Me, 0, MediaItem.ContentTypesEnum.MusicTrak)
            If moveToMediaId <= 0 Then Return


            ' Range check. For example, a start of 995 with 10 items needs ids up to 995 + 10 - 1
            ' = 1004, which is refused when MaxMediaId is 1000.
            If moveToMediaId + selectedContent.Count - 1 > MediaLibraryControl.MyriadDatabase.MaxMediaId Then
                MessageBox.Show("The " & selectedContent.Count & " selected Media Items cannot be moved to the MediaWall starting at " & moveToMediaId.ToInvariantString & " as the maximum Media Id is " & MediaLibraryControl.MyriadDatabase.MaxMediaId.ToInvariantString & ".", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If

            ' Any id already in use in the target range means the items cannot land contiguously,
            ' so the user must agree to skip over occupied ids.
            Dim usedIds = MediaLibraryControl.MyriadDatabase.Media.ReadIdsInUse(moveToMediaId, moveToMediaId + selectedContent.Count - 1, False, False)
            If usedIds IsNot Nothing AndAlso usedIds.Count > 0 Then
                If MessageBox.Show("There are not " & selectedContent.Count & " empty Media Items in a continuous sequence starting at " & moveToMediaId & "." & Environment.NewLine & Environment.NewLine & "Do you want to move the selected Media Items anyway and skip over existing Media Items ?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.No Then Return
            End If

            IsBusy = True
            progress = New ProgressClass
            progressBarWindow = New ProgressBarWindow With {.Owner = Me, .Progress = progress}
            progress.SetStarted()
            progress.CurrentActionCaption = "Moving Media Items..."
            progressBarWindow.Show()

            Dim lastIndex = selectedContent.Count - 1
            Dim newMediaId As Integer
            Dim movedItemCount As Integer
            For index = 0 To lastIndex
                Dim mediaItemViewModel = selectedContent.Item(index)
                ' moveToMediaId is set to each new id at the end of the pass, so the next lookup
                ' starts from the id just used instead of the original start.
                newMediaId = MediaLibraryControl.MyriadDatabase.Media.ReadFirstAvailableId(moveToMediaId, False)
                progress.CurrentActionCaption = String.Format("Moving Media Item {0} to {1}...", mediaItemViewModel.MediaId, newMediaId)
                ' Passes Nothing for progress; the overall bar is updated once per item below.
                Dim moveSuccess = Await MediaLibraryControl.MyriadDatabase.Media.MoveItemAsync(mediaItemViewModel.MediaId, newMediaId, Nothing, False)
                progress.CurrentActionProgress = CDbl(index + 1) / selectedContent.Count * 100

                ' Asked after any failed move, the last item included. Answering No returns at
                ' once through Finally, so no telemetry is sent.
                If Not moveSuccess AndAlso MessageBox.Show("Do you want to continue moving the remaining Media Items ?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then Return
                movedItemCount += If(moveSuccess, 1, 0)
                moveToMediaId = newMediaId
            Next

            Dim watcherCallerType = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)
            Dim eventProps As New Dictionary(Of String, String) From {{"callerType", watcherCallerType.ToString}}
            eventProps.Add("movedItemCount", movedItemCount)
            MetricsWatcher.TrackEvent("MoveMediaItems", eventProps, Nothing)

        Catch ex As Exception
            AppendException2(ex)
        Finally
            If progress IsNot Nothing Then progress.SetFinished()
            If progressBarWindow IsNot Nothing Then progressBarWindow.Close()
            IsBusy = False
            ExitMethod2(DebugMode.Normal, "")
        End Try

    End Function

    ''' <summary>
    ''' Follows the same flow as MoveMedia but makes copies. It makes no edit-permission check, and
    ''' it passes the shared ProgressClass to the copy so the database can report progress within an
    ''' item.
    ''' </summary>
    Private Async Function CopyMedia() As Task
        EnterMethod2(DebugMode.Normal, "")
        Dim progressBarWindow As ProgressBarWindow = Nothing
        Dim progress As ProgressClass = Nothing

        Try
            Dim mediaId = DbCoreShared.BrowseForMediaId(MediaLibraryControl.MyriadDatabase, MediaLibraryControl.StationId, MediaLibraryControl.CurrentUser, Me, 0, MediaItem.ContentTypesEnum.MusicTrak)
            If mediaId <= 0 Then Return

            ' A snapshot array of the selection, sized from the selected count.
            Dim selectedContent(MediaLibraryControl.SearchResultsGrid.SelectedItems.Count - 1) As MediaItemViewModel
            MediaLibraryControl.SearchResultsGrid.SelectedItems.CopyTo(selectedContent, 0)

            If mediaId + selectedContent.Count - 1 > MediaLibraryControl.MyriadDatabase.MaxMediaId Then
                MessageBox.Show("The " & selectedContent.Count & " selected Media Items cannot be copied to the MediaWall starting at " & mediaId.ToInvariantString & " as the maximum Media Id is " & MediaLibraryControl.MyriadDatabase.MaxMediaId.ToInvariantString & ".", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If

            Dim usedIds = MediaLibraryControl.MyriadDatabase.Media.ReadIdsInUse(mediaId, mediaId + selectedContent.Count - 1, False, False)
            If usedIds IsNot Nothing AndAlso usedIds.Count > 0 Then
                If MessageBox.Show("There are not " & selectedContent.Count & " empty Media Items in a continuous sequence starting at " & mediaId & "." & Environment.NewLine & Environment.NewLine & "Do you want to copy the selected Media Items anyway and skip over existing Media Items ?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.No Then Return
            End If

            IsBusy = True
            progress = New ProgressClass
            progressBarWindow = New ProgressBarWindow With {.Owner = Me, .Progress = progress}
            progress.SetStarted()
            progress.CurrentActionCaption = "Copying Media Items..."
            progressBarWindow.Show()

            Dim lastIndex = selectedContent.Count - 1
            Dim copyToMediaId As Integer
            Dim copiedItemCount As Integer
            For index = 0 To lastIndex
                Dim mediaItemViewModel = selectedContent(index)
                ' mediaId moves forward to each id used, so the next lookup starts from the id
                ' just filled.
                copyToMediaId = MediaLibraryControl.MyriadDatabase.Media.ReadFirstAvailableId(mediaId, False)
                progress.CurrentActionCaption = String.Format("Copying Media Item {0} to {1}...", mediaItemViewModel.MediaId, copyToMediaId)
                Dim copySuccess = Await MediaLibraryControl.MyriadDatabase.Media.CopyItemAsync(mediaItemViewModel.MediaId, copyToMediaId, progress, False)
                ' Shows the share of items finished before this one: the second of 4 items (index
                ' 1) gives 1 / 4 * 100 = 25.
                progress.CurrentActionProgress = CDbl(index) / selectedContent.Count * 100

                If Not copySuccess AndAlso MessageBox.Show("Do you want to continue copying the remaining Media Items ?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then Return
                copiedItemCount += If(copySuccess, 1, 0)
                mediaId = copyToMediaId
            Next

            Dim watcherCallerType = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)
            Dim eventProps As New Dictionary(Of String, String) From {{"callerType", watcherCallerType.ToString}}
            eventProps.Add("copiedItemCount", copiedItemCount)
            MetricsWatcher.TrackEvent("CopyMediaItems", eventProps, Nothing)

        Catch ex As Exception
            AppendException2(ex)
        Finally
            If progress IsNot Nothing Then progress.SetFinished()
            If progressBarWindow IsNot Nothing Then progressBarWindow.Close()
            IsBusy = False
            ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

    ''' <summary>
    ''' Exports every selected item, of any content type, to a .zip transport file named by its
    ''' export title, each on a background task. It uses the same progress display, continue prompt,
    ''' telemetry and Explorer offer as the media file export.
    ''' </summary>
    Private Async Function ExportTransportFiles() As Task
        EnterMethod2(DebugMode.Normal, "")
        Dim progressBarWindow As ProgressBarWindow = Nothing
        Try
            If MediaLibraryControl?.ViewModel?.MyriadMedia Is Nothing Then Return
            If Not CanExportTransportFiles() Then Return

            Dim exportDirectory = BrowseForFolder.ShowDialog(Me, "Select the directory to export Transport Files to", "")
            If String.IsNullOrWhiteSpace(exportDirectory) Then Return

            IsBusy = True
            Dim progress As New ProgressClass
            progressBarWindow = New ProgressBarWindow With {.Owner = Me, .Progress = progress}

            Dim exportTransportFileParams As New MyriadMedia.ExportTransportFileParams
            progress.SetStarted()
            progress.CurrentActionCaption = "Creating Transport files..."
            progressBarWindow.Show()
            ' A snapshot of the selection, so later selection changes do not affect the loop.
            Dim selectedContent = New MediaItemViewModel(MediaLibraryControl.SearchResultsGrid.SelectedItems.Count - 1) {}
            MediaLibraryControl.SearchResultsGrid.SelectedItems.CopyTo(selectedContent, 0)
            Dim lastIndex = selectedContent.Count - 1
            Dim exportedCount As Integer
            For index = 0 To lastIndex
                Dim mediaItem = selectedContent(index).MediaItem
                progress.CurrentActionCaption = String.Format("Exporting item {0} of {1} (Media item {2}) to a transport file...", index + 1, selectedContent.Count, mediaItem.MediaId.ToString())
                ' Always uses a .zip extension; the name comes from the same export title used for
                ' media files.
                Dim exportFilename = System.IO.Path.Combine(exportDirectory, _MyriadDatabase.DatabaseSettings.Media.GetExportFiletitle(mediaItem, "") & ".zip")
                ' Runs on a thread-pool thread and resumes on the UI thread to update progress.
                Dim exportSuccess = Await Task.Run(Function() _MyriadDatabase.Media.ExportTransportFile(mediaItem.MediaId, exportFilename, exportTransportFileParams, False))

                progress.CurrentActionProgress = CDbl(index + 1) / selectedContent.Count * 100

                exportedCount += If(exportSuccess, 1, 0)
                If Not exportSuccess AndAlso index < selectedContent.Count - 1 Then
                    Dim remainingItemCount = selectedContent.Count - index - 1
                    Dim userMessage As String
                    If remainingItemCount = 1 Then
                        userMessage = "Do you want to continue creating the remaining 1 Transport file ?"
                    Else
                        userMessage = String.Format("Do you want to continue creating the remaining {0} Transport files ?", remainingItemCount)
                    End If
                    If MessageBox.Show(userMessage, GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then Exit For
                End If
            Next
            progress.SetFinished()

            Dim watcherCallerType = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)
            Dim eventProps = New Dictionary(Of String, String) From {{"callerType", watcherCallerType.ToString}}
            eventProps.Add("createdCount", exportedCount)
            MetricsWatcher.TrackEvent("ExportTransportFiles", eventProps, Nothing)

            If MessageBox.Show($"{exportedCount} Transport files were created in {exportDirectory}." & Environment.NewLine & Environment.NewLine & "Do you want to open this folder in Explorer ?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                Try
                    Using foldernameExplorer As New Process
                        foldernameExplorer.StartInfo.FileName = "explorer.exe"
                        foldernameExplorer.StartInfo.Arguments = $"/root,""{exportDirectory}"""
                        foldernameExplorer.Start()
                    End Using
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
            AppendException2(ex)
        Finally
            If progressBarWindow IsNot Nothing Then progressBarWindow.Close()
            IsBusy = False
            ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

    ''' <summary>
    ''' Asks for a target file, builds the whole CSV in memory from the selected rows and writes it
    ''' only if every row succeeded. Otherwise it lists up to five errors and creates no file. Being
    ''' an Async Sub, it catches its exceptions here and reports them through ReportError.
    ''' </summary>
    Public Async Sub ExportToCSVAsync()
        Dim saveFileTitle As String
        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog
        Dim lastSaveFileLocationIndex = 1
        Dim lastSaveFileLocation = ""

        With saveFileDialog
            .Filter = "CSV File (*.csv)|*.csv"
            ' IIf maps -1 to 1, the first filter; any other index is used as it is.
            .FilterIndex = CType(IIf(lastSaveFileLocationIndex = -1, 1, lastSaveFileLocationIndex), Integer)

            If lastSaveFileLocation > "" Then
                If CheckDirectoryIsValid(lastSaveFileLocation, True) = CheckDirectoryResultsEnum.Valid Then .InitialDirectory = lastSaveFileLocation
            End If

            .Title = "Which file do you want to export the results to?"
            .OverwritePrompt = True
            .FileName = "*.csv"
            .DefaultExt = "csv"
            Try
                ' A False result from the dialog means it was cancelled; an exception while
                ' showing it is reported and ends the export.
                If Not saveFileDialog.ShowDialog(Me) Then Return
                saveFileTitle = .FileName
            Catch ex As Exception
                ReportError("displaying the 'Save as' dialog window to determine the location to Export the CSV file to ", ex, False)
                Return
            End Try
        End With

        Dim viewModel = MediaLibraryControl.ViewModel
        Dim erroredWhileWriting As New List(Of String)

        ' Sets the view model flag directly as well as through IsBusy, whose setter also sets it
        ' but only when the value changes.
        viewModel.IsBusy = True
        IsBusy = True
        Try
            ' Writes into a StringWriter so nothing reaches the disk until every row has been
            ' written without error.
            Using writer = New System.IO.StringWriter()
                Using csvWriter = New CsvHelper.CsvWriter(writer)
                    csvWriter.Configuration.HasHeaderRecord = True
                    ' The header comes from ExportMediaItem's properties, and NextRecordAsync ends
                    ' the header row.
                    csvWriter.WriteHeader(GetType(ExportMediaItem))
                    Await csvWriter.NextRecordAsync()
                    For Each mediaBasicItemVm As MediaItemViewModel In MediaLibraryControl.SearchResultsGrid.SelectedItems
                        ' Errors for a single row are collected instead of thrown, so every
                        ' failing row is reported and the remaining rows are still tried.
                        Try
                            csvWriter.WriteRecord(New ExportMediaItem(mediaBasicItemVm))
                            Await csvWriter.NextRecordAsync()
                        Catch ex As Exception
                            erroredWhileWriting.Add($"Media Item {mediaBasicItemVm.MediaId} : {ex.Message}")
                        End Try
                    Next
                End Using
                ' The file is created only when no row failed.
                If erroredWhileWriting.Count = 0 Then
                    ' - write the file
                    IO.File.WriteAllText(saveFileTitle, writer.ToString())
                Else
                    ' Lists at most five errors. With 8 failures, the message says 8 items could
                    ' not be written and shows the first 5.
                    Dim maxLines = If(erroredWhileWriting.Count > 5, 5, erroredWhileWriting.Count)
                    Dim userMessage = $"There was an problem exporting Media Items to the file '{saveFileTitle}'.  {erroredWhileWriting.Count} items could not be written, {If(maxLines = erroredWhileWriting.Count, "the", $"the first {maxLines}")} errors are shown below:{Environment.NewLine}{Environment.NewLine}"
                    For i = 0 To maxLines - 1
                        userMessage &= $"• {erroredWhileWriting(i)}{Environment.NewLine}"
                    Next
                    userMessage &= $"{Environment.NewLine}{Environment.NewLine}The file was not created."

                    MessageBox.Show(Me, userMessage, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                End If
            End Using
        Catch ex As Exception
            ' Covers failures outside the per-row writes, such as writing the file; Finally still
            ' clears both busy flags.
            ReportError($"exporting Media Items to the file '{saveFileTitle}'", ex, False)
            Return
        Finally
            viewModel.IsBusy = False
            IsBusy = False
        End Try
        viewModel = Nothing

        MessageBox.Show($"Your CSV file has been written to {saveFileTitle}", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

#Region "ExecuteMassChange"
    Private Async Sub ExecuteMassChange() 'never to be called.DoNotCall!  it's an async void as it uses an async method in it!  For more info see: https://docs.microsoft.com/en-us/archive/msdn-magazine/2013/november/async-await-best-practices-in-asynchronous-programming
        ' Copies the selection into a list so items the user cannot edit can be removed without
        ' changing the grid.
        Dim selectedContent As New List(Of MediaItemViewModel)
        For Each item In MediaLibraryControl.SearchResultsGrid.SelectedItems
            selectedContent.Add(item)
        Next
        Dim cannotEditItems = GetCannotEditItems(selectedContent)
        If cannotEditItems IsNot Nothing AndAlso cannotEditItems.Count > 0 Then
            If MessageBox.Show($"There are {cannotEditItems.Count} items that you do not have permission to edit/delete - these will NOT be changed, do you want to continue?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                If MessageBox.Show("Do you want the items that you don't have permission to edit to be de-selected?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    cannotEditItems.ForEach(Sub(i) MediaLibraryControl.SearchResultsGrid.SelectedItems.Remove(i))
                End If
                Return
            Else
                cannotEditItems.ForEach(Sub(i) selectedContent.Remove(i))
            End If
        End If

        ' The filter may have removed every item, so an empty list stops here before the window
        ' opens.
        If selectedContent Is Nothing OrElse selectedContent.Count = 0 Then
            MessageBox.Show("You must select at least one item before you can use the Mass Change.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        Dim massChanger = New MediaMassChangerWindow(selectedContent, MediaLibraryControl.MyriadDatabase)
        massChanger.Owner = Me
        ' InitialiseAsync finishes before ShowDialog, so the modal window is shown already
        ' initialised.
        Await massChanger.InitialiseAsync
        massChanger.ShowDialog()
    End Sub

#End Region '#Region "ExecuteMassChange"

#Region "ExecuteMassDelete"
    ''' <summary>
    ''' Removes items the user cannot edit or abandons the delete, then asks for four confirmations.
    ''' It sends telemetry with the count, then deletes each item in turn through the basic database
    ''' interface while a progress window shows which item is being removed.
    ''' </summary>
    Private Async Sub ExecuteMassDelete()
        EnterMethod2(DebugMode.Normal, "")
        Dim progressWindow As ProgressBarWindow = Nothing
        Try
            Dim selectedContent As New List(Of MediaItemViewModel)
            For Each item In MediaLibraryControl.SearchResultsGrid.SelectedItems
                selectedContent.Add(item)
            Next
            Dim cannotEditItems = GetCannotEditItems(selectedContent)
            If cannotEditItems IsNot Nothing AndAlso cannotEditItems.Count > 0 Then
                If MessageBox.Show($"There are {cannotEditItems.Count} items that you do not have permission to edit/delete - these will NOT be deleted, do you want to continue?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                    If MessageBox.Show("Do you want the items that you don't have permission to edit to be de-selected?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        cannotEditItems.ForEach(Sub(i) MediaLibraryControl.SearchResultsGrid.SelectedItems.Remove(i))
                    End If
                    Return
                Else
                    cannotEditItems.ForEach(Sub(i) selectedContent.Remove(i))
                End If
            End If

            ' After the permission filter the list can be empty, which stops here before any
            ' confirmation.
            If selectedContent Is Nothing OrElse selectedContent.Count = 0 Then
                MessageBox.Show("You must select at least one Media Item that you have permission to edit/delete before you can use the Mass Delete feature.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If

            Dim nl = Environment.NewLine
            Dim ct = selectedContent.Count
            Dim mi = "Media Item" & If(ct = 1, "", "s")

            Dim title = GetApplicationTitle()
            Dim prompt1 = $"Are you sure you want to delete the {ct} selected {mi} ?{nl}{nl}This will permanently remove all the media and associated information.{nl}{nl}IT CANNOT BE UNDONE."
            Dim prompt2 = $"Are you REALLY sure you want to delete the {ct} selected {mi} ?{nl}{nl}This will permanently remove all the media and associated information.{nl}{nl}{nl}{nl}{nl}{nl}IT CANNOT BE UNDONE."
            Dim prompt3 = $"No honestly, are you absolutely positive that you want to delete the {ct} selected {mi} ?{nl}{nl}This will permanently remove all the media and associated information.{nl}{nl}IT CANNOT BE UNDONE."
            Dim prompt4 = $"OK, last chance. Don't go running to your engineer or GaldeLio if you get this wrong, they can't fix it!{nl}{nl}Are you absolutely positive that you want to delete the {ct} selected {mi} ?{nl}{nl}This will permanently remove all the media and associated information.{nl}{nl}{nl}{nl}{nl}{nl}IT CANNOT BE UNDONE."

            ' Every prompt defaults to No or Cancel, so pressing Enter at any of the four stops
            ' the delete.
            If MessageBox.Show(Me, prompt1, title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Return
            If MessageBox.Show(Me, prompt2, title, MessageBoxButton.OKCancel, MessageBoxImage.Question, MessageBoxResult.Cancel) = MessageBoxResult.Cancel Then Return
            If MessageBox.Show(Me, prompt3, title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Return
            If MessageBox.Show(Me, prompt4, title, MessageBoxButton.OKCancel, MessageBoxImage.Question, MessageBoxResult.Cancel) = MessageBoxResult.Cancel Then Return

            IsBusy = True
            ' The Integer count is converted to String implicitly to fit the dictionary.
            Dim eventProps = New Dictionary(Of String, String) From {{"itemCount", ct}}
            MetricsWatcher.TrackEvent("massDelete", eventProps, Nothing)

            ' Here the ProgressClass is built with a caption and passed to the window's
            ' constructor, and the window is reached through its Progress property.
            progressWindow = New ProgressBarWindow(New ProgressClass("Mass Delete")) With {.Owner = Me}
            progressWindow.Progress.SetStarted()
            Dim successfulDeletes = New List(Of MediaItemViewModel)
            For index = 0 To ct - 1
                Dim item = selectedContent(index)
                progressWindow.Progress.CurrentActionCaption = String.Format("Deleting Media Item {0}", item.MediaId.ToString)
                ' Passes the window's progress object so the delete can report into it.
                Dim result = Await MediaLibraryControl.MyriadDatabaseBasic.MediaBasic.DeleteItemAsync(item.MediaId, progressWindow.Progress, Nothing)
                If result Then
                    ' The bar moves only on a successful delete. For example, with 4 items where
                    ' the second fails, it stays at 25 until the third reaches 75.
                    progressWindow.Progress.CurrentActionProgress = (CDbl(index) + 1) / ct * 100
                    successfulDeletes.Add(item)
                End If
            Next
        Catch ex As Exception
            ReportError("mass deleting the selected Media Items", ex, False)
        Finally
            If progressWindow IsNot Nothing Then
                progressWindow.Progress.SetFinished()
                progressWindow.Close()
            End If
            IsBusy = False
            ExitMethod2(DebugMode.Normal, "")
        End Try
    End Sub

#End Region '#Region "ExecuteMassDelete"

#Region "ExecuteImportFromAutoTrack"

    ''' <summary>
    ''' Removes items the user cannot edit or abandons, requires at least one remaining item, then
    ''' opens the import window modally for the remaining items.
    ''' </summary>
    Private Async Sub ExecuteImportFromAutoTrack() 'never to be called.DoNotCall!  it's an async void as it uses an async method in it!  For more info see: https://docs.microsoft.com/en-us/archive/msdn-magazine/2013/november/async-await-best-practices-in-asynchronous-programming
        Dim selectedContent As New List(Of MediaItemViewModel)
        For Each item In MediaLibraryControl.SearchResultsGrid.SelectedItems
            selectedContent.Add(item)
        Next
        Dim cannotEditItems = GetCannotEditItems(selectedContent)

        If cannotEditItems IsNot Nothing AndAlso cannotEditItems.Count > 0 Then
            If MessageBox.Show($"There are {cannotEditItems.Count} items that you do not have permission to edit - these will NOT be updated, do you want to continue?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                If MessageBox.Show("Do you want the items that you don't have permission to edit to be de-selected?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    cannotEditItems.ForEach(Sub(i) MediaLibraryControl.SearchResultsGrid.SelectedItems.Remove(i))
                End If
                Return
            Else
                cannotEditItems.ForEach(Sub(i) selectedContent.Remove(i))
            End If
        End If

        ' The permission filter may leave nothing, so an empty list stops here.
        If selectedContent Is Nothing OrElse selectedContent.Count = 0 Then
            MessageBox.Show("You must select at least one item before you can use the 'Import From AutoTrack' tool.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        Dim importWindow = New ImportInfoFromPlayout4Window(selectedContent, MediaLibraryControl.MyriadDatabase)
        importWindow.Owner = Me
        ' Initialisation is awaited before ShowDialog so the window opens ready for the remaining
        ' items.
        Await importWindow.InitialiseAsync
        importWindow.ShowDialog()
    End Sub

#End Region '#Region "ExecuteImportFromAutoTrack"

End Class
