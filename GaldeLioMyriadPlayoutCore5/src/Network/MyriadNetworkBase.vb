''' <summary>
''' A link to a Myriad Network server, which plays advert breaks and split groups for the
''' station: the commands a network takes, and the events its messages are reported as. The
''' derived class knows the messages; it raises the events through the Trigger methods.
''' </summary>
Public MustInherit Class MyriadNetworkBase
    Inherits MyriadNetConnectionBase

#Region "Nested types"

    Public Enum NotificationTypeEnum
        Started
        Failed
        Dumped
        StoppedNatural
        Pausing
    End Enum

    Public Class AdvertBreakNotificationEventArgs
        Inherits EventArgs

        Public Sub New(notificationType As NotificationTypeEnum, breakDateTimeUtc As Date)
            Me.NotificationType = notificationType
            Me.BreakDateTimeUtc = breakDateTimeUtc
        End Sub

        Public ReadOnly Property NotificationType As NotificationTypeEnum
        Public ReadOnly Property BreakDateTimeUtc As Date
    End Class

    Public Class SplitGroupNotificationEventArgs
        Inherits EventArgs

        Public Sub New(notificationType As NotificationTypeEnum, groupId As Integer)
            Me.NotificationType = notificationType
            Me.GroupId = groupId
        End Sub

        Public ReadOnly Property NotificationType As NotificationTypeEnum
        Public ReadOnly Property GroupId As Integer
    End Class

    Public Class AdvertBreakInfoEventArgs
        Inherits EventArgs

        Public Property BreakInfos As List(Of SplitBreak)
    End Class

    Public Class SplitGroupRangeInfoEventArgs
        Inherits EventArgs

        Public Class GroupRangeInfo
            Public Property RangeIndex As Integer
            Public Property RangeTitle As String = ""
        End Class

        Public Property GroupRangeInfos As List(Of GroupRangeInfo)
    End Class

    Public Class SplitGroupInfoEventArgs
        Inherits EventArgs

        Public Property GroupInfos As List(Of SplitGroup)
        ''' <summary>
        ''' The list has every group of the network (False: only some of them).
        ''' </summary>
        Public Property AllGroupsIncluded As Boolean
    End Class

#End Region

#Region "Events"

    ''' <summary>
    ''' The network's advert log was edited.
    ''' </summary>
    Public Event AdvertLogEdited(sender As MyriadNetworkBase, e As EventArgs)
    ''' <summary>
    ''' An advert break started, failed, was dumped, ended or is about to end.
    ''' </summary>
    Public Event AdvertBreakNotification(sender As MyriadNetworkBase, e As AdvertBreakNotificationEventArgs)
    ''' <summary>
    ''' A split group started, failed, was dumped, ended or is about to end.
    ''' </summary>
    Public Event SplitGroupNotification(sender As MyriadNetworkBase, e As SplitGroupNotificationEventArgs)
    ''' <summary>
    ''' The lengths of advert breaks (the answer to RequestBreakLengths).
    ''' </summary>
    Public Event AdvertBreaksInformation(sender As MyriadNetworkBase, e As AdvertBreakInfoEventArgs)
    Public Event SplitGroupRangesInformation(sender As MyriadNetworkBase, e As SplitGroupRangeInfoEventArgs)
    ''' <summary>
    ''' Split groups and their lengths (the answer to RequestSplitGroupLengths).
    ''' </summary>
    Public Event SplitGroupsInformation(sender As MyriadNetworkBase, e As SplitGroupInfoEventArgs)

    Protected Sub TriggerAdvertLogEdited(e As EventArgs)
        RaiseEvent AdvertLogEdited(Me, e)
    End Sub

    Protected Sub TriggerAdvertBreakNotificationEvent(e As AdvertBreakNotificationEventArgs)
        RaiseEvent AdvertBreakNotification(Me, e)
    End Sub

    Protected Sub TriggerSplitGroupNotificationEvent(e As SplitGroupNotificationEventArgs)
        RaiseEvent SplitGroupNotification(Me, e)
    End Sub

    Protected Sub TriggerAdvertBreaksInformationEvent(e As AdvertBreakInfoEventArgs)
        RaiseEvent AdvertBreaksInformation(Me, e)
    End Sub

    Protected Sub TriggerSplitGroupRangesInformationEvent(e As SplitGroupRangeInfoEventArgs)
        RaiseEvent SplitGroupRangesInformation(Me, e)
    End Sub

    Protected Sub TriggerSplitGroupsInformationEvent(e As SplitGroupInfoEventArgs)
        RaiseEvent SplitGroupsInformation(Me, e)
    End Sub

#End Region

#Region "Commands"

    Public MustOverride Function PlayAdvertBreak(breakDateUtc As Date) As Boolean
    Public MustOverride Function CueAdvertBreak(breakDateUtc As Date) As Boolean
    Public MustOverride Function DumpAdvertBreak(breakDateUtc As Date) As Boolean
    Public MustOverride Function RequestBreakLengths(breaks As List(Of Date)) As Boolean
    Public MustOverride Function RequestSplitGroupLengths(groups As List(Of Integer)) As Boolean
    Public MustOverride Function PlaySplitGroup(groupId As Integer) As Boolean
    Public MustOverride Function CueSplitGroup(groupId As Integer) As Boolean
    Public MustOverride Function DumpSplitGroup(groupId As Integer) As Boolean

#End Region

    Public Sub New(stationId As Integer)
        MyBase.New(stationId)
    End Sub

End Class
