''' <summary>
''' The settings of a publisher, stored by the host (as JSON) between sessions.
''' </summary>
Public MustInherit Class PublishSettingsBase

    ''' <summary>
    ''' Set when a setting changes, so that the host knows to save the settings.
    ''' </summary>
    Public Property IsEdited As Boolean

End Class
