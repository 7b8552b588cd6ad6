' Stand-in for the D&R Airlite's USB control library, as 006's DRAirLite code calls it through
' NativeMethods: DRAirliteChannel.vb's SrcSelID and TrackID, and DRAirLiteMixer.vb's calls. It has
' only those members, in managed code. It simulates one console of 8 channels, all at rest (fader
' down, channel off, source A) until a test moves a fader; it keeps the track state each channel
' was told, for the test to read.

''' <summary>
''' The D&amp;R Airlite console on the USB bus.
''' </summary>
Public NotInheritable Class NativeMethods

    ''' <summary>
    ''' Which of its two sources a channel's A/B selector picks.
    ''' </summary>
    Public Enum SrcSelID
        SourceA = 0
        SourceB = 1
    End Enum

    ''' <summary>
    ''' What a channel's track lamp shows of the player on it.
    ''' </summary>
    Public Enum TrackID
        None = 0
        Cued = 1
        Playing = 2
        Ending = 3
    End Enum

    Private Const ChannelCount As Integer = 8

    Private Shared ReadOnly _Lock As New Object
    Private Shared _IsOpen As Boolean
    Private Shared ReadOnly _FaderUp(ChannelCount - 1) As Boolean
    Private Shared ReadOnly _ChannelOn(ChannelCount - 1) As Boolean
    Private Shared ReadOnly _Source(ChannelCount - 1) As SrcSelID
    Private Shared ReadOnly _Track(ChannelCount - 1) As TrackID

    ''' <summary>
    ''' Opens the console at this index of the USB bus; there is one, at 0.
    ''' </summary>
    Public Shared Function OpenDevice(deviceIndex As Integer) As Boolean
        SyncLock _Lock
            _IsOpen = (deviceIndex = 0)
            Return _IsOpen
        End SyncLock
    End Function

    Public Shared Sub CloseDevice()
        SyncLock _Lock
            _IsOpen = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads a channel: its fader up, its ON key lit, its source. False when the console is not open
    ''' or has no such channel.
    ''' </summary>
    Public Shared Function GetChannelState(channel As Integer, ByRef faderUp As Boolean, ByRef channelOn As Boolean, ByRef source As SrcSelID) As Boolean
        SyncLock _Lock
            If Not _IsOpen OrElse channel < 0 OrElse channel >= ChannelCount Then Return False
            faderUp = _FaderUp(channel)
            channelOn = _ChannelOn(channel)
            source = _Source(channel)
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Sets a channel's track lamp. False when the console is not open or has no such channel.
    ''' </summary>
    Public Shared Function SetTrack(channel As Integer, track As TrackID) As Boolean
        SyncLock _Lock
            If Not _IsOpen OrElse channel < 0 OrElse channel >= ChannelCount Then Return False
            _Track(channel) = track
            Return True
        End SyncLock
    End Function

#Region "The console's side, for tests"

    ''' <summary>
    ''' Moves a channel's fader up (open) or down.
    ''' </summary>
    Public Shared Sub SetFader(channel As Integer, up As Boolean)
        SyncLock _Lock
            _FaderUp(channel) = up
        End SyncLock
    End Sub

    ''' <summary>
    ''' The track lamp a channel was last told.
    ''' </summary>
    Public Shared Function GetTrack(channel As Integer) As TrackID
        SyncLock _Lock
            Return _Track(channel)
        End SyncLock
    End Function

#End Region

End Class
