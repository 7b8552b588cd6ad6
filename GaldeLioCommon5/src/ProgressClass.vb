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

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Starts with an action of this caption.
    ''' </summary>
    Public Sub New(caption As String)
        AddAction(caption)
    End Sub

    ''' <summary>
    ''' Adds an action with this caption and makes it the current one.
    ''' </summary>
    Public Function AddAction(caption As String) As ProgressItem
        Return AddAction(New ProgressItem(caption))
    End Function

    ''' <summary>
    ''' Adds the action and makes it the current one.
    ''' </summary>
    Public Function AddAction(action As ProgressItem) As ProgressItem
        _CurrentAction = action
        _Actions.Add(_CurrentAction)
        RaiseEvent CurrentActionCaptionChangedEvent(Me, action.Caption)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentActionCaption"))
        Return _CurrentAction
    End Function

    ''' <summary>
    ''' The current action starts from 0.
    ''' </summary>
    Public Sub SetStarted()
        CurrentActionProgress = 0
    End Sub

    ''' <summary>
    ''' The current action is complete (100).
    ''' </summary>
    Public Sub SetFinished()
        CurrentActionProgress = 100
    End Sub

    ''' <summary>
    ''' Set to ask the work shown to stop; the work reads it as it goes.
    ''' </summary>
    Public Property Cancel As Boolean

    Private _MultiLine As Boolean
    ''' <summary>
    ''' The display shows a line for each action, under MultiLineCaption, rather than the
    ''' current action alone.
    ''' </summary>
    Public Property MultiLine As Boolean
        Get
            Return _MultiLine
        End Get
        Set(value As Boolean)
            _MultiLine = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MultiLine"))
        End Set
    End Property

    Private _MultiLineCaption As String = ""
    Public Property MultiLineCaption As String
        Get
            Return _MultiLineCaption
        End Get
        Set(value As String)
            _MultiLineCaption = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MultiLineCaption"))
        End Set
    End Property

    Private _ShowSuccess As Boolean
    ''' <summary>
    ''' The display shows how each action ended (ProgressItem.Success).
    ''' </summary>
    Public Property ShowSuccess As Boolean
        Get
            Return _ShowSuccess
        End Get
        Set(value As Boolean)
            _ShowSuccess = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShowSuccess"))
        End Set
    End Property

    ''' <summary>
    ''' The caption of the current action; setting another caption adds an action with it.
    ''' </summary>
    Public Property CurrentActionCaption As String
        Get
            Return If(_CurrentAction Is Nothing, "", _CurrentAction.Caption)
        End Get
        Set(value As String)
            If value <> CurrentActionCaption Then AddAction(value)
        End Set
    End Property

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
