' Holds an enabled flag and a SmoothEditCustomFieldClass item for a mass change, and raises
' PropertyChanged only when either value actually changes, so bound views can refresh.
Imports GaldeLio.MyriadPlayoutCore5

Public Class MassChangeCustomFieldClass
    Implements ComponentModel.INotifyPropertyChanged

#Region "Notifies"

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Each setter passes its own property name, so listeners know which value changed.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

#End Region 'Notifies

#Region "Properties and Fields"

    Private _IsEnabled As Boolean
    Public Property IsEnabled As Boolean
        Get
            Return _IsEnabled
        End Get
        Set(value As Boolean)
            ' Assigning the same flag twice notifies only once.
            If Not _IsEnabled.Equals(value) Then
                _IsEnabled = value
                NotifyPropertyChanged("IsEnabled")
            End If
        End Set
    End Property

    Private _Item As SmoothEditCustomFieldClass
    Public Property Item As SmoothEditCustomFieldClass
        Get
            Return _Item
        End Get
        Set(value As SmoothEditCustomFieldClass)
            ' Equals is only called on a stored item that exists; while none is stored, any
            ' assignment, even Nothing, raises the event.
            If Not _Item Is Nothing Then
                If Not _Item.Equals(value) Then
                    _Item = value
                    NotifyPropertyChanged("Item")
                End If
            Else
                _Item = value
                NotifyPropertyChanged("Item")
            End If
        End Set
    End Property

#End Region 'Properties and Fields

#Region "Methods"


#End Region 'Methods

End Class
