Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Which value of a timing an editor control shows and sets.
''' </summary>
Public Enum TimingParamEnum
    start
    middle
    [end]
    length
End Enum

''' <summary>
''' Edits one timing of an item (its start, middle, end and length) within an overall stretch:
''' whichever way the timing is changed, start and end are kept inside OverallMediaLength with
''' start before end, and (for an intro) the middle between them.
''' </summary>
Public Class MediaTimingEditor
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raised for each change of the timing's start, middle or end (PropertyName in lower case).
    ''' </summary>
    Public Event TimingChangedEvent(sender As Object, e As PropertyChangedEventArgs)

    Private WithEvents _Timing As MediaTiming
    Private WithEvents _OverallMediaLength As MediaTiming
    Private _Adjusting As Boolean

    Public Sub New(timing As MediaTiming, type As MediaItemTimingPointsEnum, overall As MediaTiming)
        _Timing = timing
        TimingType = type
        _OverallMediaLength = overall
    End Sub

    Public ReadOnly Property Timing As MediaTiming
        Get
            Return _Timing
        End Get
    End Property

    Public ReadOnly Property OverallMediaLength As MediaTiming
        Get
            Return _OverallMediaLength
        End Get
    End Property

    Public ReadOnly Property TimingType As MediaItemTimingPointsEnum

    Public Property Start As TimeSpan
        Get
            Return _Timing.Start
        End Get
        Set(value As TimeSpan)
            _Timing.Start = value
        End Set
    End Property

    Public Property Middle As TimeSpan
        Get
            Return _Timing.Middle
        End Get
        Set(value As TimeSpan)
            _Timing.Middle = value
        End Set
    End Property

    Public Property [End] As TimeSpan
        Get
            Return _Timing.End
        End Get
        Set(value As TimeSpan)
            _Timing.End = value
        End Set
    End Property

    ''' <summary>
    ''' Setting it moves the end (as far as the overall end allows).
    ''' </summary>
    Public Property Length As TimeSpan
        Get
            Return _Timing.Length
        End Get
        Set(value As TimeSpan)
            _Timing.End = _Timing.Start + Max(value, TimeSpan.Zero)
        End Set
    End Property

    ''' <summary>
    ''' Tells the controls showing the timing to read all its values again.
    ''' </summary>
    Public Sub UpdateDisplay()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Nothing))
    End Sub

    ''' <summary>
    ''' Brings the timing back within the overall stretch; when end and start cross, the one not
    ''' just changed (changed = "End" or another name) follows the other.
    ''' </summary>
    Private Sub Constrain(changed As String)
        Dim lo = TimeSpan.Zero, hi = TimeSpan.MaxValue
        If _OverallMediaLength IsNot Nothing AndAlso _OverallMediaLength.End >= _OverallMediaLength.Start Then
            lo = _OverallMediaLength.Start
            hi = _OverallMediaLength.End
        End If
        With _Timing
            .Start = ToRange(.Start, lo, hi)
            .End = ToRange(.End, lo, hi)
            If .End < .Start Then
                If changed = "End" Then .Start = .End Else .End = .Start
            End If
            If TimingType = MediaItemTimingPointsEnum.IntroStart Then .Middle = ToRange(.Middle, .Start, .End)
        End With
    End Sub

    Private Sub _Timing_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Timing.PropertyChanged
        If e.PropertyName = "Length" Then
            RaiseEvent PropertyChanged(Me, e)
            Return
        End If
        If Not _Adjusting Then
            _Adjusting = True
            Try
                Constrain(e.PropertyName)
            Finally
                _Adjusting = False
            End Try
        End If
        RaiseEvent PropertyChanged(Me, e)
        RaiseEvent TimingChangedEvent(Me, New PropertyChangedEventArgs(e.PropertyName.ToLower))
    End Sub

    Private Sub _OverallMediaLength_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _OverallMediaLength.PropertyChanged
        If _Adjusting OrElse e.PropertyName = "Length" Then Return
        _Adjusting = True
        Try
            Constrain("")
        Finally
            _Adjusting = False
        End Try
    End Sub

End Class
