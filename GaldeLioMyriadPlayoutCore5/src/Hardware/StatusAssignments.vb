Namespace Hardware

    ''' <summary>
    ''' A player's state: PlayerIndex counts from 1.
    ''' </summary>
    Public Class PlayerStatus
        Inherits LineAssignmentBase

        ''' <summary>
        ''' Lit while the player plays (Play), while it holds its item cued (Cue), while it records
        ''' (Rec: the media engine's players only play, so never).
        ''' </summary>
        Public Enum DisplayEnum
            Play
            Cue
            Rec
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(display As DisplayEnum, playerIndex As Integer)
            Me.Display = display
            Me.PlayerIndex = playerIndex
        End Sub

        Public Property Display As DisplayEnum
        Public Property PlayerIndex As Integer = 1

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.PlayerStatus

    End Class

    ''' <summary>
    ''' The recorder's state.
    ''' </summary>
    Public Class RecorderStatus
        Inherits LineAssignmentBase

        ''' <summary>
        ''' Lit while the media engine's first recorder is idle (Stop), while it records (Rec).
        ''' </summary>
        Public Enum DisplayEnum
            [Stop]
            Rec
        End Enum

        Public Property Display As DisplayEnum

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.RecorderStatus

    End Class

    ''' <summary>
    ''' The segue editor's state.
    ''' </summary>
    Public Class SegEditorStatus
        Inherits LineAssignmentBase

        ''' <summary>
        ''' Lit while a segue editor window is open: the X-keys keypad's name for it is Active.
        ''' </summary>
        Public Enum DisplayEnum
            Active
            Interlinks = Active
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(display As DisplayEnum)
            Me.Display = display
        End Sub

        Public Property Display As DisplayEnum

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.SegEditorStatus

    End Class

    ''' <summary>
    ''' A favourite's state: FavouriteIndex counts from 1.
    ''' </summary>
    Public Class FavouriteStatus
        Inherits LineAssignmentBase

        ''' <summary>
        ''' Lit while the current favourites set has a favourite at the index (Assignment), while
        ''' it has none there (Empty).
        ''' </summary>
        Public Enum DisplayEnum
            Assignment
            Empty
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(display As DisplayEnum, favouriteIndex As Integer)
            Me.Display = display
            Me.FavouriteIndex = favouriteIndex
        End Sub

        Public Property Display As DisplayEnum
        Public Property FavouriteIndex As Integer = 1

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.FavouriteStatus

    End Class

    ''' <summary>
    ''' The automation's (QAE's) state: StationId -1 follows every station.
    ''' </summary>
    Public Class QaeStatus
        Inherits LineAssignmentBase

        Public Enum DisplayEnum
            Status
            Play
            Pause
            Item
            CrossFade
            ''' <summary>
            ''' Lit while the QAE learns segues (Seg_Ed mode).
            ''' </summary>
            Learn
            ''' <summary>
            ''' Lit while the current item plays with more than ten seconds to go to the next one.
            ''' </summary>
            Plus10
            ''' <summary>
            ''' Lit while the current item waits for Go.
            ''' </summary>
            Cue
            ''' <summary>
            ''' Lit while the current item plays: Next (Go) overrides it.
            ''' </summary>
            CipOverride
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(display As DisplayEnum, stationId As Integer)
            Me.Display = display
            Me.StationId = stationId
        End Sub

        Public Property Display As DisplayEnum
        Public Property StationId As Integer = -1

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.QAEStatus

    End Class

    ''' <summary>
    ''' On-air control's state.
    ''' </summary>
    Public Class OACStatus
        Inherits LineAssignmentBase

        Public Enum DisplayEnum
            Confirmed
            Connected
        End Enum

        Public Property Display As DisplayEnum

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.Onair

    End Class

    ''' <summary>
    ''' The OCP connection's state.
    ''' </summary>
    Public Class OCPStatus
        Inherits LineAssignmentBase

        Public Enum DisplayEnum
            Confirmed
            Connected
        End Enum

        Public Property Display As DisplayEnum

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.OCP

    End Class

    ''' <summary>
    ''' The Myriad network connection's state.
    ''' </summary>
    Public Class MyriadNetworkStatus
        Inherits LineAssignmentBase

        Public Enum DisplayEnum
            Confirmed
            Connected
        End Enum

        Public Property Display As DisplayEnum

        Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum = HardwareManagerBase.LineAssignmentTypeEnum.Network

    End Class

End Namespace
