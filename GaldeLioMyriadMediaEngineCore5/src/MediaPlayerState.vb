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
    ''' <remarks>NotReady is a remote player whose engine host can't be reached.</remarks>
    <Flags>
    Public Enum StatusEnum
        Idle = 1
        Cued = 2
        Playing = 4
        Paused = 8
        NotReady = 16
        ''' <summary>
        ''' Opening the item's audio, before it is cued.
        ''' </summary>
        Loading = 32
        Stopped = Idle Or Cued
        Running = Playing Or Paused
    End Enum

    Public Enum SegmentTypeEnum
        None = 0
        Intro = 1
        Hook = 2
        Extro = 3
    End Enum

    ''' <summary>
    ''' Where the position is in the item's timings: before its intro, in it, after it, or in the
    ''' extro.
    ''' </summary>
    Public Enum CurrentSectionEnum
        None = 0
        PreIntro = 1
        Intro = 2
        PostIntro = 3
        Extro = 4
        ''' <summary>
        ''' The item ducked under the next one in a segue; this engine segues without ducking.
        ''' </summary>
        SegueDucking = 5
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

    ''' <summary>
    ''' Set while the player closes its item, until the Closed action has been raised.
    ''' </summary>
    <DataMember> Public Property ClosingInProgress As Boolean

    <DataMember> Public Property SegmentType As SegmentTypeEnum

    <DataMember> Public Property PlayedTimeActual As TimeSpan

    <DataMember> Public Property RemainingTimeActual As TimeSpan

    <DataMember> Public Property OverallPercentPlayedActual As Double

    ''' <summary>
    ''' The loop being played, or Nothing.
    ''' </summary>
    <DataMember> Public Property ActiveLoop As MediaLoopTiming

    Public ReadOnly Property IsPlaying As Boolean
        Get
            Return Status = StatusEnum.Playing
        End Get
    End Property

    Public ReadOnly Property HasContent As Boolean
        Get
            Return MediaItem IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property CurrentSection As CurrentSectionEnum
        Get
            Dim item = MediaItem
            If item Is Nothing OrElse item.Intro Is Nothing OrElse item.Extro Is Nothing Then Return CurrentSectionEnum.None
            Dim position = PlayedTimeActual
            If item.Extro.HasLength AndAlso position >= item.Extro.Start Then Return CurrentSectionEnum.Extro
            If Not item.Intro.HasLength OrElse position >= item.Intro.End Then Return CurrentSectionEnum.PostIntro
            Return If(position < item.Intro.Start, CurrentSectionEnum.PreIntro, CurrentSectionEnum.Intro)
        End Get
    End Property

    Public ReadOnly Property HasActiveLoop As Boolean
        Get
            Return ActiveLoop IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The time until the item's extro starts (until its end when it has no extro); zero once
    ''' the extro has been reached.
    ''' </summary>
    Public ReadOnly Property RemainingTimeToExtro As TimeSpan
        Get
            Dim extro = MediaItem?.Extro
            If extro Is Nothing OrElse Not extro.HasLength Then Return RemainingTimeActual
            Return If(extro.Start > PlayedTimeActual, extro.Start - PlayedTimeActual, TimeSpan.Zero)
        End Get
    End Property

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
