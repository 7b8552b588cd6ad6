Imports System.ComponentModel

''' <summary>
''' The progress of a job made of actions: the job adds an action (which becomes the current one)
''' and sets how far it has got; a display follows the events.
''' </summary>
Public Class ProgressClass
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event CurrentActionCaptionChangedEvent(sender As ProgressClass, e As String)
    Public Event CurrentProgressChangedEvent(sender As ProgressClass, e As ProgressChangedEventArgs)

    Public Class ProgressChangedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' From 0 to 100.
        ''' </summary>
        Public ReadOnly Property NewValue As Double

        Public Sub New(newValue As Double)
            Me.NewValue = newValue
        End Sub
    End Class

    Private ReadOnly _Actions As New TrulyObservableCollection(Of ProgressItem)
    Public ReadOnly Property Actions As TrulyObservableCollection(Of ProgressItem)
        Get
            Return _Actions
        End Get
    End Property

    ''' <summary>
    ''' The last action added.
    ''' </summary>
    Private _CurrentAction As ProgressItem

    ''' <summary>
    ''' Adds an action with this caption and makes it the current one.
    ''' </summary>
    Public Function AddAction(caption As String) As ProgressItem
        _CurrentAction = New ProgressItem(caption)
        _Actions.Add(_CurrentAction)
        RaiseEvent CurrentActionCaptionChangedEvent(Me, caption)
        Return _CurrentAction
    End Function

    ''' <summary>
    ''' How far the current action has got, kept within 0 to 100.
    ''' </summary>
    Public Property CurrentActionProgress As Double
        Get
            Return If(_CurrentAction Is Nothing, 0, _CurrentAction.Progress)
        End Get
        Set(value As Double)
            If _CurrentAction Is Nothing Then AddAction("")
            _CurrentAction.Progress = ToRange(value, 0, 100)
            RaiseEvent CurrentProgressChangedEvent(Me, New ProgressChangedEventArgs(_CurrentAction.Progress))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentActionProgress"))
        End Set
    End Property

End Class
