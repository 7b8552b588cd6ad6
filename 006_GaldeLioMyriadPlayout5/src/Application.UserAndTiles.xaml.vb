' Manages the signed-in user, licence revalidation failures, segue editor windows and the cleanup
' of view tiles for the application. Assigning CurrentUser pushes the new user into the database,
' favourites, the shared playout service host and each active station's network, OCP and service
' host objects, and then raises a change notification. A segue edit request from a tile either
' reuses an open SegueEditorWindow for the same station or builds a new one, and switches hardware
' lines assigned to segue-editor status on while that window is loaded. TeardownViewTile undoes
' the wiring a tile received: it removes the tile from ActiveTiles, stops it, logs its user out,
' detaches its event handlers and clears the services assigned to it.
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadAXWrappers5
Imports System.Collections.ObjectModel
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Windows.Media.Animation
Imports System.ServiceModel.Description
Imports System.Text.RegularExpressions
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports System.Threading
Imports GaldeLio.MyriadMediaEngineCore5
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Smx5
Imports GaldeLio.Licensing5.WPF

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback
    Implements System.ComponentModel.INotifyPropertyChanged


    ''' <summary>
    ''' Plain pass-through to the backing field; unlike CurrentUser it raises no change notification
    ''' and pushes the value nowhere else.
    ''' </summary>
    Friend Property DirectoryDatabase As Directory5.DirectoryDatabase
        Get
            Return _DirectoryDatabase
        End Get
        Set(value As Directory5.DirectoryDatabase)
            _DirectoryDatabase = value
        End Set
    End Property
    ''' <summary>
    ''' Feature flags with permissive defaults: every Boolean starts True except LicenseFreeMode,
    ''' and LicenseType starts as Unknown, so an instance nobody has adjusted reports every feature
    ''' as enabled.
    ''' </summary>
    Friend Class AllowedFeaturesClass
        Public Enum LicenseTypeEnum
            Unknown
            Unlicensed
            Lite
            Admin
            Full
        End Enum
        Public Property LicenseType As LicenseTypeEnum = LicenseTypeEnum.Unknown
        Public Property LicenseFreeMode As Boolean = False
        Public Property Security As Boolean = True
        Public Property Database As Boolean = True
        Public Property LogEnabled As Boolean = True
        Public Property OnAirControl As Boolean = True
        Public Property LogPlayout As Boolean = True
        Public Property SegueEditor As Boolean = True
        Public Property ServiceHost As Boolean = True
        Public Property SmartInfo As Boolean = True
        Public Property MaximumNumberQae As Integer = 2
        ''' <summary>
        ''' Indicates maximum number of splits on additional monitors
        ''' </summary>
        Public Property MaximumNumberSplits As Integer = 2
    End Class

    ''' <summary>
    ''' The work runs through Dispatcher.Invoke so the message box and licensing window are created
    ''' on the application's UI thread; Invoke blocks the raising thread until the user has
    ''' answered.
    ''' </summary>
    Private Sub BackgroundReauthenticationFailedHandler(sender As Object, e As Licensing5.WPF.BackgroundReauthenticationFailedEventArgs)
        Dispatcher.Invoke(
            Sub()

                ' The exception message is quoted between blank lines so the user can pass that
                ' exact text on.
                Dim sb As New System.Text.StringBuilder("Your license is no longer valid, please contact your System Administrator or the GaldeLio Licensing team with this information")
                sb.AppendLine()
                sb.AppendLine()
                sb.AppendLine("'" & e.Exception.Message & "'")
                sb.AppendLine()
                sb.AppendLine()
                sb.AppendLine("Would you like to update your License details?")
                Dim Result As MessageBoxResult
                Result = HelperWpf.TopMostMessageBox.Show(sb.ToString, "", MessageBoxButton.YesNo, MessageBoxImage.Question)
                ' ExitInProgress is set before Shutdown so the flag is already true while shutdown
                ' runs.
                If Result = MessageBoxResult.No Then
                    My.Application.ExitInProgress = True
                    Application.Current.Shutdown()
                    Return
                End If
                ' If ShowLicensingWindow returns Nothing, the app keeps running only when the
                ' licence manager reports an evaluation licence; otherwise it shuts down as if the
                ' user had answered No. A non-Nothing window lets it continue.
                Dim LicenseWindow = _LicenseManager.ShowLicensingWindow
                If LicenseWindow Is Nothing Then
                    If Not My.Application._LicenseManager.IsEvaluationLicense Then
                        My.Application.ExitInProgress = True
                        Application.Current.Shutdown()
                        Return
                    End If
                End If
            End Sub)
    End Sub

    Friend Property CurrentUser As MyriadUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            ' Assigning a user equal to the current one does nothing. While the field is Nothing,
            ' propagation runs even when the new value is also Nothing. Each target is updated
            ' only if it exists.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
                _CurrentUser = value
                If MyriadDatabase IsNot Nothing Then
                    MyriadDatabase.CurrentUser = CurrentUser
                End If
                If Favourites IsNot Nothing Then
                    With Favourites
                        .CurrentUser = Me.CurrentUser
                        ' LoadAllSets runs after CurrentUser is assigned, so the sets are loaded
                        ' for the new user and not the previous one.
                        .LoadAllSets()
                    End With
                End If
                If SharedPlayoutServiceHost IsNot Nothing Then
                    SharedPlayoutServiceHost.CurrentUser = CurrentUser
                End If
                For Each station In ActiveStations.Values
                    If station.Network IsNot Nothing Then
                        station.Network.CurrentUser = CurrentUser
                    End If
                    If station.Ocp IsNot Nothing Then
                        station.Ocp.CurrentUser = CurrentUser
                    End If
                    If station.ServiceHost IsNot Nothing Then
                        station.ServiceHost.CurrentUser = CurrentUser
                    End If
                Next
                ' The notification is raised only after every dependent object holds the new user,
                ' so listeners see a consistent state.
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Anyone can read this, but only code in this assembly can set it; the event is raised only
    ''' when the value actually changes.
    ''' </summary>
    Public Property IsLoginProcessActive As Boolean
        Get
            Return _IsLoginProcessActive
        End Get
        Friend Set(value As Boolean)
            If Not _IsLoginProcessActive.Equals(value) Then
                _IsLoginProcessActive = value
                NotifyPropertyChanged("IsLoginProcessActive")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Forwards to PromptForLoginAsync with Nothing as its second argument; the call is not awaited
    ''' here.
    ''' </summary>
    Friend Sub PromptForLogin(reason As LoginReasonEnum, silentMode As Boolean)
        PromptForLoginAsync(reason, Nothing, silentMode)
    End Sub

    Public Property PadMediaListPlayer As MediaListPlayer
        Get
            Return _PadMediaListPlayer
        End Get
        Private Set(value As MediaListPlayer)
            ' Private setter with an equality guard but no change notification, unlike
            ' MediaReportWindowPreferences.
            If _PadMediaListPlayer Is Nothing OrElse Not _PadMediaListPlayer.Equals(value) Then
                _PadMediaListPlayer = value
            End If
        End Set
    End Property

    Public Property MediaReportWindowPreferences As MediaLibraryTilePreferences
        Get
            Return _MediaReportWindowPreferences
        End Get
        Set(value As MediaLibraryTilePreferences)
            ' When the field is Nothing, even assigning Nothing counts as a change and raises the
            ' notification.
            If _MediaReportWindowPreferences Is Nothing OrElse Not _MediaReportWindowPreferences.Equals(value) Then
                _MediaReportWindowPreferences = value
                NotifyPropertyChanged("MediaReportWindowPreferences")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reuses the first open SegueEditorWindow whose view has the same StationId, restoring and
    ''' focusing it; otherwise it builds, positions and shows a new window and drives the
    ''' segue-editor status hardware.
    ''' </summary>
    Friend Sub SegEditItemEventHandler(sender As IViewTileSegEdit, e As IViewTileSegEdit.SegEditLogItemEventArgs)

        'See if there's already a SegueEditor already open and using the same station
        For Each OpenWindow As Object In My.Application.Windows()
            If TypeOf OpenWindow Is SegueEditorWindow Then
                With CType(OpenWindow, SegueEditorWindow)
                    If .SegEditView.StationId = e.StationId Then
                        Try
                            If .IsVisible = False Then
                                .Show()
                            End If
                            If .WindowState = WindowState.Minimized Then
                                .WindowState = WindowState.Normal
                            End If
                            .Focus()
                        Catch ex As Exception
                            'Can happen if window was closed while executing Focus() call
                        End Try
                        ' DisplaySegue sits outside the Try, so the item is still shown even if
                        ' the Show or Focus steps threw.
                        .DisplaySegue(e.Item, e.RelatedItems)
                        Return
                    End If
                End With
            End If
        Next

        'No currently open window using the same station found, so lets make a new one...

        Dim MainWindow As Window = My.Application.MainWindow()
        Try
            ' Prefers the window hosting the requesting tile as owner; if GetWindow throws, the
            ' application's main window assigned just above stays the owner.
            MainWindow = Window.GetWindow(sender)
        Catch ex As Exception
        End Try
        Dim SegueEditorWindow As New SegueEditorWindow
        SegueEditorWindow.Owner = MainWindow
        With SegueEditorWindow
            My.Application.SetupViewTile(.SegEditView, e.Database, e.StationId)
            ' A positive saved Width marks a stored position, and all four values are restored.
            ' With a Width of 0 or less, the window is centred over the requesting tile instead.
            If SegueEditorWindowLastPosition.Width > 0 Then
                .Left = SegueEditorWindowLastPosition.Left
                .Top = SegueEditorWindowLastPosition.Top
                .Width = SegueEditorWindowLastPosition.Width
                .Height = SegueEditorWindowLastPosition.Height
            Else
                HelperWpf.CenterOverElement(SegueEditorWindow, sender)
            End If
            'set all line states to ON
            Dim SegEditorLines = HardwareManager.LineAssignments.Where(Function(l) l.Assignment.AssignmentType = Hardware.HardwareManagerBase.LineAssignmentTypeEnum.SegEditorStatus).Select(Function(l) l).ToList
            If SegEditorLines.Count <> 0 Then
                For Each Line In SegEditorLines
                    HardwareManager.SetHardwareLine(Line.Address, HardwareLineStateEnum.ON, TimeSpan.FromSeconds(1), "SegEditWindowOpened")
                Next
            End If
            Dim SegEditorDisplayLines As New List(Of OtherDeviceBase.StatusDisplayLine)
            For Each device In _HardwareManager.OtherDevices
                ' AndAlso keeps the CType to SegEditorStatus from running on lines of any other
                ' assignment type. Only lines whose display targets Interlinks are collected.
                SegEditorDisplayLines.AddRange(device.StatusDisplayLines.Where(Function(l) l.Assignment.AssignmentType = Hardware.HardwareManagerBase.LineAssignmentTypeEnum.SegEditorStatus AndAlso CType(l.Assignment, Hardware.SegEditorStatus).Display = Hardware.SegEditorStatus.DisplayEnum.Interlinks).Select(Function(l) l))
            Next
            For Each Line In SegEditorDisplayLines
                Line.SetState(HardwareLineStateEnum.ON, TimeSpan.FromSeconds(1), "SegEditWindowOpened")
            Next

            .Show()
            .DisplaySegue(e.Item, e.RelatedItems) 'display segue after show so that textboxes fit the font settings
            ' The lambda captures both lists, so the lines switched off when the window unloads
            ' are exactly the ones switched on for it.
            AddHandler .Unloaded,
                Sub(sender2, e2)
                    'restore all lights to OFF                
                    For Each Line In SegEditorLines
                        HardwareManager.SetHardwareLine(Line.Address, HardwareLineStateEnum.OFF, TimeSpan.FromSeconds(1), "SegEditWindowClosed")
                    Next
                    For Each Line In SegEditorDisplayLines
                        Line.SetState(HardwareLineStateEnum.OFF, TimeSpan.FromSeconds(1), "SegEditWindowColsed")
                    Next
                End Sub
        End With
    End Sub

    'app callback interface
    Public ReadOnly Property EventNotifier As New EventNotifier

    ''' <summary>
    ''' Relays a tile's notification to the shared EventNotifier; TeardownViewTile detaches this
    ''' handler from notification tiles.
    ''' </summary>
    Private Sub SendEventNotificationHandler(sender As IViewTileNotification, notification As EventNotificationStructure)
        EventNotifier.SendNotification(notification)
    End Sub

    Friend Sub TeardownViewTile(viewTile As IViewTile) 'handles removal of ViewTile that IsClosing or has been removed from a Layout (or group) as a result of user interaction
        ' The tile leaves ActiveTiles first. Any exception from StopTile is swallowed so the
        ' remaining cleanup still runs.
        ActiveTiles.Remove(viewTile)
        With viewTile
            Try
                .StopTile(True) 'disposes timer, mediaplayers, etc
            Catch ex As Exception
            End Try
            ' Logout processing runs only for a tile that has a user, and runs before its
            ' CurrentUser is cleared.
            If .CurrentUser IsNot Nothing Then
                .ProcessUserLoggingOut()
                .CurrentUser = Nothing
            End If
            If TypeOf viewTile Is FavouritesSetView Then
                CType(viewTile, FavouritesSetView).ViewModel = Nothing
            End If
            ' Detaching removes the references from the tile's events to these handlers. A
            ' RemoveHandler for a handler that was never added does nothing.
            If TypeOf viewTile Is IViewTileSmartInfoSource Then
                With CType(viewTile, IViewTileSmartInfoSource)
                    RemoveHandler .DisplaySmartInfo, AddressOf DisplaySmartInfoEventHandler
                    RemoveHandler .DisplayItemInfo, AddressOf DisplayItemInfoEventHandler
                End With
            End If
            If TypeOf viewTile Is IViewTileEditable Then
                With CType(viewTile, IViewTileEditable)
                    RemoveHandler .EditItem, AddressOf DesktopAppShared.EditItemEventHandler
                    RemoveHandler .RecordItem, AddressOf DesktopAppShared.RecordItemEventHandler
                    RemoveHandler .ImportFiles, AddressOf DesktopAppShared.ImportFilesEventHandlerAsync
                    RemoveHandler .PublishItem, AddressOf DesktopAppShared.PublishItemEventHandlerAsync
                End With
            End If
            If TypeOf viewTile Is IViewTileSegEdit Then
                With CType(viewTile, IViewTileSegEdit)
                    RemoveHandler .SegEditItem, AddressOf SegEditItemEventHandler
                End With
            End If
            If TypeOf viewTile Is IViewTileNotification Then
                With CType(viewTile, IViewTileNotification)
                    ' Both the unsubscribe and the detach of SendEventNotification depend on
                    ' EventSubscriber being set.
                    If .EventSubscriber IsNot Nothing Then
                        .EventSubscriber.Unsubscribe()
                        RemoveHandler .SendEventNotification, AddressOf SendEventNotificationHandler
                    End If
                End With
            End If
            'clear other common properties
            If TypeOf viewTile Is IViewTilePlayout Then
                ' These are independent interface checks, so a tile implementing several
                ' interfaces has each matching set of services cleared.
                With CType(viewTile, IViewTilePlayout)
                    .FavouritesModel = Nothing
                    .HardwareManager = Nothing
                End With
            End If
            If TypeOf viewTile Is IViewTileMixer Then
                With CType(viewTile, IViewTileMixer)
                    .MixerInterface = Nothing
                End With
            End If
            If TypeOf viewTile Is IViewTileQae Then
                CType(viewTile, IViewTileQae).Qae = Nothing
            End If
            If TypeOf viewTile Is IViewTileEngine Then
                With CType(viewTile, IViewTileEngine)
                    .MediaEngine = Nothing
                    .PadMediaList = Nothing
                End With
            End If
            If TypeOf viewTile Is IViewTileDatabase Then
                CType(viewTile, IViewTileDatabase).MyriadDatabase = Nothing
            End If
            If TypeOf viewTile Is IViewTileDatabaseBasic Then
                With CType(viewTile, IViewTileDatabaseBasic)
                    .MyriadDatabaseBasic = Nothing
                    .AppCallback = Nothing
                End With
            End If
            If TypeOf viewTile Is IViewTileStation Then
                CType(viewTile, IViewTileStation).StationId = -1
            End If
            ' SharedSettings is cleared for every tile, whatever interfaces it implements.
            .SharedSettings = Nothing
        End With
    End Sub

    Friend Sub SendTilePreferenceMetrics()
        ' Without a LayoutManager, no metrics are sent.
        If LayoutManager Is Nothing Then Return

        Dim tilePrefs As TilePreferencesDictionary
        tilePrefs = LayoutManager.GetAllCurrentTilePreferences(ActiveTiles)
        ' One event is sent per dictionary entry, named from its key. For example, key Clock
        ' produces TilePreferences.Clock.Preferences, carrying the strings and measures that the
        ' preferences object writes into the two dictionaries.
        For Each tile As KeyValuePair(Of String, TilePreferencesBase) In tilePrefs
            ' New dictionaries are made on each pass so one tile's values never appear in the next
            ' tile's event.
            Dim collection As New Dictionary(Of String, String)
            Dim measures As New Dictionary(Of String, Double)
            tile.Value.GetPreferenceMetrics(collection, measures)
            AppMetrics.TrackEvent("TilePreferences." & tile.Key & ".Preferences", collection, measures)
        Next
    End Sub

End Class
