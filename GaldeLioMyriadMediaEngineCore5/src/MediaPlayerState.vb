''' <summary>
''' What a player holds and where it is in it. The played and remaining times are positions in
''' the item's audio file ("actual"), whatever segment was cued.
''' </summary>
<DataContract>
Public Class MediaPlayerState

    ''' <summary>
    ''' A player is in one of the single states; Stopped and Running are the sets that callers
    ''' ask about (a stopped player holds nothing or has not started).
    ''' </summary>
    ''' <remarks>The second names of a state are those the playout program uses for it; NotReady is
    ''' a remote player whose engine host can't be reached, Loading a remote player cueing.</remarks>
    <Flags>
    Public Enum StatusEnum
        Idle = 1
        Cued = 2
        Playing = 4
        Paused = 8
        NotReady = 16
        Loading = 32
        Stopped = Idle Or Cued
        Running = Playing Or Paused
        Closed = Idle
        IdleNoMedia = Idle
        Ready = Cued
        eReady = Cued
        StoppedAtStart = Cued
        eRunning = Playing
        eNotReady = NotReady
        eLoading = Loading
    End Enum

    Public Enum SegmentTypeEnum
        None = 0
        Intro = 1
        Hook = 2
        Extro = 3
    End Enum

    Public Enum VolumeChangeReasonEnum
        None = 0
        Fade = 1
        FadeTo = 2
    End Enum

    <DataMember> Public Property Status As StatusEnum = StatusEnum.Idle

    ''' <summary>
    ''' The item cued; for a list, the list as one item (MediaList.SummaryMediaItem).
    ''' </summary>
    <DataMember> Public Property MediaItem As MediaItem

    <DataMember> Public Property SegmentType As SegmentTypeEnum

    <DataMember> Public Property PlayedTimeActual As TimeSpan

    <DataMember> Public Property RemainingTimeActual As TimeSpan

    <DataMember> Public Property OverallPercentPlayedActual As Double

    ''' <summary>
    ''' The loop being played, or Nothing.
    ''' </summary>
    <DataMember> Public Property ActiveLoop As MediaLoopTiming

    ''' <summary>
    ''' What a player did (Action) or is about to do (PreviewAction), and who asked.
    ''' </summary>
    <DataContract>
    Public Class PlayerEventArgs

        Public Enum ActionEnum
            Unknown = 0
            Cued = 1
            Started = 2
            Paused = 3
            PositionChange = 4
            PositionNotification = 5
            FadeNotification = 6
            Closed = 7
            eReady = Cued
            Loaded = Cued
            ePositionNotification = PositionNotification
        End Enum

        Public Enum ActionSourceEnum
            Unknown = 0
            ApplicationCode = 1
            Playback = 2
            User = 3
            ''' <summary>
            ''' A request of the media service (the web or a remote control).
            ''' </summary>
            MediaService = 4
            ApplicationCommand = ApplicationCode
            eManual = User
            UserAction = User
        End Enum

        <DataMember> Public Property PlayerReference As Integer

        <DataMember> Public Property Action As ActionEnum

        <DataMember> Public Property ActionSource As ActionSourceEnum

        <DataMember> Public Property MediaItem As MediaItem

        <DataMember> Public Property Position As TimeSpan

        ''' <summary>
        ''' For PositionNotification: the notification's NotifyReference and UserData.
        ''' </summary>
        <DataMember> Public Property NotifyReference As Long

        <DataMember> Public Property UserData As Long

        ''' <summary>
        ''' The position notification's UserData, which the playout program gives as a media id to play.
        ''' </summary>
        Public ReadOnly Property NewValue2 As Long
            Get
                Return UserData
            End Get
        End Property

        ''' <summary>
        ''' Set by a PreviewAction handler that has dealt with the action: the player then
        ''' doesn't carry it out.
        ''' </summary>
        <DataMember> Public Property Handled As Boolean

        Public Overrides Function ToString() As String
            Return $"Player {PlayerReference} {Action} ({ActionSource}) at {Position}: {MediaItem}"
        End Function

    End Class

End Class
