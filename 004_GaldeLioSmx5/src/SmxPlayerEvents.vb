''' <summary>
''' The audio source has been successfully opened.
''' </summary>
''' <remarks>The audio is not queued for playing, just open.</remarks>
Public NotInheritable Class SmxPlayerOpenedEventArgs
    Inherits EventArgs

    Private _Duration As TimeSpan
    Public ReadOnly Property Duration As TimeSpan
        Get
            Return _Duration
        End Get
    End Property

    Private _Source As String
    Public ReadOnly Property Source As String
        Get
            Return _Source
        End Get
    End Property

    ''' <summary>
    ''' Values are stored as given, with no check for a null source or a negative duration.
    ''' </summary>
    Sub New(audioSource As String, duration As TimeSpan)
        _Source = audioSource
        _Duration = duration
    End Sub

End Class

''' <summary>
''' The audio player state is playback position ready (how full the buffer is)
''' </summary>
''' <remarks>The audio is not playing, just ready</remarks>
Public NotInheritable Class SmxPlayerCuedEventArgs
    Inherits EventArgs

End Class

''' <summary>
''' The player has successfully been started and is playing
''' </summary>
Public NotInheritable Class SmxPlayerStartedEventArgs
    Inherits EventArgs

End Class

''' <summary>
''' The player has been stopped (not paused) and is no longer playing.  The player state is a prepared state (ready to play from beginning).
''' </summary>
Public NotInheritable Class SmxPlayerStoppedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Time actually played before the stop, as passed in by the raiser.
    ''' </summary>
    Private _PlayedDuration As TimeSpan
    Public ReadOnly Property PlayedDuration As TimeSpan
        Get
            Return _PlayedDuration
        End Get
    End Property

    Sub New(durationPlayed As TimeSpan)
        _PlayedDuration = durationPlayed
    End Sub

End Class

''' <summary>
''' The player has been paused and is not playing.  The player state is a prepared paused state.
''' </summary>
Public NotInheritable Class SmxPlayerPausedEventArgs
    Inherits EventArgs

End Class

''' <summary>
''' The player has been closed and no longer has an audio source loaded
''' </summary>
Public NotInheritable Class SmxPlayerClosedEventArgs
    Inherits EventArgs

End Class

''' <summary>
''' The player normal play of the audio has encountered the end of the file.  If there are more files queued and Gapless play is enabled then the next file will be automatically opened and played after this event.  Otherwise the player will stop.
''' </summary>
Public NotInheritable Class SmxPlayerAudioEndReachedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Reason and description are passed in separately, and the description is not derived from
    ''' Reason here.
    ''' </summary>
    Private _Reason As SmxTypes.AudioEndReachedReasonEnum
    Public ReadOnly Property Reason As SmxTypes.AudioEndReachedReasonEnum
        Get
            Return _Reason
        End Get
    End Property

    Private _ReasonDescription As String
    Public ReadOnly Property ReasonDescription As String
        Get
            Return _ReasonDescription
        End Get
    End Property

    Private _PlayedDuration As TimeSpan
    Public ReadOnly Property PlayedDuration As TimeSpan
        Get
            Return _PlayedDuration
        End Get
    End Property

    Sub New(reason As SmxTypes.AudioEndReachedReasonEnum, reasonDescription As String, playedDuration As TimeSpan)
        _Reason = reason
        _ReasonDescription = reasonDescription
        _PlayedDuration = playedDuration
    End Sub

End Class

''' <summary>
''' The player has started playing back a loop
''' </summary>
Public NotInheritable Class SmxLoopStartedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Both loop event classes carry this reference, so started and ended events for one loop can
    ''' be paired by it.
    ''' </summary>
    Private _LoopReference As Long
    Public ReadOnly Property LoopReference As Long
        Get
            Return _LoopReference
        End Get
    End Property

    Private _ClockPosition As TimeSpan
    Public ReadOnly Property ClockPosition As TimeSpan
        Get
            Return _ClockPosition
        End Get
    End Property

    ''' <summary>
    ''' Repeats finished at the moment the event was raised.
    ''' </summary>
    Private _RepeatsCompleted As Long
    Public ReadOnly Property RepeatsCompleted As Long
        Get
            Return _RepeatsCompleted
        End Get
    End Property

    Sub New(reference As Long, position As TimeSpan, repeatsDone As Long)
        _LoopReference = reference
        _ClockPosition = position
        _RepeatsCompleted = repeatsDone
    End Sub

End Class

''' <summary>
''' A player loop has been exited
''' </summary>
Public NotInheritable Class SmxLoopEndedEventArgs
    Inherits EventArgs

    Private _LoopReference As Long
    Public ReadOnly Property LoopReference As Long
        Get
            Return _LoopReference
        End Get
    End Property

    Private _ClockPosition As TimeSpan
    Public ReadOnly Property ClockPosition As TimeSpan
        Get
            Return _ClockPosition
        End Get
    End Property

    Private _RepeatsCompleted As Long
    Public ReadOnly Property RepeatsCompleted As Long
        Get
            Return _RepeatsCompleted
        End Get
    End Property

    ''' <summary>
    ''' This is a public field, unlike the read-only properties, so a handler can change it after
    ''' construction.
    ''' </summary>
    Public LoopExitType As Smx.LoopExitedType

    Sub New(reference As Long, position As TimeSpan, repeatsDone As Long, exitType As Smx.LoopExitedType)
        _LoopReference = reference
        _ClockPosition = position
        _RepeatsCompleted = repeatsDone
        LoopExitType = exitType
    End Sub

End Class

''' <summary>
''' The player streaming connection has started (if a stream cannot be connected before the connect timeout the connect ended due to timeout event will be raised)
''' </summary>
Public NotInheritable Class SmxConnectStartedEventArgs
    Inherits EventArgs

End Class

''' <summary>
''' The player streaming connection has ended (if the connect fails or gets connected to correctly)
''' Last event prior to buffering start or buffering ended events
''' </summary>
Public NotInheritable Class SmxConnectEndedEventArgs
    Inherits EventArgs

End Class

''' <summary>
''' The player has started buffering
''' </summary>
Public NotInheritable Class SmxBufferingStartedEventArgs
    Inherits EventArgs

End Class

''' <summary>
''' The player has ended buffering
''' </summary>
Public NotInheritable Class SmxBufferingEndedEventArgs
    Inherits EventArgs

End Class

''' <summary>
''' The audio player has seeked to a new position
''' </summary>
Public NotInheritable Class SmxPlayerSeekedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' OldPosition is where playback was before the seek, and NewPosition is where it moved to.
    ''' Both are captured at construction.
    ''' </summary>
    Private _OldPosition As TimeSpan
    Public ReadOnly Property OldPosition As TimeSpan
        Get
            Return _OldPosition
        End Get
    End Property

    Private _NewPosition As TimeSpan
    Public ReadOnly Property NewPosition As TimeSpan
        Get
            Return _NewPosition
        End Get
    End Property

    ''' <summary>
    ''' Positions are stored unchanged, so OldPosition may be greater than NewPosition for a
    ''' backward seek.
    ''' </summary>
    Sub New(fromPosition As TimeSpan, toPosition As TimeSpan)
        _OldPosition = fromPosition
        _NewPosition = toPosition
    End Sub

End Class
