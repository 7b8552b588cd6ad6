' Declares the command-type enumerations nested inside the Processor partial class, one per
' command group: log view, splits, log, external, media, players, Qae, recorder, hardware, on-air,
' segue editor view, commands, system, remote, plus three Legacy sets and two preview-mode sets.
' Every enumeration starts with Unknown at 0, which is also the default of an unassigned enum
' variable, so a variable that is never set reads as Unknown. The Inherits clause placed in this
' part applies to the whole Processor class, whichever file holds its other members.
Imports GaldeLio.MyriadPlayoutCore5.Commands

Namespace Commands
    Partial Public Class Processor
        Inherits ProcessorBase

#Region " Private Enumerations: Low-level Commands "

        ''' <summary>
        ''' Members take consecutive values from 0 in declared order, so Home is 1 and
        ''' ToggleSegueEditor is 25; inserting a member anywhere but the end renumbers every member
        ''' after it, which matters wherever these values are stored or compared as numbers.
        ''' </summary>
        Private Enum LogViewCommandTypeEnum
            Unknown
            Home
            JumpToTime
            JumpToNearestHour
            PreviousHour
            NextHour
            PageUp
            PageDown
            ScrollUp
            ScrollDown
            ItemPreview
            ItemPreviewHook
            ItemPreviewExtro
            ItemQuickCue
            ItemQuickCueHook
            ItemQuickCueExtro
            ItemQuickPlay
            ItemQuickPlayHook
            ItemQuickPlayExtro
            ItemDelete
            ItemToggleDelete
            ItemToggleEnding
            ItemChangeEnding
            OpenSegueEditor
            CloseSegueEditor
            ToggleSegueEditor
        End Enum

        Private Enum SplitsCommandTypeEnum
            Unknown
            PlaySplitGroup
            CueSplitGroup
            DumpSplitGroup
            PlayAdvertBreak
            CueAdvertBreak
            DumpAdvertBreak
        End Enum

        Private Enum LogCommandTypeEnum
            Unknown
            AutoSchedule
            CopyHour
            DeleteHour
            MergeAdverts
            RemoveAdverts
        End Enum

        Private Enum ExternalCommandTypeEnum
            Unknown
            Open
            OpenWithStyle
        End Enum

        Private Enum MediaCommandTypeEnum
            Unknown
            ImportFile
            DeleteItem
            MoveItem
            CopyItem
        End Enum

        ''' <summary>
        ''' As Integer is already the default underlying type, so it changes nothing about storage;
        ''' only Unknown is pinned to 0 and the rest count up from it, making SetVolume 21 and
        ''' GetStatus 24.
        ''' </summary>
        Private Enum PlayersCommandTypeEnum As Integer
            Unknown = 0
            Play
            PlayToExtro
            PlayToEnd
            PlayPause
            ReCue
            Pause
            Close
            CloseAll
            FadeOut
            FadeTo
            PlayItem
            PlayItemToExtro
            PlayItemToEnd
            PlayPauseItem
            CueItem
            PauseItem
            CloseItem
            FadeOutItem
            FadeToItem
            PreviewMode
            SetVolume
            GetCount
            GetEmptyCount
            GetStatus
        End Enum

        Private Enum QaeCommandTypeEnum As Integer
            Unknown = 0
            Go
            ChangeMode
            ToggleMode
            PreCue
            GetStatus
            GetMode
            ChangeItemEnding
            ToggleItemEnding
            DumpItem
            FadeAllCompletingItems
            CloseAllCompletingItems
        End Enum

        ''' <summary>
        ''' Same members and numbers as PlayerPreviewMode, Unknown 0 through Force 3, but implicit
        ''' here, so reordering these members renumbers them while PlayerPreviewMode keeps its
        ''' explicit values.
        ''' </summary>
        Private Enum RecorderPreviewMode As Integer
            Unknown
            Clear
            Request
            Force
        End Enum

        Private Enum RecorderCommandTypeEnum As Integer
            Unknown
            RecordItem
            RequestRecord
            WaitForLevel
            ''' <summary>
            ''' Square brackets let a keyword such as Resume, Return or Exit serve as a member name;
            ''' a qualified reference like RecorderCommandTypeEnum.Resume needs no brackets.
            ''' </summary>
            [Resume]
            Pause
            Abandon
            CloseAndSave
            GetCount
            GetEmptyCount
            GetStatus
        End Enum

        Private Enum PlayerPreviewMode As Integer
            Unknown = 0
            Clear = 1
            Request = 2
            Force = 3
        End Enum

        Private Enum HardwareCommandTypeEnum
            Unknown
            ReadLine
            WriteLine
        End Enum

        Private Enum OnAirCommandTypeEnum
            Unknown
            RequestControl
            ReleaseControl
            GetControlStatus
            GetNowPlayingFull
            GetNowPlayingSimple
            SetNowPlayingSimple
            GetShowInformation
            SetShowInformation
        End Enum

        Private Enum SegEditViewCommandTypeEnum
            Unknown
            OpenPopupSegueEditor
            ClosePopupSegueEditor
            TogglePopupSegueEditor
            NextStep
            StartNewVoiceLink
        End Enum

        ''' <summary>
        ''' Declared Friend rather than Private, so code elsewhere in the assembly can name
        ''' Processor.CommandsCommandTypeEnum, while the other enumerations here are usable only
        ''' inside Processor.
        ''' </summary>
        Friend Enum CommandsCommandTypeEnum As Integer
            Unknown
            GetList
            [Wait]
            IgnoreFails
            StopOnFail
            [Return]
            [Exit]
        End Enum

        Private Enum SystemCommandTypeEnum
            Unknown
            ShowMessage
            ShowMessageYesNo
            GetComputerName
            GetCurrentHour
            GetCurrentHourUtc
            GetCurrentMinute
            GetCurrentMinuteUtc
            GetCurrentSecond
            GetCurrentSecondUtc
            GetCurrentYear
            GetCurrentYearUtc
            GetCurrentMonth
            GetCurrentMonthUtc
            GetCurrentDay
            GetCurrentDayUtc
            GetCurrentDayOfWeek
            GetCurrentDayOfWeekUtc
        End Enum

        ''' <summary>
        ''' The Legacy enumerations are distinct types from the newer ones, with their own
        ''' numbering: LegacyLogViewCommandEnum.PrevHour is 3 while
        ''' LogViewCommandTypeEnum.PreviousHour is 4, so converting between them needs an explicit
        ''' mapping, not a cast.
        ''' </summary>
        Private Enum LegacyLogItemCommandEnum
            Unknown
            Preview
            Delete
            ToggleDelete
            ToggleEnding
        End Enum

        Private Enum LegacyLogViewCommandEnum
            Unknown
            Home
            NextHour
            PrevHour
            PageUp
            PageDown
            ScrollUp
            ScrollDown
        End Enum

        Private Enum LegacyICCommandEnum
            Unknown
            Play
            Cue
        End Enum

        Private Enum RemoteCommandTypeEnum
            Unknown
            SendTCPMessage
            SendUDPMessage
            HttpGet
        End Enum

#End Region

    End Class
End Namespace
