' Records a playout-service subscriber whose typed callback channel and client endpoint are taken
' from a WCF operation context.
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' A class that contains properties that identify a subscriber to the playout service.
''' </summary>
Public Class PlayoutSvcSubscriber
    Inherits ServiceSubscriberBase
    Public QaeEventsRequested As Boolean = False

    ''' <summary>
    ''' Exposes the base class's stored callback under the playout callback contract type.
    ''' </summary>
    Public Overloads ReadOnly Property Callback() As MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutSvcCallback
        Get
            Return MyBase.SubscriberCallback
        End Get
    End Property

    ''' <summary>
    ''' Private, so a subscriber can only be built with a description, reference and operation
    ''' context.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal description As String, connectionReference As String, context As ServiceModel.OperationContext)
        MyBase.New()
        Me.Description = description
        Me.ConnectionReference = connectionReference
        Me.FillFromOperationContext(Of MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutSvcCallback)(context)
        ReadClientEndpoint(context)
        ' Raised after the context has filled the callback, so listeners read the new value.
        Me.NotifyPropertyChanged("Callback")
    End Sub

End Class
