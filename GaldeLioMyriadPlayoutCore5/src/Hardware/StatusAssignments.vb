Namespace Hardware

    ''' <summary>
    ''' A player's state: PlayerIndex counts from 1.
    ''' </summary>
    Public Class PlayerStatus
        Inherits LineAssignmentBase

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

        Public Enum DisplayEnum
            Active
            Interlinks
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
            Learn
            Plus10
            Cue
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
