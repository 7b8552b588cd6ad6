Imports System.ComponentModel

''' <summary>
''' A sign-in through a service's own web page: the address the sign-in browser is at.
''' </summary>
Public Class SocialAuth
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _Url As String = ""

    Public Property Url As String
        Get
            Return _Url
        End Get
        Set(value As String)
            _Url = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Url)))
        End Set
    End Property

End Class
