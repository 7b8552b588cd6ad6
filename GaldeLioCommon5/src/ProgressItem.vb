Imports System.ComponentModel

''' <summary>
''' One action of a <see cref="ProgressClass"/>: its caption and how far it has got (0 to 100).
''' </summary>
Public Class ProgressItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' How the action ended, shown by a display whose progress has ShowSuccess set.
    ''' </summary>
    Public Enum SuccessEnum
        None
        Success
        Failure
    End Enum

    Public Sub New(caption As String)
        _Caption = caption
    End Sub

    Private _Caption As String
    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            If _Caption <> value Then
                _Caption = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Caption"))
            End If
        End Set
    End Property

    Private _Progress As Double
    Public Property Progress As Double
        Get
            Return _Progress
        End Get
        Set(value As Double)
            If _Progress <> value Then
                _Progress = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Progress"))
            End If
        End Set
    End Property

    Private _Success As SuccessEnum
    Public Property Success As SuccessEnum
        Get
            Return _Success
        End Get
        Set(value As SuccessEnum)
            If _Success <> value Then
                _Success = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Success"))
            End If
        End Set
    End Property

End Class
