Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports Prism.Commands

''' <summary>
''' The favourites of the application: the lists of personal, shared and network sets, the set in
''' use, and playing or cueing its favourites on the media engine's players.
''' </summary>
Public Class FavouritesModel

#Region "Events"

    Public Class CurrentSetChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property FavouriteSet As FavouritesSet
        Public Sub New(favouriteSet As FavouritesSet)
            _FavouriteSet = favouriteSet
        End Sub
    End Class

    ''' <summary>
    ''' Index: the key (from 1) of the current set whose favourite changed.
    ''' </summary>
    Public Class CurrentSetKeyChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Index As Integer
        Public Sub New(index As Integer)
            _Index = index
        End Sub
    End Class

    Public Event CurrentSetChanged(sender As FavouritesModel, e As CurrentSetChangedEventArgs)
    Public Event CurrentSetFavouriteChanged(sender As FavouritesModel, e As CurrentSetKeyChangedEventArgs)

#End Region

#Region "Fields"

    Private _MyriadDatabase As MyriadDatabase
    Private _CurrentSet As FavouritesSet
    Private _FireFavouriteByIndexCommand As DelegateCommand(Of Integer)

#End Region

#Region "Constructors"

    Public Sub New(database As MyriadDatabase)
        _MyriadDatabase = database
    End Sub

#End Region

#Region "Properties"

    Public Property AppCallback As IAppCallback
    Public Property SharedSettings As SharedSettings
    Public Property MediaEngine As MediaEngine
    Private WithEvents _HardwareManager As Hardware.HardwareManager
    ''' <summary>
    ''' Its favourite lines play the current set's favourites, and its favourite status lines show them.
    ''' </summary>
    Public Property HardwareManager As Hardware.HardwareManager
        Get
            Return _HardwareManager
        End Get
        Set(value As Hardware.HardwareManager)
            _HardwareManager = value
            ShowFavourites()
        End Set
    End Property
    Public Property CurrentUser As MyriadUser
    Public Property StationId As Integer
    Public Property MyriadNetworkConnection As MyriadNetConnectionBase

    Public Property PersonalSets As FavouritesSetList
    Public Property SharedSets As FavouritesSetList
    ''' <summary>
    ''' Nothing: the network's sets are not read yet.
    ''' </summary>
    Public Property NetworkSets As FavouritesSetList

    ''' <summary>
    ''' How FireFavouriteByIndex plays a favourite.
    ''' </summary>
    Public Property PlayMode As FavouritesPreferences.PlayModeEnum = FavouritesPreferences.PlayModeEnum.PlayMediaSelection

    Public Property CurrentSet As FavouritesSet
        Get
            Return _CurrentSet
        End Get
        Set(value As FavouritesSet)
            If _CurrentSet Is value Then Return
            _CurrentSet = value
            ShowFavourites()
            RaiseEvent CurrentSetChanged(Me, New CurrentSetChangedEventArgs(value))
        End Set
    End Property

    ''' <summary>
    ''' Plays the current set's favourite with the key number given.
    ''' </summary>
    Public ReadOnly Property FireFavouriteByIndexCommand As DelegateCommand(Of Integer)
        Get
            If _FireFavouriteByIndexCommand Is Nothing Then _FireFavouriteByIndexCommand = New DelegateCommand(Of Integer)(Sub(i) FireFavouriteByIndex(i))
            Return _FireFavouriteByIndexCommand
        End Get
    End Property

#End Region

#Region "Sets"

    ''' <summary>
    ''' Personal sets are in the user's folder, shared sets in the data folder, each under
    ''' "Favourites".
    ''' </summary>
    Public Sub LoadAllSets()
        EnterMethod2(DebugMode.Normal)
        Dim personalFolder As String = If(String.IsNullOrEmpty(CurrentUser?.Preferences?.BaseDirectory), "", IO.Path.Combine(CurrentUser.Preferences.BaseDirectory, "Favourites"))
        Dim sharedFolder As String = If(String.IsNullOrEmpty(SharedSettings?.FileLocations?.Data), "", IO.Path.Combine(SharedSettings.FileLocations.Data, "Favourites"))
        PersonalSets = FavouritesSetList.ReadFromFolder(DbCoreShared.FavouritesTypeEnum.PersonalType, personalFolder)
        SharedSets = FavouritesSetList.ReadFromFolder(DbCoreShared.FavouritesTypeEnum.SharedType, sharedFolder)
        Dim first = If(PersonalSets.Items.FirstOrDefault(), SharedSets.Items.FirstOrDefault())
        If first Is Nothing Then
            CurrentSet = Nothing
        Else
            Dim newSet As New FavouritesSet(If(PersonalSets.Items.Contains(first), DbCoreShared.FavouritesTypeEnum.PersonalType, DbCoreShared.FavouritesTypeEnum.SharedType), _MyriadDatabase, StationId)
            CurrentSet = If(newSet.LoadFromFile(first.Filename), newSet, Nothing)
        End If
        ExitMethod2(DebugMode.Normal, $"{PersonalSets.Items.Count} personal, {SharedSets.Items.Count} shared")
    End Sub

#End Region

#Region "Hardware"

    Private Sub _HardwareManager_LineEvent(sender As Hardware.HardwareManager, lineAssignment As Hardware.HardwareManagerBase.LineAssignment, ev As HardwareEvent) Handles _HardwareManager.LineEvent
        FireFavouriteLine(lineAssignment.Assignment, ev.IsOn)
    End Sub

    Private Sub _HardwareManager_OtherDeviceLineEvent(sender As Hardware.HardwareManagerBase, e As Hardware.HardwareManager.OtherDeviceLineEventArgs) Handles _HardwareManager.OtherDeviceLineEvent
        FireFavouriteLine(e.Assignment, e.IsOn)
    End Sub

    ''' <summary>
    ''' A favourite line going on plays the current set's favourite of its index.
    ''' </summary>
    Private Sub FireFavouriteLine(assignment As Hardware.LineAssignmentBase, isOn As Boolean)
        Dim favourite = TryCast(assignment, Hardware.FavouriteControl)
        If favourite IsNot Nothing AndAlso isOn Then FireFavouriteByIndex(favourite.FavouriteIndex)
    End Sub

    ''' <summary>
    ''' Sets the favourite status lines as the current set is (see FavouriteStatus).
    ''' </summary>
    Private Sub ShowFavourites()
        _HardwareManager?.SetStatusLines(Function(assignment) As HardwareLineStateEnum?
                                             Dim status = TryCast(assignment, Hardware.FavouriteStatus)
                                             If status Is Nothing Then Return Nothing
                                             Dim assigned As Boolean = If(CurrentSet?.FavouritesList.Any(Function(f) f.Index = status.FavouriteIndex), False)
                                             Return If(assigned = (status.Display = Hardware.FavouriteStatus.DisplayEnum.Assignment), HardwareLineStateEnum.HasAction, HardwareLineStateEnum.Off)
                                         End Function, "Favourites")
    End Sub

#End Region

#Region "Play and Cue"

    ''' <summary>
    ''' Plays the current set's favourite with the key number (from 1); returns the player, or
    ''' Nothing.
    ''' </summary>
    Public Function FireFavouriteByIndex(index As Integer) As Object
        Dim favourite = CurrentSet?.FavouritesList.FirstOrDefault(Function(f) f.Index = index)
        If favourite Is Nothing Then Return Nothing
        Return PlayFavourite(favourite, PlayMode, True)
    End Function

    ''' <summary>
    ''' Cues the current set's favourite with the key number (from 1); returns the player, or
    ''' Nothing.
    ''' </summary>
    Public Function CueFavouriteByIndex(index As Integer, silentMode As Boolean) As Object
        Dim favourite = CurrentSet?.FavouritesList.FirstOrDefault(Function(f) f.Index = index)
        If favourite Is Nothing Then Return Nothing
        Return CueFavourite(favourite, PlayMode, silentMode)
    End Function

    ''' <summary>
    ''' Plays the favourite: on the player that has it cued, else on the first empty player.
    ''' </summary>
    Public Function PlayFavourite(favourite As FavouriteItemViewModel, playMode As FavouritesPreferences.PlayModeEnum, silentMode As Boolean) As MediaPlayerBase
        EnterMethod2(DebugMode.Normal, $"media id {favourite?.MediaId}, {playMode}")
        If favourite Is Nothing OrElse MediaEngine Is Nothing Then
            ExitMethod2(DebugMode.Normal, "nothing to play")
            Return Nothing
        End If
        Dim player = MediaEngine.MediaPlayers.GetPlayerByMediaId(favourite.MediaId, 0, MediaPlayerState.StatusEnum.Cued)
        If player IsNot Nothing Then
            If Not player.Play(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User) Then player = Nothing
            ExitMethod2(DebugMode.Normal, $"played the cued item: {player IsNot Nothing}")
            Return player
        End If
        player = LoadFavourite(favourite, True, silentMode)
        ExitMethod2(DebugMode.Normal, $"played: {player IsNot Nothing}")
        Return player
    End Function

    ''' <summary>
    ''' Cues the favourite on the first empty player.
    ''' </summary>
    Public Function CueFavourite(favourite As FavouriteItemViewModel, playMode As FavouritesPreferences.PlayModeEnum, silentMode As Boolean) As MediaPlayerBase
        EnterMethod2(DebugMode.Normal, $"media id {favourite?.MediaId}, {playMode}")
        If favourite Is Nothing OrElse MediaEngine Is Nothing Then
            ExitMethod2(DebugMode.Normal, "nothing to cue")
            Return Nothing
        End If
        Dim player = LoadFavourite(favourite, False, silentMode)
        ExitMethod2(DebugMode.Normal, $"cued: {player IsNot Nothing}")
        Return player
    End Function

    Private Function LoadFavourite(favourite As FavouriteItemViewModel, play As Boolean, silentMode As Boolean) As MediaPlayerBase
        Dim item As MediaItem = _MyriadDatabase?.Media.ReadItem(favourite.MediaId, MediaItem.AdditionalInfoEnum.All, False, silentMode)
        If item Is Nothing Then Return Nothing
        Dim player = MediaEngine.MediaPlayers.GetAvailablePlayer(item.ContentType)
        If player Is Nothing Then Return Nothing
        Dim params As New MediaPlayerBase.ItemParams With {.ActionSource = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User}
        Dim ok As Boolean = If(play, player.PlayItem(item, params), player.CueItem(item, params))
        Return If(ok, player, Nothing)
    End Function

#End Region

End Class
