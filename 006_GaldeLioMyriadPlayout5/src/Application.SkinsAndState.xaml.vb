' The Application partial class holds the playout program's shared state: the current skin,
' settings, database, open stations, layout manager, main windows and the live view tiles.
' ChangeSkin reloads the merged resource dictionaries, then sets or removes the dark brushes and
' copies the MediaItem default colours onto log items. AddActiveStation and RemoveActiveStation
' maintain ActiveStations, and when the count reaches one or zero they point network counts,
' Favourites, the shared service host and SmartInfo engines at that station or back at station 0.
' SetupViewTile registers a tile, wires its events by the interfaces it implements and, on first
' setup only, injects services and starts it. Most property setters raise PropertyChanged only
' when the stored value changes.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Media
Imports GaldeLio.Common5
Imports GaldeLio.MyriadPlayout5.Layouts
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.Smx5

Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback
    Implements INotifyPropertyChanged

#Region "Skins"


    ''' <summary>
    ''' Writes the command list as text and HTML into the local file directory, made if missing,
    ''' then opens the HTML file with its associated program. Write failures are reported; both
    ''' files are rewritten on every call.
    ''' </summary>
    Public Sub DisplayAvailableMacroCommands()
        ' Both names are fixed under one directory, so each call overwrites the previous pair
        ' rather than adding new files.
        Dim textFileName As String = IO.Path.Combine(My.Application.SharedSettings.MyriadLocalFileDirectory, "Myriadv5Commands.txt")
        Dim htmlFileName As String = IO.Path.Combine(My.Application.SharedSettings.MyriadLocalFileDirectory, "Myriadv5Commands.html")
        Try
            ' CreateDirectory returns without error when the directory already exists, so it can
            ' run on every call.
            IO.Directory.CreateDirectory(My.Application.SharedSettings.MyriadLocalFileDirectory)
            IO.File.WriteAllText(textFileName, Commands.Processor.GetAvailableCommandsText())
            IO.File.WriteAllText(htmlFileName, Commands.Processor.GetAvailableCommandsHtml())
            ' A failure to open the viewer is swallowed, so a missing file association is not
            ' reported while both files stay written.
            Try
                Process.Start(htmlFileName)
            Catch ex As Exception

            End Try
        Catch ex As Exception
            ' Failures creating the directory or writing either file land here; if the text write
            ' throws, the HTML file is not written and nothing is opened.
            ___BRDebug.ReportError("displaying the list of available commands", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shared, so any code can read the skin without an instance; in this class only ChangeSkin
    ''' assigns _Skin.
    ''' </summary>
    Public Shared ReadOnly Property Skin As SkinEnum
        Get
            Return _Skin
        End Get
    End Property


    ''' <summary>
    ''' _Skin is stored before the dictionaries are reloaded. Only Dark overrides brushes and
    ''' colours below; any other skin removes those brushes and clears the MediaItem defaults, as
    ''' before Dark was first applied.
    ''' </summary>
    Public Sub ChangeSkin(ByVal newSkin As SkinEnum)
        _Skin = newSkin

        Dim buttonDictionary As SkinResourceDictionary = Nothing
        ' Skin dictionaries rebuild through UpdateSource; a plain dictionary with a Source gets it
        ' reassigned to itself, which makes WPF reload it from that URI so skin-dependent values
        ' refresh. Dictionaries without a Source are left as they are.
        For Each resourceDict As ResourceDictionary In My.Application.Resources.MergedDictionaries
            buttonDictionary = TryCast(resourceDict, SkinResourceDictionary)
            If buttonDictionary IsNot Nothing Then
                buttonDictionary.UpdateSource()
            ElseIf resourceDict.Source IsNot Nothing Then
                ' Original Code - Do not comment out or delete
                resourceDict.Source = resourceDict.Source
            End If
        Next

        Select Case _Skin
            Case SkinEnum.Dark
                ' Each call creates new brush instances. Main background is mid grey 128,128,128;
                ' the tab background and the selected and focused headers share 64,64,64; tab text
                ' is white.
                Dim mainBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 128, 128, 128))
                Current.Resources("MainWindowBackgroundDarkBrush") = mainBackgroundBrush

                Dim tabBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 64, 64, 64))
                Current.Resources("MainWindowTabBackgroundBrush") = tabBackgroundBrush

                Dim selectedTabBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 64, 64, 64))
                Current.Resources("TabStripHeaderSelectedBrush") = selectedTabBackgroundBrush

                Dim focusTabBackgroundBrush As New SolidColorBrush(Color.FromArgb(255, 64, 64, 64))
                Current.Resources("TabStripHeaderFocusBrush") = focusTabBackgroundBrush

                Dim tabTextBrush As New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))
                Current.Resources("TabStripTextBrush") = tabTextBrush

                ' main window & tab background color 
                MediaItem.DefaultBackColor = Color.FromArgb(255, 48, 48, 48)
                ' main window & tab text color 
                MediaItem.DefaultTextColor = Color.FromArgb(255, 224, 224, 224)

            Case Else
                ' Removing these keys lets lookups fall back to the values from the reloaded
                ' merged dictionaries, because entries held directly in Current.Resources take
                ' precedence over merged ones.
                For Each key As String In {"MainWindowBackgroundDarkBrush", "MainWindowTabBackgroundBrush",
                                           "TabStripHeaderSelectedBrush", "TabStripHeaderFocusBrush", "TabStripTextBrush"}
                    Current.Resources.Remove(key)
                Next
                ' Clearing both colours makes the later If() fall back. Example: after Dark, log
                ' items get back colour 48,48,48 and text 224,224,224; after any other skin they
                ' get White and Black.
                MediaItem.DefaultBackColor = Nothing
                MediaItem.DefaultTextColor = Nothing

        End Select

        ' This copy runs after the Select for every skin, so log items always follow MediaItem,
        ' or keep their own White and Black when it holds no colours.
        LogItemViewModel.DefaultBackColor = If(MediaItem.DefaultBackColor, Colors.White)
        LogItemViewModel.DefaultTextColor = If(MediaItem.DefaultTextColor, Colors.Black)
    End Sub
#End Region

    ''' <summary>
    ''' Builds a new AssemblyInfo over the executing assembly on every read; DebuggerHidden keeps
    ''' the debugger from stepping into the getter.
    ''' </summary>
    Friend ReadOnly Property Info() As ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            Return New ApplicationServices.AssemblyInfo(Assembly.GetExecutingAssembly())
        End Get
    End Property

#Region "Notifications"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Callable from this assembly and from derived classes; the sender is always this Application
    ''' instance.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub
#End Region

    ''' <summary>
    ''' Unlike the other setters here, assigning SharedSettings stores the value without raising
    ''' PropertyChanged.
    ''' </summary>
    Public Property SharedSettings As SharedSettings
        Get
            Return _SharedSettings
        End Get
        Set(value As SharedSettings)
            _SharedSettings = value
        End Set
    End Property


    ''' <summary>
    ''' Only code in this assembly can set the flag, and listeners hear about it only on a real
    ''' change.
    ''' </summary>
    Public Property ExitInProgress As Boolean
        Get
            Return _ExitInProgress
        End Get
        Friend Set(ByVal value As Boolean)
            If Not _ExitInProgress.Equals(value) Then
                _ExitInProgress = value
                Me.NotifyPropertyChanged("ExitInProgress")
            End If
        End Set
    End Property


#Region "Allowed Features"
    Friend ReadOnly Property AllowedFeatures As AllowedFeaturesClass
        Get
            Return _AllowedFeatures
        End Get
    End Property
#End Region

#Region "Database"
    ''' <summary>
    ''' While the field is Nothing, any assignment notifies, even another Nothing. Because
    ''' _MyriadDatabase is handled with Handles, assigning a new database also moves the
    ''' LogActionEvent subscription to it.
    ''' </summary>
    Public Property MyriadDatabase As MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Private Set(value As MyriadDatabase)
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                _MyriadDatabase = value
                NotifyPropertyChanged("MyriadDatabase")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Null log items are dropped; the directory call is not awaited, so this handler returns
    ''' before the event is stored.
    ''' </summary>
    Private Sub _MyriadDatabase_LogActionEvent(sender As MyriadDatabase, logItem As GaldeLio.Directory5.EventItem) Handles _MyriadDatabase.LogActionEvent
        If logItem Is Nothing Then Return
        ' add to Directory
        AddEventToDirectoryAsync(logItem)
    End Sub

#End Region

#Region "Open Stations"
    Public ReadOnly Property ActiveStations As ObservableDictionary(Of Integer, ActiveStationInfo)
        Get
            Return _ActiveStations
        End Get

    End Property
    ''' <summary>
    ''' A null station or StationInfo is ignored, and a second station with an existing id is
    ''' ignored so the first entry stays. A failed Add is reported and ends the call. Shared
    ''' consumers are repointed only when this station is the first one open. Example: opening
    ''' station 5 with none open sets Favourites, the service host and the engines to 5; opening
    ''' station 7 afterwards makes the count 2 and leaves them on 5.
    ''' </summary>
    Friend Sub AddActiveStation(activeStation As ActiveStationInfo)
        If activeStation?.StationInfo Is Nothing Then Return

        ' add (or assign) the station to the current active station collection
        Dim stationId As Integer = activeStation.StationInfo.StationId
        If ActiveStations.ContainsKey(stationId) Then Return

        Try
            ActiveStations.Add(stationId, activeStation)
        Catch ex As Exception
            ___BRDebug.ReportError("adding the new Open Station to Myriad Playout", ex, False)
            Exit Sub
        End Try

        ' if only one active station, share QAE with other processes
        If ActiveStations.Count = 1 Then
            ' MyriadLog may be Nothing; then the network item counts keep their previous values.
            Dim stationSettings As StationSettings = activeStation.MyriadLog?.StationSettings
            If stationSettings IsNot Nothing Then
                With stationSettings
                    MyriadNetConnectionBase.SendNextItemsCount = .NowPlaying.SendNextItemsCount
                    MyriadNetConnectionBase.NumberHoursToCheck = .NowPlaying.NumberHoursToCheck
                End With
            End If
            If Favourites IsNot Nothing Then
                ' update the Favourites to the active Myriad Net connection from this station
                Favourites.StationId = stationId
                Favourites.MyriadNetworkConnection = activeStation.Network
            End If

            If SharedPlayoutServiceHost IsNot Nothing Then
                SharedPlayoutServiceHost.StationId = stationId
                SharedPlayoutServiceHost.Qae = activeStation?.Qae
            End If

            ' Null entries in the engine dictionary are skipped so one empty slot does not stop
            ' the others being updated.
            If SmartInfoEngines IsNot Nothing Then
                ' only update the Smart Info Engine stationId (NOT the SmartInfoCollectionEngine stationId)
                For Each engine As SmartInfo.SmartInfoEngine In SmartInfoEngines.Engines.Values
                    If engine Is Nothing Then Continue For
                    engine.StationId = stationId
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Negative ids are ignored and a failing Remove is swallowed. Resetting happens only when no
    ''' station is left open. Example: with 5 and 7 open, removing 5 leaves the count at 1 and
    ''' changes nothing else; removing 7 then resets everything to station 0.
    ''' </summary>
    Friend Sub RemoveActiveStation(stationId As Integer)
        If stationId < 0 Then Return

        If ActiveStations.ContainsKey(stationId) Then
            Try
                ActiveStations.Remove(stationId)
            Catch ex As Exception
            End Try
        End If
        If ActiveStations.Count = 0 Then
            ' Station 0's settings supply the network counts used when no station is open.
            Dim stationSettings As StationSettings = _MyriadDatabase.GetStationSettings(0, CmdLineSilent)
            If stationSettings IsNot Nothing Then
                With stationSettings
                    MyriadNetConnectionBase.SendNextItemsCount = .NowPlaying.SendNextItemsCount
                    MyriadNetConnectionBase.NumberHoursToCheck = .NowPlaying.NumberHoursToCheck
                End With
            End If
            If Favourites IsNot Nothing Then
                Favourites.StationId = 0
                Favourites.MyriadNetworkConnection = Nothing
            End If

            ' Here the service host is reset only when the ServiceHost feature is allowed, whereas
            ' AddActiveStation assigns it whenever the host exists.
            If My.Application.AllowedFeatures.ServiceHost AndAlso SharedPlayoutServiceHost IsNot Nothing Then
                With SharedPlayoutServiceHost
                    .StationId = 0
                    .Qae = Nothing
                End With
            End If
            If SmartInfoEngines IsNot Nothing Then
                ' only update the Smart Info Engine stationId (NOT the SmartInfoCollectionEngine stationId)
                For Each engine As SmartInfo.SmartInfoEngine In SmartInfoEngines.Engines.Values
                    If engine Is Nothing Then Continue For
                    engine.StationId = 0
                Next
            End If
        End If
    End Sub

#End Region

#Region "Selecting Station"
    ''' <summary>
    ''' Raises PropertyChanged only when the flag actually flips, so repeated sets with the same
    ''' value stay silent.
    ''' </summary>
    Public Property IsSelectingStationProcessActive As Boolean
        Get
            Return _IsSelectingStationProcessActive
        End Get
        Set(ByVal value As Boolean)
            If Not _IsSelectingStationProcessActive.Equals(value) Then
                _IsSelectingStationProcessActive = value
                Me.NotifyPropertyChanged("IsSelectingStationProcessActive")
            End If
        End Set
    End Property
#End Region

#Region "Layouts "
    ''' <summary>
    ''' Same change test as MyriadDatabase: while no manager is stored, any assignment notifies.
    ''' </summary>
    Public Property LayoutManager As LayoutManager
        Get
            Return _LayoutManager
        End Get
        Set(ByVal value As LayoutManager)
            If _LayoutManager Is Nothing OrElse Not _LayoutManager.Equals(value) Then
                _LayoutManager = value
                NotifyPropertyChanged("LayoutManager")
            End If
        End Set
    End Property
#End Region

#Region "Windows"
    Friend Property MainPlayoutWindow As MainWindow
        Get
            Return _MainPlayoutWindow
        End Get
        Private Set(ByVal value As MainWindow)
            If _MainPlayoutWindow Is Nothing OrElse Not _MainPlayoutWindow.Equals(value) Then
                _MainPlayoutWindow = value
                NotifyPropertyChanged("MainPlayoutWindow")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list, so callers add and remove windows directly.
    ''' </summary>
    Friend ReadOnly Property AllMainWindows As List(Of IMainWindowBasic)
        Get
            Return _AllMainWindows
        End Get
    End Property

    ''' <summary>
    ''' The live list that SetupViewTile appends to; callers see and change the same instance.
    ''' </summary>
    Friend ReadOnly Property ActiveTiles As List(Of IViewTile)
        Get
            Return _ActiveTiles
        End Get
    End Property

    ''' <summary>
    ''' Returns the first matching tile in insertion order, or Nothing when none match.
    ''' </summary>
    Friend Function GetFirstViewTileOfType(Of T)() As IViewTile
        Return (From p In _ActiveTiles
                Where TypeOf p Is T
                Select p).FirstOrDefault
    End Function

    ''' <summary>
    ''' A negative stationId means any station. Otherwise only tiles implementing IViewTileStation
    ''' whose StationId equals the argument can match; tiles of type T that are not station tiles
    ''' never match. Example: stationId 3 with station tiles for 2 and 3 returns the tile for 3.
    ''' </summary>
    Friend Function GetFirstViewTileOfType(Of T)(stationId As Integer) As IViewTile
        If stationId < 0 Then
            Return (From p In _ActiveTiles
               Where TypeOf p Is T
               Select p).FirstOrDefault
        Else
            Dim allTiles As List(Of IViewTile) = GetAllViewTilesOfType(Of T)()
            If allTiles Is Nothing Or allTiles.Count = 0 Then Return Nothing
            Return (From p In allTiles
                    Where TryCast(p, IViewTileStation)?.StationId = stationId).FirstOrDefault
        End If

    End Function

    ''' <summary>
    ''' Returns a new list on every call, empty when no tile matches, so callers may change it
    ''' freely.
    ''' </summary>
    Friend Function GetAllViewTilesOfType(Of T)() As List(Of IViewTile)
        Return (From p In _ActiveTiles
                Where TypeOf p Is T
                Select p).ToList()
    End Function


    ''' <summary>
    ''' The tile is added to ActiveTiles and its events are wired on every call. The injection block
    ''' runs only while the tile's SharedSettings is Nothing, which marks a tile not yet started, so
    ''' setting it first keeps later calls from injecting and starting again.
    ''' </summary>
    Friend Sub SetupViewTile(newTile As IViewTile, databaseBase As MyriadDatabaseBase, stationId As Integer)
        If newTile Is Nothing Then Exit Sub
        ActiveTiles.Add(newTile)
        ' do any setup of the newTile
        ' setup SmartInfo for this tile
        Dim smartInfoTile As IViewTileSmartInfoSource = TryCast(newTile, IViewTileSmartInfoSource)
        If smartInfoTile IsNot Nothing Then
            AddHandler smartInfoTile.DisplaySmartInfo, AddressOf DisplaySmartInfoEventHandler
            AddHandler smartInfoTile.DisplayItemInfo, AddressOf DisplayItemInfoEventHandler
        End If

        ' setup Editing for this tile
        Dim editTile As IViewTileEditable = TryCast(newTile, IViewTileEditable)
        If editTile IsNot Nothing Then
            AddHandler editTile.EditItem, AddressOf DesktopAppShared.EditItemEventHandler
            AddHandler editTile.RecordItem, AddressOf DesktopAppShared.RecordItemEventHandler
            AddHandler editTile.ImportFiles, AddressOf DesktopAppShared.ImportFilesEventHandlerAsync
            AddHandler editTile.PublishItem, AddressOf DesktopAppShared.PublishItemEventHandlerAsync
        End If

        Dim segEditTile As IViewTileSegEdit = TryCast(newTile, IViewTileSegEdit)
        If segEditTile IsNot Nothing Then AddHandler segEditTile.SegEditItem, AddressOf SegEditItemEventHandler

        ' setup Events for this tile
        Dim eventsTile As IViewTileNotification = TryCast(newTile, IViewTileNotification)
        If eventsTile IsNot Nothing AndAlso eventsTile.EventSubscriber IsNot Nothing Then
            ' The tile's subscriber is attached to the application-wide EventNotifier, and its
            ' outgoing notifications are routed back through SendEventNotificationHandler.
            eventsTile.EventSubscriber.Subscribe(EventNotifier)
            AddHandler eventsTile.SendEventNotification, AddressOf SendEventNotificationHandler
        End If

        ' do any common post setup of the new tile
        With newTile
            If .SharedSettings Is Nothing Then
                ' tile has not already been started
                .SharedSettings = My.Application.SharedSettings

                ' A tile may implement both database interfaces; the full one is set only when
                ' databaseBase is actually a MyriadDatabase.
                If TypeOf newTile Is IViewTileDatabaseBasic Then
                    Dim basicTile As IViewTileDatabaseBasic = CType(newTile, IViewTileDatabaseBasic)
                    basicTile.MyriadDatabaseBasic = databaseBase
                    basicTile.AppCallback = Me
                End If

                If TypeOf newTile Is IViewTileDatabase AndAlso TypeOf databaseBase Is MyriadDatabase Then
                    Dim dbTile As IViewTileDatabase = CType(newTile, IViewTileDatabase)
                    dbTile.MyriadDatabase = databaseBase
                    dbTile.AppCallback = Me
                End If

                If TypeOf newTile Is IViewTileStation Then
                    Dim stnTile As IViewTileStation = CType(newTile, IViewTileStation)
                    stnTile.StationId = stationId
                End If

                If TypeOf newTile Is IViewTileQae Then
                    Dim qaeTile As IViewTileQae = CType(newTile, IViewTileQae)
                    Dim activeStation As ActiveStationInfo = Nothing
                    ' The QAE is assigned only when the station is open and the tile's StationId
                    ' matches it. Example: stationId 3 open gives the tile station 3's Qae;
                    ' stationId -1 skips the lookup and leaves Qae unset.
                    If stationId >= 0 Then My.Application.ActiveStations.TryGetValue(stationId, activeStation)
                    If activeStation IsNot Nothing AndAlso
                            qaeTile.StationId = activeStation.StationInfo.StationId Then

                        qaeTile.Qae = activeStation.Qae
                    End If
                End If

                If TypeOf newTile Is IViewTileEngine Then
                    Dim engineTile As IViewTileEngine = CType(newTile, IViewTileEngine)
                    Dim tileEngine As MediaEngine = Nothing
                    ' Engine choice: a station tile locked to an open station uses that station's
                    ' engine, otherwise the application engine. Example: LockToStationId 2 with
                    ' station 2 open uses station 2's engine; -1 falls through to Me.MediaEngine.
                    If TypeOf newTile Is IViewTileStation Then
                        Dim stationTile As IViewTileStation = CType(newTile, IViewTileStation)
                        If stationTile.LockToStationId >= 0 AndAlso ActiveStations.ContainsKey(stationTile.LockToStationId) Then
                            tileEngine = ActiveStations(stationTile.LockToStationId).MediaEngine
                        End If
                    End If
                    ' always use the PnP engine for the search tile
                    If tileEngine Is Nothing Then tileEngine = Me.MediaEngine

                    engineTile.MediaEngine = tileEngine

                    ' Stays Nothing when there is no pad player.
                    engineTile.PadMediaList = PadMediaListPlayer?.MediaList
                End If

                If TypeOf newTile Is IViewTilePlayout Then
                    Dim playoutTile As IViewTilePlayout = CType(newTile, IViewTilePlayout)
                    playoutTile.FavouritesModel = Favourites
                    playoutTile.HardwareManager = HardwareManager
                End If

                If TypeOf newTile Is IViewTileMixer Then
                    Dim mixerTile As IViewTileMixer = CType(newTile, IViewTileMixer)
                    mixerTile.MixerInterface = MixerInterface
                End If

                If TypeOf newTile Is FavouritesSetView Then
                    Dim favsView As FavouritesSetView = CType(newTile, FavouritesSetView)
                    favsView.ViewModel = My.Application.Favourites
                End If
                ' The tile receives whatever user is current at setup time.
                .CurrentUser = _CurrentUser

                ' Start failures are swallowed; the tile stays in ActiveTiles with its handlers
                ' attached and its SharedSettings set, so it will not be started again by a later
                ' call.
                Try
                    .StartTile()
                Catch ex As Exception

                End Try

            End If
        End With
    End Sub

#End Region
End Class
