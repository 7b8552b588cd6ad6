Imports System.ComponentModel

''' <summary>
''' The media editor's timing rules, and its waveform's view arithmetic.
''' </summary>
Public Class MediaTimingEditorTests

    ''' <summary>
    ''' Short helper so the timing values read as plain seconds.
    ''' </summary>
    Private Shared Function S(seconds As Double) As TimeSpan
        Return TimeSpan.FromSeconds(seconds)
    End Function

    Private Shared Function Intro(overall As MediaTiming) As MediaTimingEditor
        ' Every editor here edits an intro running 20 to 30 s with its middle at 25 s, held within
        ' the given overall timing.
        Return New MediaTimingEditor(New MediaTiming(S(20), S(30)) With {.Middle = S(25)}, MediaItemTimingPointsEnum.Intro, overall)
    End Function

    <Fact>
    Public Sub ValuesStayWithinTheOverallLengthInOrder()
        Dim editor = Intro(New MediaTiming(S(10), S(100)))
        Dim t = editor.Timing
        ' t is the same object the editor changes, so reading it shows each clamp: 5 s is raised
        ' to the overall start of 10 s, and 150 s is lowered to the end of 100 s.
        editor.Start = S(5)
        Assert.Equal(S(10), t.Start)
        editor.End = S(150)
        Assert.Equal(S(100), t.End)
        ' A start past the end takes the end with it, and the middle stays between them.
        editor.Start = S(60)
        editor.End = S(80)
        editor.Start = S(90)
        Assert.Equal({S(90), S(90), S(90)}, {t.Start, t.Middle, t.End})
        ' An end before the start takes the start with it.
        editor.End = S(40)
        Assert.Equal({S(40), S(40)}, {t.Start, t.End})
        ' From a start of 40 s, a length of 500 s would end at 540 s; the end stops at 100 s, so
        ' the length becomes 60 s.
        editor.Length = S(500)
        Assert.Equal({S(40), S(100), S(60)}, {t.Start, t.End, t.Length})
        ' A middle of 200 s is lowered to the end at 100 s.
        editor.Middle = S(200)
        Assert.Equal(S(100), t.Middle)
    End Sub

    <Fact>
    Public Sub ChangesMadeOnTheTimingAreKeptInRangeAndReported()
        Dim editor = Intro(New MediaTiming(S(10), S(100)))
        Dim changes As New List(Of String)
        AddHandler editor.TimingChangedEvent, Sub(sender, e) changes.Add(e.PropertyName)
        ' A middle of 5 s is below the start of 20 s and is raised to 20; this produces two
        ' "middle" notifications.
        editor.Timing.Middle = S(5)
        Assert.Equal(S(20), editor.Timing.Middle)
        Assert.Equal({"middle", "middle"}, changes)
        changes.Clear()
        ' A start of 35 s passes both the end (30 s) and the middle (25 s), which move to 35 s,
        ' and the notifications come in the order end, middle, start.
        editor.Timing.Start = S(35)
        Assert.Equal({S(35), S(35)}, {editor.Timing.End, editor.Timing.Middle})
        Assert.Equal({"end", "middle", "start"}, changes)
    End Sub

    <Fact>
    Public Sub ShorterOverallLengthPullsTheTimingIn()
        Dim overall = New MediaTiming(S(0), S(100))
        Dim editor = New MediaTimingEditor(New MediaTiming(S(90), S(95)), MediaItemTimingPointsEnum.ExtroStart, overall)
        ' Changing the overall timing alone, with no call on the editor, pulls the 90–95 s extro
        ' to 80–80 s.
        overall.End = S(80)
        Assert.Equal({S(80), S(80)}, {editor.Timing.Start, editor.Timing.End})
        ' Only the intro keeps a middle.
        Assert.Equal(TimeSpan.Zero, editor.Timing.Middle)
    End Sub

    <Fact>
    Public Sub WaveformZoomKeepsTheViewInsideTheAudio()
        Dim view As New WaveformView
        ' 10000 samples are all in view at first, so there is nothing to zoom out to.
        view.SetTotalSamples(10000)
        Assert.False(view.CanZoomOut)
        ' Zooming in halves the length to 5000 about the centre, so the view starts at 2500.
        Assert.True(view.ZoomIn())
        Assert.Equal({2500L, 5000L}, {view.ViewStart, view.ViewLength})
        ' A start of −300 is moved up to 0, and the length of 1000 is kept.
        view.SetView(-300, 1000)
        Assert.Equal({0L, 1000L}, {view.ViewStart, view.ViewLength})
        ' Zooming out doubles the length to 2000, and the start stays at 0 instead of going below
        ' it.
        Assert.True(view.ZoomOut())
        Assert.Equal({0L, 2000L}, {view.ViewStart, view.ViewLength})
        ' A length of 20 is widened to MinimumViewSamples, and the start moves back to 9900 so the
        ' view ends within the 10000 samples.
        view.SetView(9990, 20)
        Assert.Equal({9900L, WaveformView.MinimumViewSamples}, {view.ViewStart, view.ViewLength})
        Assert.False(view.CanZoomIn)
    End Sub

    <Fact>
    Public Sub WaveformSelectionAndZoomToIt()
        Dim view As New WaveformView
        view.SetTotalSamples(10000)
        ' Dragged leftwards from 6000 to 4000.
        view.SetSelection(6000, -2000)
        Assert.Equal({4000L, 2000L}, {view.SelectionStart, view.SelectionLength})
        ' x = 50 of a width of 100 is halfway across the 0–10000 view, which gives sample 5000.
        Assert.Equal(5000L, view.SampleAt(50, 100))
        view.ZoomToSelection()
        Assert.Equal({4000L, 2000L}, {view.ViewStart, view.ViewLength})
        ' The end, inside the view: half as wide about it; then the start, now outside: as wide.
        view.ZoomToSelectionEnd()
        Assert.Equal({5500L, 1000L}, {view.ViewStart, view.ViewLength})
        view.ZoomToSelectionStart()
        Assert.Equal({3500L, 1000L}, {view.ViewStart, view.ViewLength})
        ' Shrinking the audio to 500 samples returns True, resets the view to the whole 0–500 and
        ' clears the selection.
        Assert.True(view.SetTotalSamples(500))
        Assert.Equal({0L, 500L, 0L}, {view.ViewStart, view.ViewLength, view.SelectionLength})
    End Sub

End Class
