Imports System.Windows

''' <summary>
''' Picking and finding media items.
''' </summary>
Partial Public NotInheritable Class DbCoreShared

    ''' <summary>
    ''' Files are deleted through DFS (GeneralEx.DFSDelete) rather than directly, for media
    ''' folders on a DFS share.
    ''' </summary>
    Public Shared Property UseDFSCompatibility As Boolean

    ''' <summary>
    ''' Lets the user pick a media item of the database (BrowseForMediaWindow), starting at
    ''' startMediaId; its id, or 0 when the user cancels. The list holds every item, whatever the
    ''' station, user and content type the callers pass.
    ''' </summary>
    Public Shared Function BrowseForMediaId(database As MyriadDatabase, stationId As Integer, user As MyriadUser, owner As Window, startMediaId As Integer, contentType As MediaItem.ContentTypesEnum) As Integer
        EnterMethod2(DebugMode, $"start: {startMediaId}")
        Dim window As New BrowseForMediaWindow(database, startMediaId) With {.Owner = owner}
        Dim mediaId As Integer = If(window.ShowDialog().GetValueOrDefault(), window.SelectedMediaId, 0)
        ExitMethod2(DebugMode, mediaId.ToString())
        Return mediaId
    End Function

    ''' <summary>
    ''' Lets the user browse the database's media (BrowseForMediaId), with the item picked unused.
    ''' </summary>
    Public Shared Sub ShowSharedMediaBrowser(database As MyriadDatabase, stationId As Integer, user As MyriadUser, owner As Window, startMediaId As Integer, contentType As MediaItem.ContentTypesEnum)
        BrowseForMediaId(database, stationId, user, owner, startMediaId, contentType)
    End Sub

    ''' <summary>
    ''' The item the user picks (BrowseForMediaId) as the database reads it; Nothing when the user
    ''' cancels.
    ''' </summary>
    Public Shared Function BrowseForMediaItem(database As MyriadDatabase, stationId As Integer, user As MyriadUser, owner As Window, startMediaId As Integer, contentType As MediaItem.ContentTypesEnum) As MediaItem
        Dim mediaId As Integer = BrowseForMediaId(database, stationId, user, owner, startMediaId, contentType)
        Return If(mediaId > 0, database.Media.ReadItem(mediaId), Nothing)
    End Function

    ''' <summary>
    ''' The media item something dragged or selected stands for: a MediaItem, or the item of a
    ''' MediaItemViewModel; Nothing for anything else.
    ''' </summary>
    Public Shared Function GetMediaItemFromObject(value As Object) As MediaItem
        If TypeOf value Is MediaItem Then Return DirectCast(value, MediaItem)
        If TypeOf value Is MediaItemViewModel Then Return DirectCast(value, MediaItemViewModel).MediaItem
        Return Nothing
    End Function

End Class
