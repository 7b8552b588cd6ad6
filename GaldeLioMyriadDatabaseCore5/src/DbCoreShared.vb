''' <summary>
''' Settings shared by the whole GaldeLio.MyriadDatabaseCore5 library.
''' </summary>
Partial Public NotInheritable Class DbCoreShared

    ''' <summary>
    ''' The modes of a station's audio engine (QAE): Standby, not playing the log; Auto, playing
    ''' it from the item it was started at; Go, playing on from the item cued; Pause, stopped at
    ''' the end of an item; PauseWaiting, about to pause at the end of the item playing; Seg_Ed,
    ''' editing the segues; AwaitingInstruction, stopped until told what to do; Unknown, not known.
    ''' </summary>
    Public Enum QaeModeEnum
        Unknown = -1
        Standby = 0
        Auto
        Go
        Pause
        PauseWaiting
        Seg_Ed
        AwaitingInstruction
    End Enum

    ''' <summary>
    ''' Whose favourites sets: the user's own, the ones shared by all users, or the station network's.
    ''' </summary>
    Public Enum FavouritesTypeEnum
        PersonalType
        SharedType
        StationNetworkType
    End Enum

    ''' <summary>
    ''' The debug mode at which this library writes to the application's debug log; Off keeps it
    ''' out of the log.
    ''' </summary>
    Public Shared Property DebugMode As DebugMode = DebugMode.Off

    ''' <summary>
    ''' The library writes to the application's debug log (___BRDebug.InitDebug), so it has no
    ''' file of its own for customFilePart to name.
    ''' </summary>
    Public Shared Sub SetDebugMode(customFilePart As String, mode As DebugMode)
        DebugMode = mode
    End Sub

    ''' <summary>
    ''' Fills in what the view model shows from the database for a station: the attribute of the
    ''' item's category in the station's family (the item's category for the family, else its
    ''' category for every station; Nothing when it has none).
    ''' </summary>
    Public Shared Sub SetMediaItemViewModelFromDatabase(viewModel As MediaItemViewModel, database As MyriadDatabaseBase, stationId As Integer)
        Dim station As StationInfo = Nothing
        Dim familyStationId As Integer = If(database.Stations.TryGetValue(stationId, station), station.FamilyStationId, stationId)
        Dim item As MediaItem = viewModel.MediaItem
        Dim category As Integer = item.GetFirstAttribute(familyStationId, AttributeTypeInfo.AttributesTypeEnum.Category)
        If category = 0 Then category = item.GetFirstAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category)
        viewModel.CategoryAttribute = database.ReadStationAttributes(familyStationId, item.ItemType, AttributeTypeInfo.AttributesTypeEnum.Category, True)?.
            FirstOrDefault(Function(a) category <> 0 AndAlso a.AttributeNumber = category)
    End Sub

    ''' <summary>
    ''' Whether the user may edit (or record into) the media item: a user must be logged in. The
    ''' callers pass either value for silent, which changes nothing here.
    ''' </summary>
    Public Shared Function CanEditMediaItem(mediaId As Integer, user As MyriadUser, Optional silent As Boolean = False) As Boolean
        Return user IsNot Nothing
    End Function

End Class

''' <summary>
''' How an item is quick played: Default and Normal, on a free player; Playdeck, from a playdeck
''' (the web's position notification); SinglePlay, on the player already holding the item when
''' one does, so it does not play twice.
''' </summary>
Public Enum QuickPlayMediaModeEnum
    [Default] = 0
    Normal
    Playdeck
    SinglePlay
End Enum
