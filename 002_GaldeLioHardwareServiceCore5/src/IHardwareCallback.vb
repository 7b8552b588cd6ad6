Imports System.ServiceModel

''' <summary>
''' What the service calls on its registered clients. Both calls are one-way, so the poll loop
''' never waits for a client.
''' </summary>
Public Interface IHardwareCallback

    ''' <summary>
    ''' Line changes since the last poll. clientIdKey is the key the client registered with.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub HardwareEvents(clientIdKey As String, events As List(Of HardwareEvent))

    ''' <summary>
    ''' The service is stopping; the client's registration is gone.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub ServiceTerminating()

End Interface
