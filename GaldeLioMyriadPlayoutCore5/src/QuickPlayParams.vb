Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' What a quick play or quick cue of an item asks for: the item, how it plays, who asked, on
''' which players, and whether the operator is told when it fails.
''' </summary>
Public Class QuickPlayParams

    Public Sub New(item As MediaItem,
                   Optional playMode As QuickPlayMediaModeEnum = QuickPlayMediaModeEnum.Default,
                   Optional playMediaSource As MediaEngCoreShared.PlayMediaSourceEnum = MediaEngCoreShared.PlayMediaSourceEnum.Unknown,
                   Optional playerOrder As PlayerOrderSettings.ItemTypesEnum = PlayerOrderSettings.ItemTypesEnum.NotSet,
                   Optional silentMode As Boolean = False)
        _Item = item
        _PlayMode = playMode
        _PlayMediaSource = playMediaSource
        _PlayerOrder = playerOrder
        _SilentMode = silentMode
    End Sub

    Private ReadOnly _Item As MediaItem
    Public ReadOnly Property Item As MediaItem
        Get
            Return _Item
        End Get
    End Property

    Private ReadOnly _PlayMode As QuickPlayMediaModeEnum
    Public ReadOnly Property PlayMode As QuickPlayMediaModeEnum
        Get
            Return _PlayMode
        End Get
    End Property

    Private ReadOnly _PlayMediaSource As MediaEngCoreShared.PlayMediaSourceEnum
    Public ReadOnly Property PlayMediaSource As MediaEngCoreShared.PlayMediaSourceEnum
        Get
            Return _PlayMediaSource
        End Get
    End Property

    Private ReadOnly _PlayerOrder As PlayerOrderSettings.ItemTypesEnum
    Public ReadOnly Property PlayerOrder As PlayerOrderSettings.ItemTypesEnum
        Get
            Return _PlayerOrder
        End Get
    End Property

    ''' <summary>
    ''' No message box for the operator when the play fails; the result is still logged.
    ''' </summary>
    Private ReadOnly _SilentMode As Boolean
    Public ReadOnly Property SilentMode As Boolean
        Get
            Return _SilentMode
        End Get
    End Property

End Class
