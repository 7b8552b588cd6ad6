Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.RemoteMediaEngine
Imports System.ServiceModel

''' <summary>
''' Holds state information about a client's subscription to receive player events
''' </summary>
''' <remarks>
''' This subscription mechanism applies to both the Player and the PlayerTester.
''' In theory, the "tester" is basically like a subscriber to both mono player events and tester player events; and it provides a means to invoke the "tester" interface.
''' But in practice, we keep them as distinct but parallel mechanisms because:
''' 1) we declare the "player" interface with a "player callback", and the "tester" with a distinct "tester callback"
''' 2) therefore we must make distinct calls to invoke "player callbacks" and "tester callbacks"
''' 3) therefore we manage distinct subscriber lists (even though the classes are the same) for "player" and "tester" subscribers.
''' 
''' In case (3), for an "observer pattern" enabling both applications to register and share --the logic to send callbacks specific to the interface is encapsulated in each respective service implementation. 
''' 
''' HOWEVER, it is suggested that we consdier refactoring the methods on the callbacks so we have a single method for common callbacks, and one method that takes paramters to differentiate the specific player or tester callbacks.
''' In this design, we could then have a shared (ie common) handler to do most work of managing subscriber lists, and allow different services to provide a parameter to differentiate the player and tester callbacks.
''' </remarks>
Public Class PlayerSubscriber
    Inherits ServiceSubscriberBase

    ''' <summary>
    ''' May be Nothing, in which case updates fall back to a 5 second interval.
    ''' </summary>
    Friend Property Options As RemoteMediaEngine.IMediaEngineServerPlayer.PlayerSubscriptionOptions

    ''' <summary>
    ''' Stays Nothing until SetNextPositionUpdateDue is first called.
    ''' </summary>
    Friend Property NextPositionUpdateDueUtc As DateTime?
    ''' <summary>
    ''' The due time is measured from now in UTC. For example, with a 2 second interval set at
    ''' 10:00:00, the next update falls due at 10:00:02.
    ''' </summary>
    Friend Sub SetNextPositionUpdateDue()
        Dim dueInterval As TimeSpan
        If Options Is Nothing Then
            dueInterval = TimeSpan.FromSeconds(5)
        Else
            dueInterval = Options.PositionUpdateInterval
        End If
        NextPositionUpdateDueUtc = DateTime.UtcNow.Add(dueInterval)
    End Sub

    Public ReadOnly Property Subscriber As IMediaEngineServerPlayerCallback
        Get
            ' The constructor fills the callback as IMediaEngineServerPlayerCallback, so this cast
            ' matches it.
            Return DirectCast(Me.SubscriberCallback, IMediaEngineServerPlayerCallback)
        End Get
    End Property

    Private Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal description As String, connectionReference As String, ByVal context As OperationContext)
        MyBase.New()
        Me.Description = description

        Me.ConnectionReference = connectionReference
        ' The context should be the subscribing client's own call, since the callback is taken
        ' from it.
        MyBase.FillFromOperationContext(Of IMediaEngineServerPlayerCallback)(context)
        ' Subscriber is computed from the callback, so its change is raised by hand once the
        ' callback is filled.
        MyBase.NotifyPropertyChanged("Subscriber")
    End Sub

End Class
