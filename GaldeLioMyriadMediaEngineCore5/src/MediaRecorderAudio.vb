Imports GaldeLio.SmoothStream5

''' <summary>
''' A recorder of the media engine: records an item's audio from a capture device into the item's
''' file (GaldeLio.SmoothStream5.AudioRecorderBase). Saved, the item gets the length recorded and
''' ActionEvent tells eRecorded; abandoned, the file is dropped and eRecorded carries the item
''' marked for delete.
''' </summary>
Public Class MediaRecorderAudio
    Inherits MediaDeviceBase
    Implements IDisposable

    ''' <summary>
    ''' What a recorder did (or, for eRecordToPersonalRange, asks its engine's owner to do), and
    ''' who asked.
    ''' </summary>
    Public Class RecorderEventArgs
        Inherits EventArgs

        Public Enum ActionEnum
            eRecordStarted = 1
            eRecorded = 2
            ePaused = 3
            eResumed = 4
            eWaitingForLevel = 5
            ''' <summary>
            ''' A recording was asked for with no item: the owner records into a free item of the
            ''' user's range, or sets Handled when there is none.
            ''' </summary>
            eRecordToPersonalRange = 6
        End Enum

        ''' <remarks>Unknown and User have the values of MediaPlayerState.PlayerEventArgs.ActionSourceEnum's,
        ''' as the playout program passes one for the other.</remarks>
        Public Enum ActionSourceEnum
            Unknown = 0
            User = 3
            Auto = 5
            Script = 6
            ePlayDeck = 7
        End Enum

        Public Property Action As ActionEnum

        Public Property ActionSource As ActionSourceEnum

        Public Property MediaItem As MediaItem

        Public Property Handled As Boolean

    End Class

    ''' <summary>
    ''' A request for a recording with no item yet (RequestRecordItem); it has no options.
    ''' </summary>
    Public Class RequestRecordItemParams
    End Class

    Public Event ActionEvent(sender As MediaDeviceBase, e As RecorderEventArgs)

    Private ReadOnly _CaptureDeviceId As String
    Private ReadOnly _Lock As New Object
    Private WithEvents _Recorder As AudioRecorderBase
    Private _MediaItem As MediaItem

    ''' <summary>
    ''' A recorder on the capture device of that id (SmxDeviceInfo.ID).
    ''' </summary>
    Public Sub New(reference As Integer, captureDeviceId As String)
        MyBase.New(reference)
        _CaptureDeviceId = captureDeviceId
    End Sub

    ''' <summary>
    ''' The item being recorded, or Nothing.
    ''' </summary>
    Public ReadOnly Property MediaItem As MediaItem
        Get
            Return _MediaItem
        End Get
    End Property

    Public Overrides ReadOnly Property MediaId As Integer
        Get
            Return If(_MediaItem Is Nothing, 0, _MediaItem.MediaId)
        End Get
    End Property

    ''' <summary>
    ''' The length of audio recorded so far.
    ''' </summary>
    Public ReadOnly Property RecordedTimeActual As TimeSpan
        Get
            Return If(_Recorder Is Nothing, TimeSpan.Zero, _Recorder.RecordedTime)
        End Get
    End Property

    ''' <summary>
    ''' Starts recording the item into params.Filename (the item's file), as params.StartMode says.
    ''' </summary>
    Public Function RecordItem(item As MediaItem, params As AudioRecorderBase.RecordFileParams, actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
        ___BRDebug.EnterMethod2(MediaEngCoreShared.DebugMode, $"{item} into '{params.Filename}'")
        SyncLock _Lock
            If Status <> StatusBaseEnum.Idle Then
                ___BRDebug.ExitMethod2(MediaEngCoreShared.DebugMode, $"recorder {Reference} is {Status}")
                Return False
            End If
            Try
                _Recorder = New AudioRecorderBase(_CaptureDeviceId)
                _MediaItem = item
                If Not _Recorder.StartRecording(params) Then Throw New InvalidOperationException("The recorder did not start")
            Catch ex As Exception
                ___BRDebug.ReportError($"starting recorder {Reference} on '{params.Filename}'", ex, True)
                _Recorder = Nothing
                _MediaItem = Nothing
                ___BRDebug.ExitMethod2(MediaEngCoreShared.DebugMode, "failed")
                Return False
            End Try
        End SyncLock
        RaiseAction(RecorderEventArgs.ActionEnum.eRecordStarted, actionSource, item)
        ___BRDebug.ExitMethod2(MediaEngCoreShared.DebugMode, "Success")
        Return True
    End Function

    ''' <summary>
    ''' Asks the engine's owner (through ActionEvent's eRecordToPersonalRange) to record into a
    ''' free item; False when it could not (Handled).
    ''' </summary>
    Public Function RequestRecordItem(params As RequestRecordItemParams, actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
        If Status <> StatusBaseEnum.Idle Then Return False
        Return Not RaiseAction(RecorderEventArgs.ActionEnum.eRecordToPersonalRange, actionSource, Nothing).Handled
    End Function

    Public Function PauseRecording(actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
        If _Recorder Is Nothing OrElse Not _Recorder.PauseRecording() Then Return False
        RaiseAction(RecorderEventArgs.ActionEnum.ePaused, actionSource, _MediaItem)
        Return True
    End Function

    Public Function ResumeRecording(actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
        If _Recorder Is Nothing OrElse Not _Recorder.ResumeRecording() Then Return False
        RaiseAction(RecorderEventArgs.ActionEnum.eResumed, actionSource, _MediaItem)
        Return True
    End Function

    Public Function WaitForLevel(actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
        If _Recorder Is Nothing OrElse Not _Recorder.WaitForLevel() Then Return False
        RaiseAction(RecorderEventArgs.ActionEnum.eWaitingForLevel, actionSource, _MediaItem)
        Return True
    End Function

    ''' <summary>
    ''' Ends the recording and keeps it: the item's audio is what was recorded.
    ''' </summary>
    Public Function CloseAndSaveRecording(actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
        Return EndRecording(True, actionSource)
    End Function

    ''' <summary>
    ''' Ends the recording and drops it; the item is marked for delete.
    ''' </summary>
    Public Function AbandonRecording(actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
        Return EndRecording(False, actionSource)
    End Function

    Private Function EndRecording(save As Boolean, actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
        ___BRDebug.EnterMethod2(MediaEngCoreShared.DebugMode, $"recorder {Reference}, save {save}")
        Dim item As MediaItem
        SyncLock _Lock
            If _Recorder Is Nothing Then
                ___BRDebug.ExitMethod2(MediaEngCoreShared.DebugMode, "not recording")
                Return False
            End If
            _Recorder.StopRecording(save)
            ' Read once the capture has ended, so that the length is all the file holds.
            Dim recorded = _Recorder.RecordedTime
            _Recorder = Nothing
            item = _MediaItem
            _MediaItem = Nothing
            Status = StatusBaseEnum.Idle
            If save Then
                item.TotalLength = recorded
                item.MediaLength.SetStartAndEnd(TimeSpan.Zero, recorded)
                item.ContentType = DeviceContentType
            Else
                item.MarkForDelete = True
            End If
        End SyncLock
        RaiseAction(RecorderEventArgs.ActionEnum.eRecorded, actionSource, item)
        ___BRDebug.ExitMethod2(MediaEngCoreShared.DebugMode, $"{item.TotalLength} recorded")
        Return True
    End Function

    Private Function RaiseAction(action As RecorderEventArgs.ActionEnum, actionSource As RecorderEventArgs.ActionSourceEnum, item As MediaItem) As RecorderEventArgs
        Dim e As New RecorderEventArgs With {.Action = action, .ActionSource = actionSource, .MediaItem = item}
        RaiseEvent ActionEvent(Me, e)
        Return e
    End Function

    Private Sub _Recorder_StateChanged(sender As AudioRecorderBase, newState As AudioRecorderBase.RecorderStateEnum) Handles _Recorder.StateChanged
        Select Case newState
            Case AudioRecorderBase.RecorderStateEnum.Recording : Status = StatusBaseEnum.Recording
            Case AudioRecorderBase.RecorderStateEnum.Paused : Status = StatusBaseEnum.Paused
            Case AudioRecorderBase.RecorderStateEnum.WaitingForLevel : Status = StatusBaseEnum.WaitingForLevel
            Case Else : Status = StatusBaseEnum.Idle
        End Select
    End Sub

    ''' <summary>
    ''' Abandons a recording still running.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _Recorder IsNot Nothing Then AbandonRecording(RecorderEventArgs.ActionSourceEnum.Auto)
    End Sub

End Class
