Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Draws an item's waveform from its peak file, with the item's timings marked on it; shows a
''' part of the audio (zoomed) and lets the user select (highlight) a part by dragging.
''' </summary>
Public Class WaveformDisplay
    Inherits Control

    ''' <summary>
    ''' A range given in samples, not in time; for a highlight, NumberSamples is 0 after a click
    ''' without a drag.
    ''' </summary>
    Public Class SampleRangeChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property FirstSample As Long
        Public ReadOnly Property NumberSamples As Long
        Public Sub New(firstSample As Long, numberSamples As Long)
            Me.FirstSample = firstSample
            Me.NumberSamples = numberSamples
        End Sub
    End Class

    ''' <summary>
    ''' HighlightChangedEvent is raised only on left-button release after a press in this control.
    ''' CurrentViewChangedEvent is raised when the view really changes and the caller asked for
    ''' notification.
    ''' </summary>
    Public Event HighlightChangedEvent(sender As WaveformDisplay, e As SampleRangeChangedEventArgs)
    Public Event CurrentViewChangedEvent(sender As WaveformDisplay, e As SampleRangeChangedEventArgs)

    ''' <summary>
    ''' All the sample arithmetic and clamping lives in _View; this control only turns pixels into
    ''' samples and draws.
    ''' </summary>
    Private ReadOnly _View As New WaveformView
    ''' <summary>
    ''' -1 means no drag is under way. Otherwise this is the anchor sample where the left button
    ''' went down; SampleAt never returns a negative value.
    ''' </summary>
    Private _DragFrom As Long = -1

    Public Sub New()
        Focusable = True
    End Sub

    Public Property MediaItem As MediaItem

    Private _PeakFile As PeakFile
    Public Property PeakFile As PeakFile
        Get
            Return _PeakFile
        End Get
        Set(value As PeakFile)
            _PeakFile = value
            ' A peak file of a different length resets the view to the whole audio and clears the
            ' selection; one of the same length keeps both.
            UpdateDisplay(True)
        End Set
    End Property

    ''' <summary>
    ''' Redraws; with refresh, first takes the peak file's length again (a new length shows all of it).
    ''' </summary>
    Public Sub UpdateDisplay(refresh As Boolean)
        ' With no peak file the total is 0. SetTotalSamples returns True only when the length
        ' differs, and the event is then always raised, whatever the caller wanted.
        If refresh AndAlso _View.SetTotalSamples(If(_PeakFile?.CurrentHeader.AudioNumberSamples, 0)) Then ViewChanged(True)
        InvalidateVisual()
    End Sub

    Public Sub SetCurrentView(start As Long, length As Long, notify As Boolean)
        ' SetView clamps the request to the audio, so the event fires only if the clamped result
        ' differs from the current view.
        If _View.SetView(start, length) Then ViewChanged(notify)
    End Sub

    Public Sub ZoomIn(notify As Boolean)
        If _View.ZoomIn() Then ViewChanged(notify)
    End Sub

    Public Sub ZoomOut(notify As Boolean)
        If _View.ZoomOut() Then ViewChanged(notify)
    End Sub

    Public Sub ZoomToSelection(notify As Boolean)
        If _View.ZoomToSelection() Then ViewChanged(notify)
    End Sub

    Public Sub ZoomToSelectionStart(notify As Boolean)
        If _View.ZoomToSelectionStart() Then ViewChanged(notify)
    End Sub

    Public Sub ZoomToSelectionEnd(notify As Boolean)
        If _View.ZoomToSelectionEnd() Then ViewChanged(notify)
    End Sub

    ''' <summary>
    ''' Every view change goes through here, so the redraw and the event always happen together.
    ''' </summary>
    Private Sub ViewChanged(notify As Boolean)
        InvalidateVisual()
        If notify Then RaiseEvent CurrentViewChangedEvent(Me, New SampleRangeChangedEventArgs(_View.ViewStart, _View.ViewLength))
    End Sub

    Public ReadOnly Property CanZoomIn As Boolean
        Get
            Return _View.CanZoomIn
        End Get
    End Property

    Public ReadOnly Property CanZoomOut As Boolean
        Get
            Return _View.CanZoomOut
        End Get
    End Property

    Public ReadOnly Property HighlightFirstSample As Long
        Get
            Return _View.SelectionStart
        End Get
    End Property

    Public ReadOnly Property HighlightStartTime As TimeSpan
        Get
            Return TimeOf(_View.SelectionStart)
        End Get
    End Property

    Public ReadOnly Property HighlightLength As TimeSpan
        Get
            Return TimeOf(_View.SelectionLength)
        End Get
    End Property

    Public ReadOnly Property CurrentViewStart As TimeSpan
        Get
            Return TimeOf(_View.ViewStart)
        End Get
    End Property

    Private ReadOnly Property SampleRate As Integer
        Get
            Return If(_PeakFile?.CurrentHeader.SampleRate, 0)
        End Get
    End Property

    Private Function TimeOf(samples As Long) As TimeSpan
        ' For example, 441000 samples at 44100 Hz give 10 s; without a peak file, or at a rate of
        ' 0, every time is zero.
        Return If(SampleRate > 0, TimeSpan.FromSeconds(samples / SampleRate), TimeSpan.Zero)
    End Function

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        ' The sample under the cursor becomes the drag anchor; SampleAt clamps it to 0 through
        ' TotalSamples.
        _DragFrom = _View.SampleAt(e.GetPosition(Me).X, ActualWidth)
        ' Capturing the mouse keeps moves and the release arriving even when the pointer leaves
        ' the control.
        CaptureMouse()
        ' A click alone collapses the selection to zero length at the anchor; the event waits for
        ' the release.
        _View.SetSelection(_DragFrom, 0)
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _DragFrom < 0 Then Return
        ' Dragging left gives a negative length, which SetSelection flips. For example, an anchor
        ' at 5000 and the mouse at 3000 give SetSelection(5000, -2000), which becomes a start of
        ' 3000 and a length of 2000.
        If _View.SetSelection(_DragFrom, _View.SampleAt(e.GetPosition(Me).X, ActualWidth) - _DragFrom) Then InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        If _DragFrom < 0 Then Return
        ' Cleared before the event, so later moves no longer change the selection.
        _DragFrom = -1
        ReleaseMouseCapture()
        HighlightChanged()
    End Sub

    Private Sub HighlightChanged()
        InvalidateVisual()
        RaiseEvent HighlightChangedEvent(Me, New SampleRangeChangedEventArgs(_View.SelectionStart, _View.SelectionLength))
    End Sub

    Protected Overrides Sub OnRender(dc As DrawingContext)
        Dim w = ActualWidth, h = ActualHeight, mid = h / 2
        dc.DrawRectangle(If(Background, Brushes.Black), Nothing, New Rect(0, 0, w, h))
        ' With no peak file, or an empty view, only the background is drawn.
        If _PeakFile Is Nothing OrElse _View.ViewLength <= 0 Then Return
        Dim header = _PeakFile.CurrentHeader, peaks = _PeakFile.Peaks
        Dim wave As New Pen(Brushes.DeepSkyBlue, 1)
        For x = 0 To CInt(w) - 1
            ' Pixel column x covers the samples from SampleAt(x) to SampleAt(x + 1), and dividing
            ' by SamplesPerPeak gives peak indexes. For example, 441000 samples across 441 px at
            ' 256 samples per peak gives column 10 the samples 10000 to 11000, which are peaks 39
            ' to 42. The Max(…, 1) guards against a zero SamplesPerPeak.
            Dim first = CInt(_View.SampleAt(x, w) \ Math.Max(header.SamplesPerPeak, 1))
            ' Clamped to the last peak, because SampleAt can return TotalSamples at the right
            ' edge.
            Dim last = Math.Min(CInt(_View.SampleAt(x + 1, w) \ Math.Max(header.SamplesPerPeak, 1)), peaks.Count - 1)
            Dim peak As Integer = 0
            ' When zoomed in, a column can be narrower than one peak, so last may equal or precede
            ' first; Max makes the loop still read peak first.
            For p = first To Math.Max(first, last)
                ' The clamp on last can leave first past the end; this check stops the read there.
                If p >= peaks.Count Then Exit For
                For Each value In peaks(p)
                    peak = Math.Max(peak, CInt(value))
                Next
            Next
            ' Scaled so a peak of 32767 fills half the height each way. For example, with mid 50,
            ' a peak of 16384 gives y of about 25.
            Dim y = peak / 32767.0 * mid
            ' The 0.5 offset puts the 1 px line on the pixel's centre, so it is not blurred across
            ' two columns.
            dc.DrawLine(wave, New Point(x + 0.5, mid - y), New Point(x + 0.5, mid + y))
        Next
        If _View.SelectionLength > 0 Then
            Dim x0 = _View.XOf(_View.SelectionStart, w), x1 = _View.XOf(_View.SelectionStart + _View.SelectionLength, w)
            ' White at alpha 80, so the waveform shows through the highlight.
            dc.DrawRectangle(New SolidColorBrush(Color.FromArgb(80, 255, 255, 255)), Nothing, New Rect(New Point(x0, 0), New Point(x1, h)))
        End If
        ' Timings are in time, so markers need a sample rate to be placed.
        If MediaItem Is Nothing OrElse SampleRate <= 0 Then Return
        With MediaItem
            DrawMarker(dc, .Intro?.Start, MyriadTimingColors.IntroWinforms, w, h)
            DrawMarker(dc, .Intro?.Middle, MyriadTimingColors.IntroMidWinforms, w, h)
            DrawMarker(dc, .Intro?.End, MyriadTimingColors.IntroWinforms, w, h)
            DrawMarker(dc, .Extro?.Start, MyriadTimingColors.ExtroWinforms, w, h)
            ' A hook is marked only when it has a length.
            If .Hook IsNot Nothing AndAlso .Hook.HasLength Then
                DrawMarker(dc, .Hook.Start, MyriadTimingColors.HookWinforms, w, h)
                DrawMarker(dc, .Hook.End, MyriadTimingColors.HookWinforms, w, h)
            End If
            For Each l In .Loops
                DrawMarker(dc, l.Start, MyriadTimingColors.LoopInfoWinforms, w, h)
                DrawMarker(dc, l.End, MyriadTimingColors.LoopInfoWinforms, w, h)
            Next
        End With
    End Sub

    Private Sub DrawMarker(dc As DrawingContext, time As TimeSpan?, c As System.Drawing.Color, w As Double, h As Double)
        If time Is Nothing Then Return
        ' Time becomes a sample, then an x position. For example, 2.5 s at 44100 Hz is sample
        ' 110250.
        Dim x = _View.XOf(CLng(time.Value.TotalSeconds * SampleRate), w)
        ' Markers outside the current view are skipped.
        If x < 0 OrElse x > w Then Return
        ' The System.Drawing colour is copied channel by channel into a WPF colour.
        dc.DrawLine(New Pen(New SolidColorBrush(Color.FromArgb(c.A, c.R, c.G, c.B)), 1), New Point(x, 0), New Point(x, h))
    End Sub
End Class
