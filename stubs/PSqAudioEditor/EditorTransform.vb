' Stand-in for the effects of the ActiveX audio editor (PSqAUDIOEDITOR2Lib's Transform object). Each works on
' the selection, or on all the audio when nothing is selected, channel by channel, as one step of undo.
' Levels are percentages of the original (or of full scale) unless named in dB (below full scale);
' times are in milliseconds.

Namespace PSqAUDIOEDITOR2Lib

    Public Class EditorTransform

        Private ReadOnly _Editor As AudioEditor2

        Friend Sub New(editor As AudioEditor2)
            _Editor = editor
        End Sub

        ''' <summary>
        ''' Whether an effect that keeps the length fades in from the original and back out over
        ''' SmoothTime, so that its edges do not click.
        ''' </summary>
        Public Property SmoothEnabled As Boolean = True
        Public Property SmoothTime As Integer = 3

        Private ReadOnly Property Rate As Integer
            Get
                Return _Editor.Rate
            End Get
        End Property

        ''' <summary>
        ''' Runs effect (on one channel's samples, which it may change, and the channel's number) on
        ''' every channel of the range, and puts the results in its place.
        ''' </summary>
        Private Sub Apply(effect As Func(Of Single(), Integer, Single()))
            Dim start, finish As Integer
            _Editor.GetRange(start, finish)
            Dim channels As Integer = _Editor.Channels
            _Editor.Operate(
                Sub()
                    Dim results(channels - 1)() As Single
                    For channel As Integer = 0 To channels - 1
                        Dim original As Single() = _Editor.GetChannel(channel, start, finish)
                        results(channel) = effect(CType(original.Clone(), Single()), channel)
                        If SmoothEnabled AndAlso results(channel).Length = original.Length Then Smooth(original, results(channel))
                        _Editor.OnBlockOperation((channel + 1) * 100 \ channels)
                    Next
                    Dim interleaved(results(0).Length * channels - 1) As Single
                    For i As Integer = 0 To interleaved.Length - 1
                        interleaved(i) = results(i Mod channels)(i \ channels)
                    Next
                    _Editor.Splice(start, finish, interleaved, _Editor.Position.Selected)
                End Sub)
        End Sub

        Private Sub Smooth(original As Single(), result As Single())
            Dim frames As Integer = Math.Min(result.Length \ 2, SmoothTime * Rate \ 1000)
            For k As Integer = 0 To frames - 1
                Dim t As Single = CSng(k / frames)
                result(k) = original(k) * (1 - t) + result(k) * t
                Dim j As Integer = result.Length - 1 - k
                result(j) = original(j) * (1 - t) + result(j) * t
            Next
        End Sub

        ''' <summary>
        ''' Whether each frame of the range reaches thresholdDb on some channel.
        ''' </summary>
        Private Function Loud(thresholdDb As Single) As Boolean()
            Dim start, finish As Integer
            _Editor.GetRange(start, finish)
            Dim threshold As Double = 10 ^ (thresholdDb / 20), channels As Integer = _Editor.Channels
            Dim result(finish - start - 1) As Boolean
            For frame As Integer = start To finish - 1
                For channel As Integer = 0 To channels - 1
                    If Math.Abs(_Editor.Samples(frame * channels + channel)) >= threshold Then result(frame - start) = True
                Next
            Next
            Return result
        End Function

        Private Shared Function Scale(samples As Single(), gain As Func(Of Integer, Double)) As Single()
            For i As Integer = 0 To samples.Length - 1
                samples(i) = CSng(samples(i) * gain(i))
            Next
            Return samples
        End Function

        ''' <summary>
        ''' The value at a fractional position, between the samples either side.
        ''' </summary>
        Private Shared Function At(samples As Single(), position As Double) As Single
            If position < 0 Then Return 0
            Dim i As Integer = CInt(Math.Floor(position)), t As Single = CSng(position - i)
            Return samples(i) * (1 - t) + If(t > 0, samples(i + 1) * t, 0)
        End Function

        Public Sub Silence()
            Apply(Function(samples, channel) New Single(samples.Length - 1) {})
        End Sub

        ''' <summary>
        ''' Inserts silence at the selection's start and selects it.
        ''' </summary>
        Public Sub InsertSilence(milliseconds As Single)
            Dim frames As Integer = CInt(milliseconds * Rate / 1000)
            _Editor.Operate(Sub() _Editor.Splice(_Editor.Position.StartSelect, _Editor.Position.StartSelect, New Single(frames * _Editor.Channels - 1) {}))
        End Sub

        ''' <summary>
        ''' Adds white noise (noiseType 0, the one kind made here) at levelPercent of full scale.
        ''' </summary>
        Public Sub AddNoise(noiseType As Integer, levelPercent As Single)
            Dim random As New Random
            Apply(Function(samples, channel) Array.ConvertAll(samples, Function(v) CSng(v + (random.NextDouble() * 2 - 1) * levelPercent / 100)))
        End Sub

        Public Sub Reverse()
            Apply(Function(samples, channel)
                      Array.Reverse(samples)
                      Return samples
                  End Function)
        End Sub

        Public Sub Amplify(percent As Single)
            Apply(Function(samples, channel) Scale(samples, Function(i) percent / 100))
        End Sub

        ''' <summary>
        ''' Changes the level evenly from fromPercent at the start of the range to toPercent at its end.
        ''' </summary>
        Public Sub Fade(fromPercent As Single, toPercent As Single)
            Apply(Function(samples, channel) Scale(samples, Function(i) (fromPercent + (toPercent - fromPercent) * i / Math.Max(1, samples.Length - 1)) / 100))
        End Sub

        ''' <summary>
        ''' Brings the peak to percent of full scale; with topOnly the peak is that of the positive
        ''' half of the wave.
        ''' </summary>
        Public Sub Normalize(percent As Single, topOnly As Boolean)
            Dim start, finish As Integer
            _Editor.GetRange(start, finish)
            Dim peak As Single = 0
            For i As Integer = start * _Editor.Channels To finish * _Editor.Channels - 1
                peak = Math.Max(peak, If(topOnly, _Editor.Samples(i), Math.Abs(_Editor.Samples(i))))
            Next
            If peak > 0 Then Apply(Function(samples, channel) Scale(samples, Function(i) percent / 100 / peak))
        End Sub

        ''' <summary>
        ''' Wobbles the pitch frequency times a second, through a delay swept by up to 2 ms at 100
        ''' percent; the right channel's sweep starts phase degrees on.
        ''' </summary>
        Public Sub Vibrato(percent As Integer, frequency As Integer, phase As Integer)
            Apply(Function(samples, channel) SweptDelay(samples, 1, 2 * percent / 100, frequency, phase * channel, 0, 1, 0))
        End Sub

        ''' <summary>
        ''' Mixes in the audio delayed by delayRate ms, swept by sweepDepth percent of that delay
        ''' sweepLevel / 100 times a second, at level percent, fed back at repeatLevel percent.
        ''' </summary>
        Public Sub Flanger(delayRate As Integer, level As Integer, repeatLevel As Integer, sweepDepth As Integer, sweepLevel As Integer, phase As Integer)
            Apply(Function(samples, channel) SweptDelay(samples, delayRate * (1 - sweepDepth / 100), delayRate * sweepDepth / 100, sweepLevel / 100,
                                                        phase * channel, 1, level / 100, repeatLevel / 100))
        End Sub

        ''' <summary>
        ''' As Flanger, with the longer delays a chorus takes.
        ''' </summary>
        Public Sub Chorus(delayRate As Integer, level As Integer, repeatLevel As Integer, sweepDepth As Integer, sweepLevel As Integer, phase As Integer)
            Flanger(delayRate, level, repeatLevel, sweepDepth, sweepLevel, phase)
        End Sub

        Private Function SweptDelay(samples As Single(), baseMs As Double, depthMs As Double, rateHz As Double, phaseDegrees As Integer,
                                    dry As Double, wet As Double, feedback As Double) As Single()
            Dim line(samples.Length - 1), result(samples.Length - 1) As Single
            For n As Integer = 0 To samples.Length - 1
                Dim sweep As Double = (1 + Math.Sin(2 * Math.PI * rateHz * n / Rate + phaseDegrees * Math.PI / 180)) / 2
                Dim delayed As Single = At(line, n - Math.Max(1, (baseMs + depthMs * sweep) * Rate / 1000))
                line(n) = CSng(samples(n) + feedback * delayed)
                result(n) = CSng(samples(n) * dry + delayed * wet)
            Next
            Return result
        End Function

        Public Sub Compressor(thresholdDb As Single, percent As Integer, attackMs As Integer)
            Apply(Function(samples, channel) Compand(samples, thresholdDb, percent, attackMs, True))
        End Sub

        Public Sub Expander(thresholdDb As Single, percent As Integer, attackMs As Integer)
            Apply(Function(samples, channel) Compand(samples, thresholdDb, percent, attackMs, False))
        End Sub

        ''' <summary>
        ''' Takes percent of the dB by which the level (followed over attackMs) is above the threshold
        ''' (compress) or below it (expand) off the gain.
        ''' </summary>
        Private Function Compand(samples As Single(), thresholdDb As Single, percent As Integer, attackMs As Integer, compress As Boolean) As Single()
            Dim follow As Double = Math.Exp(-1000 / (Math.Max(1, attackMs) * Rate)), envelope As Double = 0
            For n As Integer = 0 To samples.Length - 1
                envelope = follow * envelope + (1 - follow) * Math.Abs(samples(n))
                Dim level As Double = 20 * Math.Log10(envelope + 0.000000001)
                Dim beyond As Double = If(compress, level - thresholdDb, thresholdDb - level)
                If beyond > 0 Then samples(n) = CSng(samples(n) * 10 ^ (-beyond * percent / 100 / 20))
            Next
            Return samples
        End Function

        ''' <summary>
        ''' Adds an echo timeMs later at levelPercent, which repeats at repeatPercent of itself.
        ''' </summary>
        Public Sub Delay(timeMs As Integer, levelPercent As Integer, repeatPercent As Integer)
            Dim lag As Integer = Math.Max(1, timeMs * Rate \ 1000)
            Apply(Function(samples, channel)
                      Dim echo(samples.Length - 1) As Single
                      For n As Integer = lag To samples.Length - 1
                          echo(n) = samples(n - lag) + echo(n - lag) * repeatPercent / 100
                      Next
                      For n As Integer = 0 To samples.Length - 1
                          samples(n) += CSng(echo(n) * levelPercent / 100)
                      Next
                      Return samples
                  End Function)
        End Sub

        ''' <summary>
        ''' Keeps the band around centreHz that is bandwidthPercent of it wide (a second-order band-pass filter).
        ''' </summary>
        Public Sub BandPassFilter(centreHz As Single, bandwidthPercent As Single)
            Dim w0 As Double = 2 * Math.PI * centreHz / Rate, alpha As Double = Math.Sin(w0) * bandwidthPercent / 200
            Dim a0 As Double = 1 + alpha, b0 As Double = alpha / a0, a1 As Double = -2 * Math.Cos(w0) / a0, a2 As Double = (1 - alpha) / a0
            Apply(Function(samples, channel)
                      Dim x1, x2, y1, y2 As Double
                      For n As Integer = 0 To samples.Length - 1
                          Dim y As Double = b0 * (samples(n) - x2) - a1 * y1 - a2 * y2
                          x2 = x1 : x1 = samples(n) : y2 = y1 : y1 = y
                          samples(n) = CSng(y)
                      Next
                      Return samples
                  End Function)
        End Sub

        ''' <summary>
        ''' Deletes the audio below thresholdDb except attackMs before and releaseMs after a louder frame.
        ''' </summary>
        Public Sub DeleteSilence(thresholdDb As Single, attackMs As Integer, releaseMs As Integer)
            Dim isLoud As Boolean() = Loud(thresholdDb)
            Dim keep(isLoud.Length - 1) As Boolean
            Dim attack As Integer = attackMs * Rate \ 1000, release As Integer = releaseMs * Rate \ 1000
            Dim last As Integer = -release - 1
            For i As Integer = 0 To isLoud.Length - 1
                If isLoud(i) Then last = i
                keep(i) = i - last <= release
            Next
            Dim [next] As Integer = isLoud.Length + attack + 1
            For i As Integer = isLoud.Length - 1 To 0 Step -1
                If isLoud(i) Then [next] = i
                keep(i) = keep(i) OrElse [next] - i <= attack
            Next
            Apply(Function(samples, channel) samples.Where(Function(v, i) keep(i)).ToArray())
        End Sub

        ''' <summary>
        ''' Deletes the audio below thresholdDb at the start (TrimHead) or end (TrimTail) of the range,
        ''' but for marginMs next to the first or last louder frame.
        ''' </summary>
        Public Sub Trim(thresholdDb As Single, marginMs As Integer, trimType As TrimConstants)
            Dim isLoud As Boolean() = Loud(thresholdDb), margin As Integer = marginMs * Rate \ 1000
            If trimType = TrimConstants.TrimHead Then
                Dim first As Integer = Array.IndexOf(isLoud, True)
                Dim cut As Integer = Math.Max(0, If(first < 0, isLoud.Length, first) - margin)
                Apply(Function(samples, channel) samples.Skip(cut).ToArray())
            Else
                Dim kept As Integer = Math.Min(isLoud.Length, Array.LastIndexOf(isLoud, True) + 1 + margin)
                Apply(Function(samples, channel) samples.Take(kept).ToArray())
            End If
        End Sub

        ''' <summary>
        ''' Plays the range percent as fast (the length divided by percent / 100) at the same pitch.
        ''' </summary>
        Public Sub TimeStretch(percent As Single)
            Apply(Function(samples, channel) Stretch(samples, percent / 100))
        End Sub

        ''' <summary>
        ''' Plays the range percent as fast, pitch and all.
        ''' </summary>
        Public Sub Resample(percent As Single)
            Apply(Function(samples, channel) Speed(samples, percent / 100))
        End Sub

        ''' <summary>
        ''' Takes the pitch to percent of itself, keeping the length.
        ''' </summary>
        Public Sub PitchShift(percent As Single)
            Apply(Function(samples, channel) Stretch(Speed(samples, percent / 100), 100 / percent))
        End Sub

        Private Shared Function Speed(samples As Single(), factor As Double) As Single()
            Dim result(CInt(samples.Length / factor) - 1) As Single
            For k As Integer = 0 To result.Length - 1
                result(k) = At(samples, Math.Min(samples.Length - 1, k * factor))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Overlap-add of windowed pieces of the audio, taken factor times as far apart as they are put
        ''' down, each from where (within a few ms) it best continues the piece before (WSOLA).
        ''' </summary>
        Private Shared Function Stretch(samples As Single(), factor As Double) As Single()
            Const size As Integer = 2048, hop As Integer = size \ 2, tolerance As Integer = 256
            Dim result(CInt(samples.Length / factor) - 1) As Single
            Dim weight(result.Length - 1) As Double
            Dim previous As Integer = -hop
            For put As Integer = -hop To result.Length - 1 Step hop
                Dim take As Integer = CInt(put * factor), best As Double = Double.MinValue
                For candidate As Integer = Math.Max(0, take - tolerance) To Math.Min(samples.Length - size, take + tolerance) Step 2
                    Dim score As Double = 0
                    For k As Integer = 0 To hop - 1 Step 4
                        If previous + hop + k >= 0 Then score += samples(candidate + k) * samples(previous + hop + k)
                    Next
                    If score > best Then best = score : take = candidate
                Next
                previous = take
                For k As Integer = 0 To size - 1
                    If put + k < 0 OrElse take + k < 0 Then Continue For
                    If put + k >= result.Length OrElse take + k >= samples.Length Then Exit For
                    Dim window As Double = 0.5 - 0.5 * Math.Cos(2 * Math.PI * k / size)
                    result(put + k) += CSng(samples(take + k) * window)
                    weight(put + k) += window
                Next
            Next
            For k As Integer = 0 To result.Length - 1
                If weight(k) > 0.01 Then result(k) = CSng(result(k) / weight(k))
            Next
            Return result
        End Function

    End Class

End Namespace
