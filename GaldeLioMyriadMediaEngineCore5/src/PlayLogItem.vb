''' <summary>
''' A record that a player played an item: when it started and for how long it played. The player
''' fills in what it knows; the playout program adds the station, location, user and on-air mode
''' before it stores the record.
''' </summary>
<DataContract>
Public Class PlayLogItem

    <Flags>
    Public Enum OnAirModeFlags
        None = 0
        Controller = 1
        Client = 2
        Server = 4
    End Enum

    ''' <summary>
    ''' How the item came to play: a user started it, or the automation (the station's log).
    ''' </summary>
    Public Enum PlayModeEnum
        Manual = 0
        Automatic = 1
    End Enum

    ''' <summary>
    ''' The play log's reference in the database ([PlayLogs].[Reference]); 0 until it is stored.
    ''' </summary>
    <DataMember> Public Property Reference As Integer

    Public Sub New()
    End Sub

    Public Sub New(item As MediaItem)
        MediaItem = item
        If item IsNot Nothing Then MediaId = item.MediaId
    End Sub

    ''' <summary>
    ''' The station log's item that played it (its sequence), 0 when it didn't come from the log.
    ''' </summary>
    <DataMember> Public Property LogReference As Long

    ''' <summary>
    ''' What played: the item's content type, or Command for a command's media item.
    ''' </summary>
    <DataMember> Public Property ContentType As MediaItem.ContentTypesEnum

    <DataMember> Public Property MediaId As Integer

    ''' <summary>
    ''' The entry played (for a list, the list's item).
    ''' </summary>
    <DataMember> Public Property MediaItem As MediaItem

    <DataMember> Public Property PlayerNumber As Integer

    <DataMember> Public Property StartDateTimeUtc As DateTime

    <DataMember> Public Property PlayedDuration As TimeSpan

    ''' <summary>
    ''' Played on the preview output.
    ''' </summary>
    <DataMember> Public Property PreviewMode As Boolean

    <DataMember> Public Property StationId As Integer = -1

    <DataMember> Public Property PlayedLocationId As Integer

    <DataMember> Public Property MyriadLoginName As String = ""

    ''' <summary>
    ''' The hardware lines that were on, as the playout program describes them.
    ''' </summary>
    <DataMember> Public Property HardwareState As String = ""

    <DataMember> Public Property OnAirMode As OnAirModeFlags

    <DataMember> Public Property PlayMode As PlayModeEnum

    ''' <summary>
    ''' The item's reference in the scheduler that made the log, when it came from one.
    ''' </summary>
    <DataMember> Public Property ExtSchedulerReference As String = ""

End Class
