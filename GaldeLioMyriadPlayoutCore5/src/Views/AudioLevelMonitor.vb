''' <summary>
''' What an audio monitor's meters show of its levels (0 to 100, as the monitor's settings):
''' the share of the meter, the zone, and whether the audio has gone silent.
''' </summary>
Public Class AudioLevelMonitor

    Public Enum LevelZoneEnum
        Normal = 0
        Warning = 1
        Danger = 2
    End Enum

    ''' <summary>
    ''' The silence started (isSilent) or ended.
    ''' </summary>
    Public Event SilenceChanged(sender As AudioLevelMonitor, isSilent As Boolean)

    Public Property MinimumDisplayLevel As Double = 40
    Public Property MaximumDisplayLevel As Double = 100
    Public Property WarningThreshold As Double = 45
    Public Property DangerThreshold As Double = 60
    Public Property SilenceThreshold As Double = 5
    Public Property SilenceLengthStart As TimeSpan = TimeSpan.FromSeconds(8)
    Public Property SilenceLengthEnd As TimeSpan = TimeSpan.FromSeconds(2)

    Public ReadOnly Property IsSilent As Boolean

    Private _ChangeSince As Date?

    ''' <summary>
    ''' The share (0 to 1) of the meter the level fills, from MinimumDisplayLevel to MaximumDisplayLevel.
    ''' </summary>
    Public Function MeterFraction(level As Double) As Double
        Return Math.Max(0, Math.Min(1, (level - MinimumDisplayLevel) / (MaximumDisplayLevel - MinimumDisplayLevel)))
    End Function

    Public Function Zone(level As Double) As LevelZoneEnum
        If level >= DangerThreshold Then Return LevelZoneEnum.Danger
        Return If(level >= WarningThreshold, LevelZoneEnum.Warning, LevelZoneEnum.Normal)
    End Function

    ''' <summary>
    ''' Takes the loudest channel's level at the time: below SilenceThreshold for
    ''' SilenceLengthStart starts a silence, above it for SilenceLengthEnd ends it.
    ''' </summary>
    Public Sub AddLevel(level As Double, time As Date)
        Dim quiet As Boolean = level < SilenceThreshold
        If quiet = IsSilent Then
            _ChangeSince = Nothing
            Return
        End If
        If _ChangeSince Is Nothing Then _ChangeSince = time
        If time - _ChangeSince.Value < If(quiet, SilenceLengthStart, SilenceLengthEnd) Then Return
        _IsSilent = quiet
        _ChangeSince = Nothing
        RaiseEvent SilenceChanged(Me, quiet)
    End Sub

End Class
