Imports System.ComponentModel

''' <summary>
''' The progress of a long task, for display: the action under way and how far it is (0 to 100).
''' Changes are announced through PropertyChanged, from whichever thread makes them.
''' </summary>
Public Class ProgressClass
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _CurrentActionCaption As String = ""
    Private _CurrentActionProgress As Double

    Public Property CurrentActionCaption As String
        Get
            Return _CurrentActionCaption
        End Get
        Set(value As String)
            If value = _CurrentActionCaption Then Exit Property
            _CurrentActionCaption = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CurrentActionCaption)))
        End Set
    End Property

    ''' <summary>
    ''' Percent done, kept within 0 to 100.
    ''' </summary>
    Public Property CurrentActionProgress As Double
        Get
            Return _CurrentActionProgress
        End Get
        Set(value As Double)
            value = Math.Min(Math.Max(value, 0), 100)
            If value = _CurrentActionProgress Then Exit Property
            _CurrentActionProgress = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CurrentActionProgress)))
        End Set
    End Property

End Class
