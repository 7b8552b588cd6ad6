''' <summary>
''' The PSq audio editor ActiveX control, as the playout's media editor and Quick Recorder host it (in a
''' WindowsFormsHost): its object model is Editor; this adds the transport, times for sample counts, and
''' markers found by their timing point, which each marker holds as its note.
''' </summary>
Public Class PSQAudioEditorAx
    Inherits AxAudioEditor2

    ''' <summary>
    ''' The editor's state, the values of its StatusConstants. The callers name each one several ways;
    ''' the order matters: up to PSqAudioEditorLocked the play position can be moved.
    ''' </summary>
    Public Enum PSQAudioEditorStatus
        ReadyNoFile = StatusConstants.PSqAudioEditorNoFile
        Ready = StatusConstants.PSqAudioEditorReady
        Stopped = Ready
        [Stop] = Ready
        Normal = Ready
        PSqAudioEditorLocked = StatusConstants.PSqAudioEditorLocked
        Playing = PSqAudioEditorLocked
        PSqAudioEditorPaused = StatusConstants.PSqAudioEditorPaused
        Paused = PSqAudioEditorPaused
        PlayingPause = PSqAudioEditorPaused
        PSqAudioEditorRecording = StatusConstants.PSqAudioEditorRecording
        Recording = PSqAudioEditorRecording
        Record = PSqAudioEditorRecording
    End Enum

    ''' <summary>
    ''' Mix and Audition play from the play position to the end; PlayMediaSelection plays the
    ''' selection, Loop plays it over and over.
    ''' </summary>
    Public Enum PlayModeEnum
        Mix
        Audition
        PlayMediaSelection
        [Loop]
    End Enum

    ''' <summary>
    ''' The levels while playing or recording, as the editor meters them (dB above one step of 16-bit audio).
    ''' </summary>
    Public Event VUMeter As _IAudioEditor2Events_MeterEventHandler
    Public Event EditorDoubleClick As EventHandler

    Private ReadOnly _Editor As AudioEditor2

    Public Sub New()
        _Editor = DirectCast(GetOcx(), AudioEditor2)
    End Sub

    ''' <summary>
    ''' The control's object model.
    ''' </summary>
    Public ReadOnly Property Editor As AudioEditor2
        Get
            Return _Editor
        End Get
    End Property

    Public ReadOnly Property Status As PSQAudioEditorStatus
        Get
            Return CType(_Editor.Status, PSQAudioEditorStatus)
        End Get
    End Property

#Region " Transport "

    Public Sub Play(Optional mode As PlayModeEnum = PlayModeEnum.Mix)
        Select Case mode
            Case PlayModeEnum.PlayMediaSelection
                Play(PlayTypeConstants.PlaySelection)
            Case PlayModeEnum.Loop
                Play(PlayTypeConstants.PlayLoop)
            Case Else
                Play(PlayTypeConstants.PlayNormal)
        End Select
    End Sub

    Public Sub Play(type As PlayTypeConstants)
        ___BRDebug.EnterMethod2(DebugMode.Normal, type.ToString())
        _Editor.Play(type)
        ___BRDebug.ExitMethod2(DebugMode.Normal)
    End Sub

    Public Sub Pause()
        _Editor.Pause()
    End Sub

    Public Sub [Continue]()
        _Editor.Continue()
    End Sub

    ''' <summary>
    ''' Stops playing, or recording, which puts what was recorded into the audio.
    ''' </summary>
    Public Sub [Stop]()
        ___BRDebug.EnterMethod2(DebugMode.Normal, Status.ToString())
        _Editor.Stop()
        ___BRDebug.ExitMethod2(DebugMode.Normal)
    End Sub

    Public Sub SelectAll()
        With _Editor.Position
            .StartSelect = 0
            .EndSelect = .TotalSamples
        End With
    End Sub

#End Region

#Region " Times "

    Public Function GetTimeFromSamples(samples As Integer) As TimeSpan
        If _Editor.FileInfo.Frequency = 0 Then Return TimeSpan.Zero
        Return TimeSpan.FromTicks(CLng(samples) * TimeSpan.TicksPerSecond \ _Editor.FileInfo.Frequency)
    End Function

    Public Function GetSamplesFromTime(time As TimeSpan) As Integer
        Return CInt(time.Ticks * _Editor.FileInfo.Frequency \ TimeSpan.TicksPerSecond)
    End Function

    Public Function GetTotalLength() As TimeSpan
        Return GetTimeFromSamples(_Editor.Position.TotalSamples)
    End Function

    Public Function GetCurrentPosition() As TimeSpan
        Return GetTimeFromSamples(_Editor.Position.CurrentPosition)
    End Function

#End Region

#Region " Markers "

    ''' <summary>
    ''' Makes the marker of this timing point the current one and returns its number, or returns 0
    ''' when there is none.
    ''' </summary>
    Public Function SetToMarker(timingPoint As Integer) As Integer
        With _Editor.Markers
            For number As Integer = 1 To .Count
                .Num = number
                If .Note = timingPoint.ToString(Globalization.CultureInfo.InvariantCulture) Then Return number
            Next
        End With
        Return 0
    End Function

    ''' <summary>
    ''' Adds a marker for the timing point, which becomes the current one.
    ''' </summary>
    Public Sub AddMarker(caption As String, timingPoint As Integer, oleColor As Integer)
        With _Editor.Markers
            .Insert(0, 0, caption, timingPoint.ToString(Globalization.CultureInfo.InvariantCulture))
            .Color = oleColor
        End With
    End Sub

    ''' <summary>
    ''' Removes the marker of this timing point; False when there is none.
    ''' </summary>
    Public Function DeleteMarker(timingPoint As Integer) As Boolean
        If SetToMarker(timingPoint) = 0 Then Return False
        _Editor.Markers.Delete()
        Return True
    End Function

    ''' <summary>
    ''' Moves the current marker (see SetToMarker) to the times given.
    ''' </summary>
    Public Sub SetCurrentMarkerTo(start As TimeSpan, length As TimeSpan, Optional caption As String = Nothing)
        With _Editor.Markers
            .Position = GetSamplesFromTime(start)
            .Length = GetSamplesFromTime(length)
            If caption IsNot Nothing Then .Caption = caption
        End With
    End Sub

#End Region

    Private Sub PSQAudioEditorAx_Meter(sender As Object, e As _IAudioEditor2Events_MeterEvent) Handles MyBase.Meter
        RaiseEvent VUMeter(Me, e)
    End Sub

    Protected Overrides Sub OnDoubleClick(e As EventArgs)
        MyBase.OnDoubleClick(e)
        RaiseEvent EditorDoubleClick(Me, e)
    End Sub

End Class
