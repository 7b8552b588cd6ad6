' Stand-in for the object of the ActiveX audio editor control (PSqAUDIOEDITOR2Lib.AudioEditor2, what its
' host's GetOcx hands out), which is not served here. It edits one document of audio held in memory as
' samples from -1 to 1: New starts one, PasteFromFile and MixFromFile read audio files (WAV itself, other
' formats through ffmpeg), Save writes one (WAV itself; MP3, MP2 and Ogg Vorbis through ffmpeg), and the
' edits (Transform, the clipboard file, delete) are real PCM work, each one undoable. There is no sound card
' behind it: playing moves the play position with the clock and meters the samples it passes over, and
' recording takes silence from the missing input device. It draws nothing.
Imports System.Threading

Namespace PSqAUDIOEDITOR2Lib

    Public Class AudioEditor2

        ''' <summary>
        ''' The document's interleaved samples. An edit puts a new array in place and never changes one,
        ''' so the steps of undo keep the arrays they had.
        ''' </summary>
        Friend Samples As Single() = {}
        Friend Rate As Integer
        Friend Channels As Integer
        Friend Host As Windows.Forms.Control

        Private _Status As StatusConstants = StatusConstants.PSqAudioEditorNoFile
        Private ReadOnly _Undo As New Stack(Of Snapshot)
        Private ReadOnly _Redo As New Stack(Of Snapshot)
        Private _OperationDepth As Integer

        ' The clock that plays and records, and where it started.
        Private ReadOnly _Lock As New Object
        Private _Timer As Timer
        Private _Clock As Stopwatch
        Private _Context As SynchronizationContext
        Private _PlayFrom, _PlayTo, _LoopFrom, _MeteredTo, _RecordAt As Integer
        Private _Looping As Boolean

        Public Event BlockOperation(percent As Integer)
        Public Event ChangeMarker(num As Integer)
        Public Event ChangePlayPosition()
        Public Event ChangePosition()
        Public Event EndOperation()
        Public Event EndPlay()
        ''' <summary>
        ''' The peak levels played (or recorded) since the last meter, in dB above one step of 16-bit audio.
        ''' </summary>
        Public Event Meter(levelLeft As Single, levelRight As Single)

        Public Sub New()
            Position = New EditorPosition(Me)
            Markers = New EditorMarkers(Me)
            Transform = New EditorTransform(Me)
            FileInfo = New EditorFileInfo(Me)
        End Sub

        Public ReadOnly Property Position As EditorPosition
        Public ReadOnly Property Markers As EditorMarkers
        Public ReadOnly Property Transform As EditorTransform
        Public ReadOnly Property FileInfo As EditorFileInfo
        Public ReadOnly Property FileFormat As New EditorFileFormat
        Public ReadOnly Property Recorder As New EditorRecorder
        Public ReadOnly Property Colors As New EditorColors
        Public ReadOnly Property ScaleX As New EditorScale
        Public ReadOnly Property ScaleY As New EditorScale
        Public ReadOnly Property DeviceInput As New EditorDevice
        Public ReadOnly Property DeviceOutput As New EditorDevice
        Public Property MarkerMouseEventEnabled As Boolean = True
        ''' <summary>
        ''' The folder of the clipboard file, which all the editors share.
        ''' </summary>
        Public Property TempDirectory As String = IO.Path.GetTempPath()

        Public ReadOnly Property Status As StatusConstants
            Get
                Return _Status
            End Get
        End Property

        Public ReadOnly Property UndoEnabled As Boolean
            Get
                Return _Undo.Count > 0
            End Get
        End Property

        Public ReadOnly Property RedoEnabled As Boolean
            Get
                Return _Redo.Count > 0
            End Get
        End Property

        Friend ReadOnly Property Frames As Integer
            Get
                Return If(Channels = 0, 0, Samples.Length \ Channels)
            End Get
        End Property

#Region " Document "

        ''' <summary>
        ''' Starts an empty document of this format.
        ''' </summary>
        Public Sub [New](frequency As Integer, numberChannels As Integer)
            Close()
            Rate = frequency
            Channels = numberChannels
            _Status = StatusConstants.PSqAudioEditorReady
        End Sub

        Public Sub Close()
            [Stop]()
            Samples = {}
            Rate = 0
            Channels = 0
            _Undo.Clear()
            _Redo.Clear()
            Markers.Clear()
            Position.Reset()
            _Status = StatusConstants.PSqAudioEditorNoFile
        End Sub

        ''' <summary>
        ''' Writes the audio (with selectionOnly the selection, or all of it when nothing is selected)
        ''' in the format FileFormat sets: until it is set, the document's own as 16-bit PCM.
        ''' </summary>
        Public Sub Save(fileName As String, Optional selectionOnly As Boolean = False, Optional format As FormatTypeConstants = FormatTypeConstants.qFormatWAV)
            Dim start As Integer = 0, finish As Integer = Frames
            If selectionOnly Then GetRange(start, finish)
            Dim saved As New Pcm With {.Rate = If(FileFormat.Frequency > 0, FileFormat.Frequency, Rate),
                                       .Channels = If(FileFormat.Channels > 0, FileFormat.Channels, Channels), .Bits = FileFormat.BitsPerSample}
            saved.Samples = New Pcm With {.Samples = Slice(start, finish), .Rate = Rate, .Channels = Channels}.ConvertTo(saved.Rate, saved.Channels)
            If format = FormatTypeConstants.qFormatWAV Then
                WaveData.Write(fileName, saved)
            Else
                WaveData.Encode(fileName, saved, format, FileFormat.Bitrate)
            End If
        End Sub

        Public Sub BeginOperations()
            If _Status = StatusConstants.PSqAudioEditorNoFile Then Throw New InvalidOperationException("No audio is open in the editor")
            If _OperationDepth = 0 Then
                _Undo.Push(New Snapshot(Me))
                _Redo.Clear()
            End If
            _OperationDepth += 1
        End Sub

        Public Sub EndOperations()
            _OperationDepth -= 1
            If _OperationDepth = 0 Then
                RaiseEvent EndOperation()
                RaiseEvent ChangePosition()
            End If
        End Sub

        ''' <summary>
        ''' Runs an edit as one step of undo, or as part of the one BeginOperations opened.
        ''' </summary>
        Friend Sub Operate(edit As Action)
            BeginOperations()
            Try
                edit()
            Finally
                EndOperations()
            End Try
        End Sub

        Public Sub Undo()
            If _Undo.Count = 0 Then Return
            [Stop]()
            _Redo.Push(New Snapshot(Me))
            _Undo.Pop().Restore(Me)
            RaiseEvent EndOperation()
        End Sub

        Public Sub Redo()
            If _Redo.Count = 0 Then Return
            [Stop]()
            _Undo.Push(New Snapshot(Me))
            _Redo.Pop().Restore(Me)
            RaiseEvent EndOperation()
        End Sub

        ''' <summary>
        ''' Replaces the frames from start to finish with the interleaved samples given, moves the
        ''' markers after them, and selects the new frames (else keeps the selection within the audio).
        ''' </summary>
        Friend Sub Splice(start As Integer, finish As Integer, inserted As Single(), Optional selectInserted As Boolean = True)
            Dim oldFrames As Integer = Frames
            Dim result(Samples.Length - (finish - start) * Channels + inserted.Length - 1) As Single
            Array.Copy(Samples, result, start * Channels)
            Array.Copy(inserted, 0, result, start * Channels, inserted.Length)
            Array.Copy(Samples, finish * Channels, result, start * Channels + inserted.Length, Samples.Length - finish * Channels)
            Samples = result
            Markers.Move(start, finish, inserted.Length \ Channels)
            Position.Fit(oldFrames)
            If selectInserted Then Position.Select(start, start + inserted.Length \ Channels)
        End Sub

        ''' <summary>
        ''' The frames an edit works on: the selection, or all the audio when nothing is selected.
        ''' </summary>
        Friend Sub GetRange(ByRef start As Integer, ByRef finish As Integer)
            If Position.Selected Then
                start = Position.StartSelect
                finish = Position.EndSelect
            Else
                start = 0
                finish = Frames
            End If
        End Sub

        Friend Function Slice(start As Integer, finish As Integer) As Single()
            Dim result((finish - start) * Channels - 1) As Single
            Array.Copy(Samples, start * Channels, result, 0, result.Length)
            Return result
        End Function

        Friend Function GetChannel(channel As Integer, start As Integer, finish As Integer) As Single()
            Dim result(finish - start - 1) As Single
            For frame As Integer = start To finish - 1
                result(frame - start) = Samples(frame * Channels + channel)
            Next
            Return result
        End Function

        Friend Sub OnBlockOperation(percent As Integer)
            RaiseEvent BlockOperation(percent)
        End Sub

        Friend Sub OnChangeMarker(num As Integer)
            RaiseEvent ChangeMarker(num)
        End Sub

        Friend Sub OnChangePosition()
            RaiseEvent ChangePosition()
        End Sub

        Private NotInheritable Class Snapshot
            Private ReadOnly _Samples As Single()
            Private ReadOnly _StartSelect, _EndSelect As Integer

            Public Sub New(editor As AudioEditor2)
                _Samples = editor.Samples
                _StartSelect = editor.Position.StartSelect
                _EndSelect = editor.Position.EndSelect
            End Sub

            Public Sub Restore(editor As AudioEditor2)
                Dim oldFrames As Integer = editor.Frames
                editor.Samples = _Samples
                editor.Position.Fit(oldFrames)
                editor.Position.Select(_StartSelect, _EndSelect)
            End Sub
        End Class

#End Region

#Region " Clipboard and files "

        Private ReadOnly Property ClipboardFile As String
            Get
                Return IO.Path.Combine(TempDirectory.TrimEnd("\"c, "/"c), "PSqAudioEditor2 clipboard.wav")
            End Get
        End Property

        ''' <summary>
        ''' Copies the selection (all the audio when nothing is selected) to the clipboard file.
        ''' </summary>
        Public Sub CopyToClipboard()
            Dim start, finish As Integer
            GetRange(start, finish)
            WaveData.Write(ClipboardFile, New Pcm With {.Samples = Slice(start, finish), .Rate = Rate, .Channels = Channels})
        End Sub

        Public Sub PasteFromClipboard()
            PasteFromFile(ClipboardFile)
        End Sub

        ''' <summary>
        ''' Puts the file's audio, in the document's format, in place of the selection (at the
        ''' selection's start when it is empty) and selects it.
        ''' </summary>
        Public Sub PasteFromFile(fileName As String)
            Dim audio As Single() = WaveData.Read(fileName).ConvertTo(Rate, Channels)
            Operate(Sub() Splice(Position.StartSelect, Position.EndSelect, audio))
        End Sub

        ''' <summary>
        ''' Mixes the file's audio into the document from the selection's start, the document at
        ''' originalPercent and the file at newPercent, and selects what was mixed.
        ''' </summary>
        Public Sub MixFromFile(originalPercent As Single, fileName As String, newPercent As Single)
            Dim audio As Single() = WaveData.Read(fileName).ConvertTo(Rate, Channels)
            Operate(Sub()
                        Dim start As Integer = Position.StartSelect
                        Dim finish As Integer = Math.Min(Frames, start + audio.Length \ Channels)
                        For i As Integer = 0 To (finish - start) * Channels - 1
                            audio(i) = audio(i) * newPercent / 100 + Samples(start * Channels + i) * originalPercent / 100
                        Next
                        For i As Integer = (finish - start) * Channels To audio.Length - 1
                            audio(i) *= newPercent / 100
                        Next
                        Splice(start, finish, audio)
                    End Sub)
        End Sub

        Public Sub DeleteSelect()
            Operate(Sub() Splice(Position.StartSelect, Position.EndSelect, {}))
        End Sub

#End Region

#Region " Playing and recording "

        ''' <summary>
        ''' Plays from the play position to the end; PlaySelection plays the selection and PlayLoop
        ''' plays it (or all the audio) over and over.
        ''' </summary>
        Public Sub Play(Optional type As PlayTypeConstants = PlayTypeConstants.PlayNormal)
            If Frames = 0 Then Throw New InvalidOperationException("There is no audio to play")
            [Stop]()
            SyncLock _Lock
                _PlayFrom = Position.CurrentPosition
                _PlayTo = Frames
                _LoopFrom = 0
                If type <> PlayTypeConstants.PlayNormal AndAlso Position.Selected Then
                    _PlayFrom = Position.StartSelect
                    _PlayTo = Position.EndSelect
                    _LoopFrom = _PlayFrom
                End If
                _Looping = type = PlayTypeConstants.PlayLoop
                StartClock(StatusConstants.PSqAudioEditorLocked)
            End SyncLock
        End Sub

        Public Sub Pause()
            SyncLock _Lock
                If _Status <> StatusConstants.PSqAudioEditorLocked Then Return
                Position.SetCurrent(PlayingPosition)
                StopClock(StatusConstants.PSqAudioEditorPaused)
            End SyncLock
        End Sub

        Public Sub [Continue]()
            SyncLock _Lock
                If _Status <> StatusConstants.PSqAudioEditorPaused Then Return
                _PlayFrom = Position.CurrentPosition
                StartClock(StatusConstants.PSqAudioEditorLocked)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Records at the selection's start from the input device until Stop. There is none here, so
        ''' what is recorded is silence; with AccuEnabled (voice-operated recording) silence stays
        ''' below the attack level and nothing is kept.
        ''' </summary>
        Public Sub Record(Optional type As RecordTypeConstants = RecordTypeConstants.RecordNormal)
            If _Status = StatusConstants.PSqAudioEditorNoFile Then Throw New InvalidOperationException("No audio is open in the editor")
            [Stop]()
            SyncLock _Lock
                _RecordAt = Position.StartSelect
                StartClock(StatusConstants.PSqAudioEditorRecording)
            End SyncLock
        End Sub

        Public Sub [Stop]()
            Dim recorded As Integer
            SyncLock _Lock
                Select Case _Status
                    Case StatusConstants.PSqAudioEditorLocked
                        Position.SetCurrent(PlayingPosition)
                    Case StatusConstants.PSqAudioEditorRecording
                        recorded = RecordedFrames
                    Case StatusConstants.PSqAudioEditorPaused
                    Case Else
                        Return
                End Select
                StopClock(StatusConstants.PSqAudioEditorReady)
            End SyncLock
            If recorded > 0 Then Operate(Sub() Splice(_RecordAt, _RecordAt, New Single(recorded * Channels - 1) {}))
        End Sub

        ''' <summary>
        ''' Where playing has got to, or recording (counting what Stop will insert); else the position given.
        ''' </summary>
        Friend Function ClockPosition(stopped As Integer) As Integer
            Select Case _Status
                Case StatusConstants.PSqAudioEditorLocked
                    Return PlayingPosition
                Case StatusConstants.PSqAudioEditorRecording
                    Return _RecordAt + RecordedFrames
                Case Else
                    Return stopped
            End Select
        End Function

        ''' <summary>
        ''' Frames recorded and not yet inserted.
        ''' </summary>
        Friend ReadOnly Property RecordingFrames As Integer
            Get
                Return If(_Status = StatusConstants.PSqAudioEditorRecording, RecordedFrames, 0)
            End Get
        End Property

        ''' <summary>
        ''' Moves playing on to the frame given.
        ''' </summary>
        Friend Sub Seek(frame As Integer)
            SyncLock _Lock
                If _Status <> StatusConstants.PSqAudioEditorLocked Then Return
                _PlayFrom = frame
                _MeteredTo = frame
                _Clock.Restart()
            End SyncLock
        End Sub

        Private ReadOnly Property PlayingPosition As Integer
            Get
                Return CInt(Math.Min(_PlayTo, _PlayFrom + _Clock.Elapsed.TotalSeconds * Rate))
            End Get
        End Property

        Private ReadOnly Property RecordedFrames As Integer
            Get
                Const inputLevel As Double = Double.NegativeInfinity
                If Recorder.AccuEnabled AndAlso inputLevel < Recorder.AccuAttackLevel Then Return 0
                Return CInt(_Clock.Elapsed.TotalSeconds * Rate)
            End Get
        End Property

        Private Sub StartClock(status As StatusConstants)
            _Status = status
            _MeteredTo = _PlayFrom
            _Context = SynchronizationContext.Current
            _Clock = Stopwatch.StartNew()
            _Timer = New Timer(AddressOf Tick, Nothing, 40, 40)
        End Sub

        Private Sub StopClock(status As StatusConstants)
            _Timer?.Dispose()
            _Timer = Nothing
            _Status = status
        End Sub

        Private Sub Tick(state As Object)
            Dim raise As Action
            SyncLock _Lock
                If _Timer Is Nothing Then Return
                If _Status = StatusConstants.PSqAudioEditorRecording Then
                    raise = Sub() RaiseEvent Meter(0, 0)
                Else
                    Dim reached As Integer = PlayingPosition
                    Dim left As Single = Level(0, _MeteredTo, reached), right As Single = Level(Math.Min(1, Channels - 1), _MeteredTo, reached)
                    _MeteredTo = reached
                    If reached < _PlayTo Then
                        raise = Sub()
                                    RaiseEvent Meter(left, right)
                                    RaiseEvent ChangePlayPosition()
                                End Sub
                    ElseIf _Looping Then
                        _PlayFrom = _LoopFrom
                        _MeteredTo = _LoopFrom
                        _Clock.Restart()
                        raise = Sub() RaiseEvent ChangePlayPosition()
                    Else
                        Position.SetCurrent(_PlayTo)
                        StopClock(StatusConstants.PSqAudioEditorReady)
                        raise = Sub() RaiseEvent EndPlay()
                    End If
                End If
            End SyncLock
            If _Context Is Nothing Then raise() Else _Context.Post(Sub(s) raise(), Nothing)
        End Sub

        Private Function Level(channel As Integer, start As Integer, finish As Integer) As Single
            Dim peak As Single = 0
            For frame As Integer = start To finish - 1
                peak = Math.Max(peak, Math.Abs(Samples(frame * Channels + channel)))
            Next
            Return CSng(20 * Math.Log10(Math.Max(1, peak * 32768)))
        End Function

#End Region

#Region " View "

        Public Sub Zoom(startSample As Integer, endSample As Integer)
            Position.StartView = startSample
            Position.EndView = endSample
        End Sub

        Public Sub ZoomFull()
            Zoom(0, Position.TotalSamples)
        End Sub

        ''' <summary>
        ''' Shows the selection, or half the view around the play position when nothing is selected.
        ''' </summary>
        Public Sub ZoomIn()
            With Position
                If .Selected Then
                    Zoom(.StartSelect, .EndSelect)
                Else
                    Dim quarter As Integer = (.EndView - .StartView) \ 4
                    Zoom(.CurrentPosition - quarter, .CurrentPosition + quarter)
                End If
            End With
        End Sub

        Public Sub ZoomOut()
            With Position
                Dim width As Integer = .EndView - .StartView, centre As Integer = (.StartView + .EndView) \ 2
                Zoom(centre - width, centre + width)
            End With
        End Sub

        Public Sub Refresh()
            Host?.Refresh()
        End Sub

        Public Sub Focus()
            Host?.Focus()
        End Sub

#End Region

    End Class

End Namespace
