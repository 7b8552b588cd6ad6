Imports GaldeLio.MyriadPlayoutCore5
Imports Xunit

''' <summary>
''' The audio monitor tile's meters and its silence: a silence starts after SilenceLengthStart
''' below the threshold and ends after SilenceLengthEnd above it; shorter spells change nothing.
''' </summary>
Public Class AudioLevelMonitorTests

    ''' <summary>
    ''' Levels carry explicit timestamps relative to this base, so the silence timing is tested
    ''' without a real clock.
    ''' </summary>
    Private ReadOnly T0 As New Date(2026, 1, 1)

    <Fact>
    Public Sub MeterAndZoneFollowTheDisplayRangeAndThresholds()
        Dim m As New AudioLevelMonitor
        ' The three points 20 → 0, 70 → 0.5 and 120 → 1 fit a linear range from 20 to 120, since
        ' (70 − 20) / 100 = 0.5, and values outside it are held at the ends.
        Assert.Equal(0, m.MeterFraction(20))
        Assert.Equal(0.5, m.MeterFraction(70), 6)
        Assert.Equal(1, m.MeterFraction(120))
        ' 44 is Normal, 45 is Warning and 60 is Danger, so each threshold value already belongs to
        ' the higher zone.
        Assert.Equal(AudioLevelMonitor.LevelZoneEnum.Normal, m.Zone(44))
        Assert.Equal(AudioLevelMonitor.LevelZoneEnum.Warning, m.Zone(45))
        Assert.Equal(AudioLevelMonitor.LevelZoneEnum.Danger, m.Zone(60))
    End Sub

    <Fact>
    Public Sub SilenceStartsAndEndsOnlyAfterItsLengths()
        Dim m As New AudioLevelMonitor
        Dim changes As New List(Of Boolean)
        AddHandler m.SilenceChanged, Sub(s, silent) changes.Add(silent)
        m.AddLevel(1, T0)
        m.AddLevel(1, T0.AddSeconds(7))
        ' The loud level at 7.5 s restarts the quiet run, which had lasted only 7 s and was too
        ' short; the new run from 8 s reaches 7 s at 15 s with no change, and 8 s at 16 s, which
        ' starts the silence.
        m.AddLevel(50, T0.AddSeconds(7.5))
        m.AddLevel(1, T0.AddSeconds(8))
        m.AddLevel(1, T0.AddSeconds(15))
        Assert.Empty(changes)
        m.AddLevel(1, T0.AddSeconds(16))
        Assert.True(m.IsSilent)
        ' Loud from 17 s: 1.5 s later (18.5 s) the silence still holds, and at 2 s (19 s) it ends.
        m.AddLevel(50, T0.AddSeconds(17))
        m.AddLevel(50, T0.AddSeconds(18.5))
        Assert.True(m.IsSilent)
        m.AddLevel(50, T0.AddSeconds(19))
        ' Exactly one event is raised for each change, first True and then False; the repeated
        ' quiet and loud readings add none.
        Assert.Equal({True, False}, changes)
    End Sub

End Class
