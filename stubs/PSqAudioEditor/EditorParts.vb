' Stand-in for the parts of the ActiveX audio editor's object model (PSqAUDIOEDITOR2Lib) that hang off its
' object (AudioEditor2.vb): the play position, selection and view, the markers, the save format, the
' recorder's settings, the display settings, the devices, the LAME encoder settings and the constants.
' The display settings are kept for a display the stand-in does not draw.
Imports System.Runtime.InteropServices

Namespace PSqAUDIOEDITOR2Lib

    ''' <summary>
    ''' The editor's state: no document, ready, playing (locked), paused, recording.
    ''' </summary>
    Public Enum StatusConstants
        PSqAudioEditorNoFile
        PSqAudioEditorReady
        PSqAudioEditorLocked
        PSqAudioEditorPaused
        PSqAudioEditorRecording
    End Enum

    Public Enum FormatTypeConstants
        qFormatWAV
        qFormatMP3
        qFormatMP2
        qFormatOggVorbis
        WAV = qFormatWAV
        MP3 = qFormatMP3
        MP2 = qFormatMP2
        OggVorbis = qFormatOggVorbis
    End Enum

    Public Enum BitsPerSampleConstants
        bps16 = 16
    End Enum

    Public Enum TrimConstants
        TrimHead
        TrimTail
    End Enum

    Public Enum PlayTypeConstants
        PlayNormal
        PlaySelection
        PlayLoop
    End Enum

    Public Enum RecordTypeConstants
        RecordNormal
    End Enum

    ''' <summary>
    ''' Positions in frames (samples of every channel) from the start of the audio.
    ''' </summary>
    Public Class EditorPosition

        Private ReadOnly _Editor As AudioEditor2
        Private _CurrentPosition, _StartSelect, _EndSelect, _StartView, _EndView As Integer

        Friend Sub New(editor As AudioEditor2)
            _Editor = editor
        End Sub

        Public ReadOnly Property TotalSamples As Integer
            Get
                Return _Editor.Frames + _Editor.RecordingFrames
            End Get
        End Property

        ''' <summary>
        ''' The play position; setting it while playing moves playing there.
        ''' </summary>
        Public Property CurrentPosition As Integer
            Get
                Return _Editor.ClockPosition(_CurrentPosition)
            End Get
            Set(value As Integer)
                _CurrentPosition = Clamp(value)
                _Editor.Seek(_CurrentPosition)
                _Editor.OnChangePosition()
            End Set
        End Property

        Public Property StartSelect As Integer
            Get
                Return _StartSelect
            End Get
            Set(value As Integer)
                _StartSelect = Clamp(value)
                _EndSelect = Math.Max(_EndSelect, _StartSelect)
                _Editor.OnChangePosition()
            End Set
        End Property

        Public Property EndSelect As Integer
            Get
                Return _EndSelect
            End Get
            Set(value As Integer)
                _EndSelect = Clamp(value)
                _StartSelect = Math.Min(_StartSelect, _EndSelect)
                _Editor.OnChangePosition()
            End Set
        End Property

        ''' <summary>
        ''' Whether some audio is selected; clearing it leaves an empty selection at its start.
        ''' </summary>
        Public Property Selected As Boolean
            Get
                Return _EndSelect > _StartSelect
            End Get
            Set(value As Boolean)
                If value Then Return
                _EndSelect = _StartSelect
                _Editor.OnChangePosition()
            End Set
        End Property

        Public Property StartView As Integer
            Get
                Return _StartView
            End Get
            Set(value As Integer)
                _StartView = Clamp(value)
            End Set
        End Property

        Public Property EndView As Integer
            Get
                Return _EndView
            End Get
            Set(value As Integer)
                _EndView = Clamp(value)
            End Set
        End Property

        Public Function SecToSamples(seconds As Double) As Integer
            Return CInt(seconds * _Editor.Rate)
        End Function

        Private Function Clamp(frame As Integer) As Integer
            Return Math.Max(0, Math.Min(TotalSamples, frame))
        End Function

        Friend Sub SetCurrent(frame As Integer)
            _CurrentPosition = frame
        End Sub

        Friend Sub [Select](start As Integer, finish As Integer)
            _StartSelect = Clamp(start)
            _EndSelect = Math.Max(_StartSelect, Clamp(finish))
        End Sub

        Friend Sub Reset()
            _CurrentPosition = 0 : _StartSelect = 0 : _EndSelect = 0 : _StartView = 0 : _EndView = 0
        End Sub

        ''' <summary>
        ''' Keeps the positions within audio whose length has changed from oldFrames; a view of all
        ''' the audio stays one.
        ''' </summary>
        Friend Sub Fit(oldFrames As Integer)
            If _StartView = 0 AndAlso _EndView >= oldFrames Then _EndView = TotalSamples
            _CurrentPosition = Clamp(_CurrentPosition) : _StartView = Clamp(_StartView) : _EndView = Clamp(_EndView)
            [Select](_StartSelect, _EndSelect)
        End Sub

    End Class

    ''' <summary>
    ''' The markers, numbered from 1; the members read and change marker Num.
    ''' </summary>
    Public Class EditorMarkers

        Private ReadOnly _Editor As AudioEditor2
        Private ReadOnly _Items As New List(Of Marker)

        Friend Sub New(editor As AudioEditor2)
            _Editor = editor
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Items.Count
            End Get
        End Property

        Public Property Num As Integer

        Public Property Position As Integer
            Get
                Return _Items(Num - 1).Position
            End Get
            Set(value As Integer)
                _Items(Num - 1).Position = value
                _Editor.OnChangeMarker(Num)
            End Set
        End Property

        Public Property Length As Integer
            Get
                Return _Items(Num - 1).Length
            End Get
            Set(value As Integer)
                _Items(Num - 1).Length = value
                _Editor.OnChangeMarker(Num)
            End Set
        End Property

        Public Property Caption As String
            Get
                Return _Items(Num - 1).Caption
            End Get
            Set(value As String)
                _Items(Num - 1).Caption = value
            End Set
        End Property

        Public Property Color As Integer
            Get
                Return _Items(Num - 1).Color
            End Get
            Set(value As Integer)
                _Items(Num - 1).Color = value
            End Set
        End Property

        Public ReadOnly Property Note As String
            Get
                Return _Items(Num - 1).Note
            End Get
        End Property

        Public Sub Delete()
            _Items.RemoveAt(Num - 1)
            Num = Math.Min(Num, _Items.Count)
        End Sub

        ''' <summary>
        ''' Adds a marker, which becomes marker Num.
        ''' </summary>
        Public Sub Insert(position As Integer, length As Integer, caption As String, note As String)
            _Items.Add(New Marker With {.Position = position, .Length = length, .Caption = caption, .Note = note})
            Num = _Items.Count
        End Sub

        Friend Sub Clear()
            _Items.Clear()
            Num = 0
        End Sub

        ''' <summary>
        ''' Moves the markers for frames start to finish replaced by insertedFrames frames.
        ''' </summary>
        Friend Sub Move(start As Integer, finish As Integer, insertedFrames As Integer)
            For Each item As Marker In _Items
                If item.Position >= finish Then
                    item.Position += insertedFrames - (finish - start)
                ElseIf item.Position > start Then
                    item.Position = start
                End If
            Next
        End Sub

        Private NotInheritable Class Marker
            Public Position, Length, Color As Integer
            Public Caption, Note As String
        End Class

    End Class

    ''' <summary>
    ''' The format Save writes; zero for a value takes the document's.
    ''' </summary>
    Public Class EditorFileFormat

        Friend Frequency, Channels, Bitrate As Integer
        Friend BitsPerSample As Integer = 16

        Public Sub SetFormatPCM(frequency As Integer, numberChannels As Integer, Optional bitsPerSample As BitsPerSampleConstants = BitsPerSampleConstants.bps16)
            Me.Frequency = frequency : Channels = numberChannels : Me.BitsPerSample = bitsPerSample
        End Sub

        ''' <summary>
        ''' A WAV file's format: its rate, channels and sample size (written as PCM).
        ''' </summary>
        Public Sub SetFormatLikeSample(fileName As String)
            Dim sample As Pcm = WaveData.Read(fileName)
            SetFormatPCM(sample.Rate, sample.Channels, CType(sample.Bits, BitsPerSampleConstants))
        End Sub

        Public Sub SetFormatMP3Ex(encoder As AudioEditor2LameEnc)
            Frequency = encoder.Frequency : Channels = encoder.Channels : Bitrate = encoder.Bitrate
        End Sub

        Public Sub SetFormatMP2(frequency As Integer, bitrate As Integer, numberChannels As Integer)
            Me.Frequency = frequency : Me.Bitrate = bitrate : Channels = numberChannels
        End Sub

        ''' <summary>
        ''' Ogg Vorbis at the nominal bitrate; the stand-in's encoder takes no lower or upper bound or quality.
        ''' </summary>
        Public Sub SetFormatOggVorbis(frequency As Integer, numberChannels As Integer, bitrate As Integer,
                                      Optional minimumBitrate As Integer = 0, Optional maximumBitrate As Integer = 0, Optional quality As Integer = -1)
            Me.Frequency = frequency : Channels = numberChannels : Me.Bitrate = bitrate
        End Sub

    End Class

    Public Class EditorFileInfo

        Private ReadOnly _Editor As AudioEditor2

        Friend Sub New(editor As AudioEditor2)
            _Editor = editor
        End Sub

        ''' <summary>
        ''' Whether Save writes the markers and tags into the file; the stand-in writes the audio alone.
        ''' </summary>
        Public Property SaveExtraInfoEnabled As Boolean

        Public ReadOnly Property Frequency As Integer
            Get
                Return _Editor.Rate
            End Get
        End Property

        Public ReadOnly Property Channels As Integer
            Get
                Return _Editor.Channels
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Voice-operated recording (Accu...): levels in dB, times in milliseconds.
    ''' </summary>
    Public Class EditorRecorder
        Public Property AccuEnabled As Boolean
        Public Property AccuAttackTime As Integer
        Public Property AccuAttackLevel As Integer
        Public Property AccuReleaseLevel As Integer
        Public Property AccuReleaseTime As Integer
    End Class

    ''' <summary>
    ''' OLE colours of the display.
    ''' </summary>
    Public Class EditorColors
        Public Property PlayCursor As Integer
        Public Property Cursor As Integer
        Public Property DigitalWaveform As Integer
        Public Property AnalogWaveform As Integer
        Public Property SelectDigitalWaveform As Integer
        Public Property SelectAnalogWaveform As Integer
        Public Property Background As Integer
        Public Property SelectBackground As Integer
        Public Property RangeMarkerBackground As Integer
    End Class

    Public Class EditorScale
        Public Property Type As Integer
        Public Property Grid As Boolean
        Public Property Font As stdole.StdFont
    End Class

    ''' <summary>
    ''' A sound device by its number; there are none here, so none has a name.
    ''' </summary>
    Public Class EditorDevice
        Public Property Num As Integer
        Public ReadOnly Property Name As String = ""
    End Class

    <ComImport, Guid("5B0E4E7A-31D2-4C5E-9F3A-2D1C7A6B8E01"), CoClass(GetType(AudioEditor2LameEncClass))>
    Public Interface AudioEditor2LameEnc
        Property Bitrate As Integer
        Property Channels As Integer
        Property Frequency As Integer
    End Interface

    ''' <summary>
    ''' MP3 settings: bitrate in kbit/s.
    ''' </summary>
    Public Class AudioEditor2LameEncClass
        Implements AudioEditor2LameEnc
        Public Property Bitrate As Integer Implements AudioEditor2LameEnc.Bitrate
        Public Property Channels As Integer Implements AudioEditor2LameEnc.Channels
        Public Property Frequency As Integer Implements AudioEditor2LameEnc.Frequency
    End Class

End Namespace
