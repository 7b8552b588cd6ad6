Namespace Hardware

    ''' <summary>
    ''' A player's transport: PlayerIndex counts from 1.
    ''' </summary>
    Public Class PlayerControl
        Inherits LineAssignmentBase

        Public Enum ActionEnum
            PlayStop
            PlayPause
            PauseResume
            ReCue
            SkipForward
            SkipBack
            RemoveFromDisplay
            PreviewMode
            ''' <summary>
            ''' The X-keys keypad's name for PlayStop.
            ''' </summary>
            Play = PlayStop
            ''' <summary>
            ''' The X-keys keypad's name for RemoveFromDisplay.
            ''' </summary>
            Eject = RemoveFromDisplay
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(action As ActionEnum, playerIndex As Integer)
            Me.Action = action
            Me.PlayerIndex = playerIndex
        End Sub

        Public Property Action As ActionEnum
        Public Property PlayerIndex As Integer = 1

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.Player

        ''' <summary>
        ''' Preview mode follows the line, on and off.
        ''' </summary>
        Public Overrides ReadOnly Property HasClearAction As Boolean
            Get
                Return Action = ActionEnum.PreviewMode
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The recorder's transport.
    ''' </summary>
    Public Class RecorderControl
        Inherits LineAssignmentBase

        Public Enum ActionEnum
            StopStartRecord
            PauseStartRecord
            ResumeRecording
            DeleteRecording
            SaveRecording
            ''' <summary>
            ''' The X-keys keypad's recorder stop key (its lamp shows Stop): SaveRecording.
            ''' </summary>
            Play = SaveRecording
            ''' <summary>
            ''' The X-keys keypad's name for StopStartRecord.
            ''' </summary>
            Rec = StopStartRecord
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(action As ActionEnum)
            Me.Action = action
        End Sub

        Public Property Action As ActionEnum

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.Recorder

    End Class

    ''' <summary>
    ''' The transport of the player that holds a media item (MediaId), or plays or cues the item.
    ''' </summary>
    Public Class MediaItemControl
        Inherits LineAssignmentBase

        Public Enum ActionEnum
            PlayStop
            PlayPause
            PauseResume
            ReCue
            SkipForward
            SkipBack
            RemoveFromDisplay
            PreviewMode
        End Enum

        Public Property Action As ActionEnum
        Public Property MediaId As Integer

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.MediaItem

        Public Overrides ReadOnly Property HasClearAction As Boolean
            Get
                Return Action = ActionEnum.PreviewMode
            End Get
        End Property

        ''' <summary>
        ''' Whether it names a media item.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return MediaId > 0
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Selects a layout: LayoutIndex counts from 1.
    ''' </summary>
    Public Class LayoutControl
        Inherits LineAssignmentBase

        Public Property LayoutIndex As Integer = 1

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.LayoutButton

    End Class

    ''' <summary>
    ''' Runs a command of the command processor when the line goes on (CommandText) and another
    ''' when it goes off (ClearedCommandText).
    ''' </summary>
    Public Class CommandProcessorControl
        Inherits LineAssignmentBase

        Public Property CommandText As String = ""
        Public Property ClearedCommandText As String = ""

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.Command

        Public Overrides ReadOnly Property HasClearAction As Boolean
            Get
                Return Not String.IsNullOrEmpty(ClearedCommandText)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The log view.
    ''' </summary>
    Public Class LogControl
        Inherits LineAssignmentBase

        Public Enum ActionEnum
            JumpToNow
            SoftDeleteRestore
            ''' <summary>
            ''' The station's QAE plays the log (Auto mode).
            ''' </summary>
            Start
            ''' <summary>
            ''' The station's QAE stops playing the log (Standby mode).
            ''' </summary>
            [Stop]
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(action As ActionEnum)
            Me.Action = action
        End Sub

        Public Property Action As ActionEnum

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.Log

    End Class

    ''' <summary>
    ''' The segue editor.
    ''' </summary>
    Public Class SegEditorControl
        Inherits LineAssignmentBase

        Public Enum ActionEnum
            EditorStart
            EditorToggle
            SegueEdit
            ''' <summary>
            ''' The X-keys keypad's name for EditorToggle.
            ''' </summary>
            Toggle = EditorToggle
            ''' <summary>
            ''' The X-keys keypad's preview key: SegueEdit (the editor's primary action, which
            ''' plays the segue or stops it).
            ''' </summary>
            Clear = SegueEdit
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(action As ActionEnum)
            Me.Action = action
        End Sub

        Public Property Action As ActionEnum

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.Segueing

        ''' <summary>
        ''' EditorStart opens the editor while the line is on and closes it when it goes off.
        ''' </summary>
        Public Overrides ReadOnly Property HasClearAction As Boolean
            Get
                Return Action = ActionEnum.EditorStart
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The automation (QAE).
    ''' </summary>
    Public Class QaeControl
        Inherits LineAssignmentBase

        Public Enum ActionEnum
            ButtonGo
            CrossFade
            MicMute
            Dump
            Replay
            PauseToggle
            ModeToggle
            ModePause
            ModeGo
            ModeOff
            ModeSegEd
            SkipTalk
            ModeStop
            ''' <summary>
            ''' The X-keys keypad's name for ModeOff.
            ''' </summary>
            [Stop] = ModeOff
            ''' <summary>
            ''' The X-keys keypad's name for Dump (of the first item).
            ''' </summary>
            Delete = Dump
            ''' <summary>
            ''' The X-keys keypad's name for ButtonGo (the next item plays).
            ''' </summary>
            [Next] = ButtonGo
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(action As ActionEnum)
            Me.Action = action
        End Sub

        Public Property Action As ActionEnum

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.QAE

    End Class

    ''' <summary>
    ''' On-air control.
    ''' </summary>
    Public Class OACControl
        Inherits LineAssignmentBase

        Public Enum ActionEnum
            Request
            Release
            RequestReleaseToggle
        End Enum

        Public Property Action As ActionEnum

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.OAC

        ''' <summary>
        ''' RequestReleaseToggle, for a latching switch, requests control when the line goes on
        ''' and releases it when it goes off.
        ''' </summary>
        Public Overrides ReadOnly Property HasClearAction As Boolean
            Get
                Return Action = ActionEnum.RequestReleaseToggle
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A dashboard's item: ItemNumber counts from 1; StationId names the station when
    ''' UseStationId.
    ''' </summary>
    Public Class DashboardControl
        Inherits LineAssignmentBase

        Public Enum ActionEnum
            ToggleSmartInfo
            ''' <summary>
            ''' The X-keys keypad's name for ToggleSmartInfo.
            ''' </summary>
            Rec = ToggleSmartInfo
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(action As ActionEnum, itemNumber As Integer)
            Me.Action = action
            Me.ItemNumber = itemNumber
        End Sub

        Public Property Action As ActionEnum
        Public Property ItemNumber As Integer = 1
        Public Property UseStationId As Boolean
        Public Property StationId As Integer

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.Dashboard

    End Class

    ''' <summary>
    ''' Plays a favourite: FavouriteIndex counts from 1.
    ''' </summary>
    Public Class FavouriteControl
        Inherits LineAssignmentBase

        Public Property FavouriteIndex As Integer = 1

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.Favourite

    End Class

    ''' <summary>
    ''' Other actions: MultipleItemLoop completes the players' active loops.
    ''' </summary>
    Public Class OtherControl
        Inherits LineAssignmentBase

        Public Enum ActionEnum
            MultipleItemLoop
        End Enum

        Public Property Action As ActionEnum

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.Other

    End Class

End Namespace
