Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5

Namespace Global.GaldeLio.MyriadDatabaseCore5

    ' 006's tiles name these interfaces in the database library's namespace.

    ''' <summary>
    ''' A tile of a layout: the application starts and stops it and gives it the user and settings.
    ''' </summary>
    Public Interface IViewTile
        Inherits IXMLStorable
        Property CurrentUser As MyriadUser
        ReadOnly Property HasRibbon As Boolean
        Property IsRibbonMinimised As Boolean
        Property LayoutEditingActive As Boolean
        ReadOnly Property TileTitle As String
        Property SharedSettings As SharedSettings
        ReadOnly Property MetricsWatcher As ViewWatcher
        Sub ProcessUserLoggingOut()
        Sub StartTile()
        Sub RestartTile()
        Sub StopTile(unloading As Boolean)
    End Interface

    ''' <summary>
    ''' An object whose settings are kept in the layout's XML.
    ''' </summary>
    Public Interface IXMLStorable
        ''' <summary>
        ''' Reads the settings; layoutBasePath: the layout file's folder.
        ''' </summary>
        Function SetXml(x As XElement, layoutBasePath As String) As Boolean
        Function GetXml() As XElement
    End Interface

    ''' <summary>
    ''' A tile shown for one station (LockToStationId: the station it keeps to, -1 for the active one).
    ''' </summary>
    Public Interface IViewTileStation
        Inherits IViewTile
        Property StationId As Integer
        Property LockToStationId As Integer
    End Interface

    ''' <summary>
    ''' A tile of a station given the station's QAE.
    ''' </summary>
    Public Interface IViewTileQae
        Inherits IViewTileStation
        Property Qae As QnxtAudioEngine
    End Interface

    Public Interface IViewTileDatabaseBasic
        Inherits IViewTile
        Property MyriadDatabaseBasic As MyriadDatabaseBase
        Property AppCallback As IAppCallback
    End Interface

    Public Interface IViewTileDatabase
        Inherits IViewTile
        Property MyriadDatabase As MyriadDatabase
        Property AppCallback As IAppCallback
    End Interface

    Public Interface IViewTileEngine
        Inherits IViewTile
        Property MediaEngine As MediaEngine
        Property PadMediaList As MediaList
    End Interface

    Public Interface IViewTilePlayout
        Inherits IViewTile
        Property FavouritesModel As FavouritesModel
        Property HardwareManager As Hardware.HardwareManager
    End Interface

    Public Interface IViewTileMixer
        Inherits IViewTile
        Property MixerInterface As MixerInterface
    End Interface

    ''' <summary>
    ''' A tile with preferences of its own, kept per user.
    ''' </summary>
    Public Interface IViewTilePreferences
        Inherits IViewTile
        Property TilePreferences As TilePreferencesBase
        Sub ResetPreferences()
    End Interface

    ''' <summary>
    ''' A tile that sends and receives notifications of events (a recording saved ...).
    ''' </summary>
    Public Interface IViewTileNotification
        Inherits IViewTileStation
        ReadOnly Property EventSubscriber As EventSubscriber
        Event SendEventNotification(sender As IViewTileNotification, e As EventNotificationStructure)
    End Interface

    ''' <summary>
    ''' A tile whose items can be edited, recorded, imported into or published.
    ''' </summary>
    Public Interface IViewTileEditable
        Inherits IViewTileStation

        Class EditItemEventArgs
            Inherits EventArgs
        End Class

        Class EditMediaIdEventArgs
            Inherits EditItemEventArgs
            Public ReadOnly Property MediaId As Integer
            Public Sub New(mediaId As Integer)
                _MediaId = mediaId
            End Sub
        End Class

        Class RecordItemEventArgs
            Inherits EditItemEventArgs
        End Class

        ''' <summary>
        ''' FilesToImport: the files (ImportFileDetailsClass: Filename, Params, MediaId, Success),
        ''' imported from StartMediaId on.
        ''' </summary>
        Class ImportFilesEventArgs
            Inherits EventArgs
            Public Property FilesToImport As New List(Of ImportFileDetailsClass)
            Public Property StartMediaId As Integer
        End Class

        Class PublishItemEventArgs
            Inherits EventArgs
            Public Property Item As Object
        End Class

        Event EditItem(sender As IViewTileEditable, e As EditItemEventArgs)
        Event RecordItem(sender As IViewTileEditable, e As RecordItemEventArgs)
        Event ImportFiles(sender As IViewTileEditable, e As ImportFilesEventArgs)
        Event PublishItem(sender As IViewTileEditable, e As PublishItemEventArgs)
    End Interface

    ''' <summary>
    ''' A tile whose selected item is shown by the Smart Info tiles or the item information window.
    ''' </summary>
    Public Interface IViewTileSmartInfoSource
        Inherits IViewTile

        Class DisplaySmartInfoItemEventArgs
            Inherits EventArgs
            Public Property Item As Object
            Public Property StationId As Integer
            Public Property EngineIndex As Integer
        End Class

        Class DisplayInfoItemEventArgs
            Inherits EventArgs
            Public Property Item As Object
            Public Property StationId As Integer
            Public Property Qae As QnxtAudioEngine
        End Class

        Event DisplaySmartInfo(sender As IViewTileSmartInfoSource, e As DisplaySmartInfoItemEventArgs)
        Event DisplayItemInfo(sender As IViewTileSmartInfoSource, e As DisplayInfoItemEventArgs)
    End Interface

    ''' <summary>
    ''' A tile that asks for a log item's segue to be edited.
    ''' </summary>
    Public Interface IViewTileSegEdit
        Inherits IViewTile

        Class SegEditLogItemEventArgs
            Inherits EventArgs
            Public Property Item As LogItem
            Public Property RelatedItems As LogItems
            Public Property StationId As Integer
            Public Property Database As MyriadDatabase
        End Class

        Event SegEditItem(sender As IViewTileSegEdit, e As SegEditLogItemEventArgs)
    End Interface

End Namespace
