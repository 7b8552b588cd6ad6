Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.RemoteMediaEngine
Imports System.ServiceModel

''' <summary>
''' Holds state information about a client's subscription to receive engine events
''' </summary>
Public Class EngineSubscriber
    Inherits ServiceSubscriberBase

    ''' <summary>
    ''' Returns SubscriberCallback as the engine callback; DirectCast throws an InvalidCastException
    ''' if it holds another type, and Nothing passes through as Nothing.
    ''' </summary>
    Public ReadOnly Property Subscriber As IMediaEngineServerCallback
        Get
            Return DirectCast(Me.SubscriberCallback, IMediaEngineServerCallback)
        End Get
    End Property

    Private Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal description As String, connectionReference As String, ByVal context As OperationContext)
        MyBase.New()
        Me.Description = description
        Me.ConnectionReference = connectionReference
        MyBase.FillFromOperationContext(Of IMediaEngineServerCallback)(context)
        ' Subscriber has no setter of its own, so its change is announced here once the base has
        ' been filled from the operation context.
        MyBase.NotifyPropertyChanged("Subscriber")
    End Sub

End Class
