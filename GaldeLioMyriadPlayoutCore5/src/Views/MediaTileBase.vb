Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore5
Imports Prism.Commands

''' <summary>
''' A tile showing the library's media items (ViewModel.FilteredDisplayItems) of its station:
''' shows, edits, records and publishes the item selected; files dropped on it are imported from
''' the first free id on from the selected item's.
''' </summary>
Public Class MediaTileBase
    Inherits TileControlBase
    Implements IViewTileDatabase, IViewTileDatabaseBasic, IViewTileEditable, IViewTileSmartInfoSource, IViewTilePreferences

    Private _SelectedItem As MediaItemViewModel

    ''' <summary>
    ''' These events carry the tile's requests to whatever hosts it.
    ''' </summary>
    Public Event EditItem(sender As IViewTileEditable, e As IViewTileEditable.EditItemEventArgs) Implements IViewTileEditable.EditItem
    Public Event RecordItem(sender As IViewTileEditable, e As IViewTileEditable.RecordItemEventArgs) Implements IViewTileEditable.RecordItem
    Public Event ImportFiles(sender As IViewTileEditable, e As IViewTileEditable.ImportFilesEventArgs) Implements IViewTileEditable.ImportFiles
    Public Event PublishItem(sender As IViewTileEditable, e As IViewTileEditable.PublishItemEventArgs) Implements IViewTileEditable.PublishItem
    Public Event DisplaySmartInfo(sender As IViewTileSmartInfoSource, e As IViewTileSmartInfoSource.DisplaySmartInfoItemEventArgs) Implements IViewTileSmartInfoSource.DisplaySmartInfo
    Public Event DisplayItemInfo(sender As IViewTileSmartInfoSource, e As IViewTileSmartInfoSource.DisplayInfoItemEventArgs) Implements IViewTileSmartInfoSource.DisplayItemInfo

    Public Sub New()
        ' AllowDrop lets OnDrop receive dropped files. DataContext = Me binds the XAML to the
        ' tile's own ViewModel, commands and selection.
        AllowDrop = True
        DataContext = Me
    End Sub

    Public ReadOnly Property ViewModel As New MediaLibraryViewModel
    Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback, IViewTileDatabaseBasic.AppCallback
    Public Property TilePreferences As TilePreferencesBase Implements IViewTilePreferences.TilePreferences
    ''' <summary>
    ''' -1 means not locked to a station; SetXml reads it from the layout settings.
    ''' </summary>
    Public Property LockToStationId As Integer = -1 Implements IViewTileStation.LockToStationId
    ''' <summary>
    ''' Each command passes a number to RaiseItemEvent, which picks the event; with no item
    ''' selected, none of them does anything.
    ''' </summary>
    Public ReadOnly Property DisplayItemInfoCommand As New DelegateCommand(Sub() RaiseItemEvent(0))
    Public ReadOnly Property EditItemCommand As New DelegateCommand(Sub() RaiseItemEvent(1))
    Public ReadOnly Property RecordItemCommand As New DelegateCommand(Sub() RaiseItemEvent(2))
    Public ReadOnly Property PublishItemCommand As New DelegateCommand(Sub() RaiseItemEvent(3))

    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Get
            ' TryCast gives Nothing when the view model holds a basic database that isn't a full
            ' MyriadDatabase, and OnDrop then ignores drops.
            Return TryCast(ViewModel.MyriadDatabaseBasic, MyriadDatabase)
        End Get
        Set(value As MyriadDatabase)
            ' Both database setters write the one view model property, so either interface sets
            ' the same database.
            ViewModel.MyriadDatabaseBasic = value
        End Set
    End Property

    Public Property MyriadDatabaseBasic As MyriadDatabaseBase Implements IViewTileDatabaseBasic.MyriadDatabaseBasic
        Get
            Return ViewModel.MyriadDatabaseBasic
        End Get
        Set(value As MyriadDatabaseBase)
            ViewModel.MyriadDatabaseBasic = value
        End Set
    End Property

    Public Property StationId As Integer Implements IViewTileStation.StationId
        Get
            ' The station is kept by the view model, which chooses the items to show.
            Return ViewModel.StationId
        End Get
        Set(value As Integer)
            ViewModel.StationId = value
        End Set
    End Property

    ''' <summary>
    ''' The item selected; selecting one shows it in the Smart Info tiles when the preferences say so.
    ''' </summary>
    Public Property SelectedItem As MediaItemViewModel
        Get
            Return _SelectedItem
        End Get
        Set(value As MediaItemViewModel)
            _SelectedItem = value
            ' When TilePreferences isn't MediaLibraryTilePreferences, ?. gives Nothing, which the
            ' If treats as False, so no Smart Info event is raised.
            If value IsNot Nothing AndAlso TryCast(TilePreferences, MediaLibraryTilePreferences)?.AutoShowSmartInfo Then
                RaiseEvent DisplaySmartInfo(Me, New IViewTileSmartInfoSource.DisplaySmartInfoItemEventArgs With {.Item = value, .StationId = StationId})
            End If
        End Set
    End Property

    Public Sub ResetPreferences() Implements IViewTilePreferences.ResetPreferences
        TilePreferences = New MediaLibraryTilePreferences
    End Sub

    Public Overrides Sub StartTile()
        ' Preferences loaded from the layout are kept; defaults are filled in only when there are
        ' none.
        If TilePreferences Is Nothing Then ResetPreferences()
    End Sub

    ''' <summary>
    ''' The first id of the page of ids shown (the library tile shows its searches instead).
    ''' </summary>
    Public ReadOnly Property StartMediaId As Integer
        Get
            ' Read from the settings on each use, 1 when absent.
            Return ReadXmlValue(Settings, "startMediaId", 1)
        End Get
    End Property

    Public ReadOnly Property PageSize As Integer
        Get
            Return ReadXmlValue(Settings, "pageSize", 50)
        End Get
    End Property

    ''' <summary>
    ''' From the first page, 1 - 50 gives -49, which ShowPage clamps back to 1.
    ''' </summary>
    Public ReadOnly Property PreviousPageCommand As New DelegateCommand(Sub() ShowPage(StartMediaId - PageSize))
    Public ReadOnly Property NextPageCommand As New DelegateCommand(Sub() ShowPage(StartMediaId + PageSize))

    ''' <summary>
    ''' Shows the page of ids from fromMediaId (at least 1) and keeps it in the settings.
    ''' </summary>
    Public Sub ShowPage(fromMediaId As Integer)
        ' Stored first so that StartMediaId below reads the clamped value; e.g. 51 with a page
        ' size of 50 shows ids 51 to 100.
        Settings.SetElementValue("startMediaId", Math.Max(1, fromMediaId))
        ViewModel.ShowRange(StartMediaId, StartMediaId + PageSize - 1)
    End Sub

    Public Overrides Function SetXml(x As XElement, layoutBasePath As String) As Boolean
        MyBase.SetXml(x, layoutBasePath)
        ' Read after the base class has loaded Settings; -1 when the layout has no value.
        LockToStationId = ReadXmlValue(Settings, "lockToStationId", -1)
        Return True
    End Function

    ''' <summary>
    ''' 0: show the item's information, 1: edit it, 2: record into it, 3: publish it.
    ''' </summary>
    Private Sub RaiseItemEvent(action As Integer)
        ' Read once, so the event gets the item selected at the time of the command.
        Dim item = SelectedItem
        If item Is Nothing Then Return
        Select Case action
            Case 0 : RaiseEvent DisplayItemInfo(Me, New IViewTileSmartInfoSource.DisplayInfoItemEventArgs With {.Item = item.MediaItem, .StationId = StationId})
            Case 1 : RaiseEvent EditItem(Me, New MediaGridView.EditMediaItemEventArgs(item, EditMediaTypeEnum.Edit))
            Case 2 : RaiseEvent RecordItem(Me, New MediaGridView.EditMediaItemEventArgs(item, EditMediaTypeEnum.Edit))
            Case 3 : RaiseEvent PublishItem(Me, New IViewTileEditable.PublishItemEventArgs With {.Item = item})
        End Select
    End Sub

    Protected Overrides Sub OnDrop(e As DragEventArgs)
        MyBase.OnDrop(e)
        Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        ' Drops that carry no file list are ignored, as are drops when there is no full database.
        If files Is Nothing OrElse MyriadDatabase Is Nothing Then Return
        ' The free id is searched from the selected item's id, or from 1 when nothing is selected.
        Dim args As New IViewTileEditable.ImportFilesEventArgs With {.StartMediaId = MyriadDatabase.Media.ReadFirstAvailableId(If(SelectedItem?.MediaId, 1), True)}
        ' One import entry per dropped path, in the order the drop lists them.
        args.FilesToImport.AddRange(files.Select(Function(f) New ImportFileDetailsClass With {.Filename = f}))
        RaiseEvent ImportFiles(Me, args)
    End Sub

End Class
