Imports System.ComponentModel

''' <summary>
''' A client subscribed to a WCF service's callbacks: who it is, its callback channel and when it
''' was last heard from. CallbackClosedEvent is raised, with the callback channel as sender, when
''' that channel closes or faults.
''' </summary>
Public Class ServiceSubscriberBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Event CallbackClosedEvent(sender As Object, e As EventArgs)

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _Description As String = ""
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
            NotifyPropertyChanged("Description")
        End Set
    End Property

    Private _ConnectionReference As String = ""
    ''' <summary>
    ''' The client's own name for its connection; a new subscription under the same reference
    ''' replaces the old one.
    ''' </summary>
    Public Property ConnectionReference As String
        Get
            Return _ConnectionReference
        End Get
        Set(value As String)
            _ConnectionReference = value
            NotifyPropertyChanged("ConnectionReference")
        End Set
    End Property

    ''' <summary>
    ''' The callback channel, as the callback contract's type.
    ''' </summary>
    Public ReadOnly Property SubscriberCallback As Object

    ''' <summary>
    ''' The same callback channel, as a communication object.
    ''' </summary>
    Public ReadOnly Property CallbackIComm As ICommunicationObject

    Private _LastCommunicationTime As DateTime
    Public ReadOnly Property LastCommunicationTime As DateTime
        Get
            Return _LastCommunicationTime
        End Get
    End Property

    ''' <summary>
    ''' Records that the subscriber was heard from (or reached) now.
    ''' </summary>
    Public Sub HasCommunicated()
        _LastCommunicationTime = Now
        NotifyPropertyChanged("LastCommunicationTime")
    End Sub

    ''' <summary>
    ''' Takes the callback channel of the client whose call this context is.
    ''' </summary>
    Protected Sub FillFromOperationContext(Of TCallback)(context As OperationContext)
        _SubscriberCallback = context.GetCallbackChannel(Of TCallback)()
        _CallbackIComm = DirectCast(_SubscriberCallback, ICommunicationObject)
        AddHandler _CallbackIComm.Closed, AddressOf CallbackChannelClosed
        AddHandler _CallbackIComm.Faulted, AddressOf CallbackChannelClosed
        NotifyPropertyChanged("SubscriberCallback")
    End Sub

    Private Sub CallbackChannelClosed(sender As Object, e As EventArgs)
        RemoveHandler _CallbackIComm.Closed, AddressOf CallbackChannelClosed
        RemoveHandler _CallbackIComm.Faulted, AddressOf CallbackChannelClosed
        RaiseEvent CallbackClosedEvent(_SubscriberCallback, e)
    End Sub

End Class
