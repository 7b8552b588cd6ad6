Imports System.ComponentModel

''' <summary>
''' When an item may be scheduled on one station (StationId, 0 for all): not at all
''' (SchedulingInhibited), and the hours of each day of the week it is kept out of.
''' </summary>
<DataContract>
Public Class MediaItemScheduling
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
    End Sub

    Public Sub New(stationId As Integer)
        Me.StationId = stationId
    End Sub

    <DataMember> Public Property StationId As Integer

    Private _SchedulingInhibited As Boolean
    <DataMember> Public Property SchedulingInhibited As Boolean
        Get
            Return _SchedulingInhibited
        End Get
        Set(value As Boolean)
            _SchedulingInhibited = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SchedulingInhibited"))
        End Set
    End Property

    ''' <summary>
    ''' The restrictions of each day, keyed by DayOfWeek (0 Sunday to 6 Saturday): all seven, none
    ''' restricted, in a new scheduling.
    ''' </summary>
    <DataMember> Public Property DayHourRestrictions As Dictionary(Of Integer, DayHourRestriction) =
        Enumerable.Range(0, 7).ToDictionary(Function(day) day, Function(day) New DayHourRestriction With {.DayOfWeek = day})

End Class

''' <summary>
''' The hours of one day of the week an item is kept out of: HourRestrictions holds 24 values, one
''' an hour, non-zero where the item may not be scheduled.
''' </summary>
<DataContract>
Public Class DayHourRestriction

    <DataMember> Public Property DayOfWeek As Integer

    <DataMember> Public Property HourRestrictions As New List(Of Integer)(New Integer(23) {})

    ''' <summary>
    ''' The restricted hours as one value: bit h set for each restricted hour h.
    ''' </summary>
    Public Function GetDayHourRestrictionValue() As Integer
        Dim value As Integer
        For h = 0 To 23
            If HourRestrictions(h) <> 0 Then value = value Or (1 << h)
        Next
        Return value
    End Function

    Public Sub SetDayHourRestrictionValue(value As Integer)
        For h = 0 To 23
            HourRestrictions(h) = If((value And (1 << h)) <> 0, 1, 0)
        Next
    End Sub

End Class
