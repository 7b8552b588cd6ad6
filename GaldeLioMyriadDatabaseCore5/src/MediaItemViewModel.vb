''' <summary>
''' A media item as the lists and windows show it.
''' </summary>
Public Class MediaItemViewModel

    ''' <summary>
    ''' The callers pass either value for flag, which changes nothing here.
    ''' </summary>
    Public Sub New(mediaItem As MediaItem, Optional flag As Boolean = False)
        Me.MediaItem = mediaItem
    End Sub

    Public ReadOnly Property MediaItem As MediaItem

    Public ReadOnly Property MediaId As Integer
        Get
            Return MediaItem.MediaId
        End Get
    End Property

    Public ReadOnly Property ItemTitle As String
        Get
            Return MediaItem.ItemTitle
        End Get
    End Property

    Public ReadOnly Property ItemDescription As String
        Get
            Return MediaItem.ItemDescription
        End Get
    End Property

    ''' <summary>
    ''' The line under the title: the item's description.
    ''' </summary>
    Public ReadOnly Property ItemSubTitle As String
        Get
            Return MediaItem.ItemDescription
        End Get
    End Property

    ''' <summary>
    ''' The station attribute of the item's category, as DbCoreShared.SetMediaItemViewModelFromDatabase
    ''' reads it for a station; Nothing for none.
    ''' </summary>
    Public Property CategoryAttribute As StationAttribute

    Public ReadOnly Property ContentType As MediaItem.ContentTypesEnum
        Get
            Return MediaItem.ContentType
        End Get
    End Property

    Public ReadOnly Property ItemTypeInfo As MediaItemTypeInfo
        Get
            Return New MediaItemTypeInfo(MediaItem.ItemType)
        End Get
    End Property

    ''' <summary>
    ''' Where the item's intro ends.
    ''' </summary>
    Public ReadOnly Property IntroEnd As TimeSpan
        Get
            Return MediaItem.Intro.End
        End Get
    End Property

    ''' <summary>
    ''' Where the item's extro starts.
    ''' </summary>
    Public ReadOnly Property Extro As TimeSpan
        Get
            Return MediaItem.Extro.Start
        End Get
    End Property

    Public ReadOnly Property HasHook As Boolean
        Get
            Return MediaItem.Hook.HasLength
        End Get
    End Property

    ''' <summary>
    ''' Where the item's audio ends as it is played (MediaItem.MediaLength).
    ''' </summary>
    Public ReadOnly Property Ending As TimeSpan
        Get
            Return MediaItem.MediaLength.End
        End Get
    End Property

End Class
