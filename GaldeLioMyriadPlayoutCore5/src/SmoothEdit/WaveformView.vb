''' <summary>
''' The sample arithmetic of a waveform display: the part of the audio in view and the selected
''' part, kept within the audio's samples.
''' </summary>
Public Class WaveformView
    ''' <summary>
    ''' The narrowest view zooming in reaches.
    ''' </summary>
    Public Const MinimumViewSamples As Long = 100

    Public ReadOnly Property TotalSamples As Long
    Public ReadOnly Property ViewStart As Long
    Public ReadOnly Property ViewLength As Long
    Public ReadOnly Property SelectionStart As Long
    Public ReadOnly Property SelectionLength As Long

    ''' <summary>
    ''' For new audio: the whole of it in view and nothing selected. Returns whether it changed.
    ''' </summary>
    Public Function SetTotalSamples(total As Long) As Boolean
        If total = _TotalSamples Then Return False
        _TotalSamples = Math.Max(total, 0)
        _ViewStart = 0
        _ViewLength = _TotalSamples
        _SelectionStart = 0
        _SelectionLength = 0
        Return True
    End Function

    ''' <summary>
    ''' Views the samples from start, length long (no narrower than MinimumViewSamples, no wider
    ''' than the audio, and moved to lie inside it). Returns whether the view changed.
    ''' </summary>
    Public Function SetView(start As Long, length As Long) As Boolean
        length = Math.Max(Math.Min(length, _TotalSamples), Math.Min(MinimumViewSamples, _TotalSamples))
        start = Math.Max(Math.Min(start, _TotalSamples - length), 0)
        If start = _ViewStart AndAlso length = _ViewLength Then Return False
        _ViewStart = start
        _ViewLength = length
        Return True
    End Function

    Public Function SetSelection(start As Long, length As Long) As Boolean
        If length < 0 Then
            start += length
            length = -length
        End If
        start = Math.Max(Math.Min(start, _TotalSamples), 0)
        length = Math.Min(length, _TotalSamples - start)
        If start = _SelectionStart AndAlso length = _SelectionLength Then Return False
        _SelectionStart = start
        _SelectionLength = length
        Return True
    End Function

    Public ReadOnly Property CanZoomIn As Boolean
        Get
            Return _ViewLength > MinimumViewSamples
        End Get
    End Property

    Public ReadOnly Property CanZoomOut As Boolean
        Get
            Return _ViewLength < _TotalSamples
        End Get
    End Property

    ''' <summary>
    ''' Halves the view about its centre.
    ''' </summary>
    Public Function ZoomIn() As Boolean
        Return SetView(_ViewStart + _ViewLength \ 4, _ViewLength \ 2)
    End Function

    ''' <summary>
    ''' Doubles the view about its centre.
    ''' </summary>
    Public Function ZoomOut() As Boolean
        Return SetView(_ViewStart - _ViewLength \ 2, _ViewLength * 2)
    End Function

    Public Function ZoomToSelection() As Boolean
        If _SelectionLength <= 0 Then Return False
        Return SetView(_SelectionStart, _SelectionLength)
    End Function

    Public Function ZoomToSelectionStart() As Boolean
        Return ZoomToPoint(_SelectionStart)
    End Function

    Public Function ZoomToSelectionEnd() As Boolean
        Return ZoomToPoint(_SelectionStart + _SelectionLength)
    End Function

    ''' <summary>
    ''' A point outside the view is centred in a view as wide; one inside it is centred in a view
    ''' half as wide.
    ''' </summary>
    Private Function ZoomToPoint(sample As Long) As Boolean
        Dim length = _ViewLength
        If sample >= _ViewStart AndAlso sample <= _ViewStart + _ViewLength Then length \= 2
        Return SetView(sample - length \ 2, length)
    End Function

    ''' <summary>
    ''' The sample at x of a display width wide showing the view.
    ''' </summary>
    Public Function SampleAt(x As Double, width As Double) As Long
        If width <= 0 Then Return _ViewStart
        Return Math.Max(Math.Min(_ViewStart + CLng(x / width * _ViewLength), _TotalSamples), 0)
    End Function

    ''' <summary>
    ''' Where sample lies on a display width wide showing the view.
    ''' </summary>
    Public Function XOf(sample As Long, width As Double) As Double
        If _ViewLength <= 0 Then Return 0
        Return (sample - _ViewStart) * width / _ViewLength
    End Function
End Class
