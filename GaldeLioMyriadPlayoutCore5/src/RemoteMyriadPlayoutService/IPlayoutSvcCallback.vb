Imports GaldeLio.MyriadDatabaseCore5

Namespace RemoteMyriadPlayoutService

    ''' <summary>
    ''' What the playout service tells its net.tcp subscribers.
    ''' </summary>
    Public Interface IPlayoutSvcCallback

        ''' <summary>
        ''' The QAE's state as an event tells it: its current item (the log reference, or
        ''' "NoItemsLoaded") and that item's index, the QAE's mode and the position in the item.
        ''' </summary>
        <DataContract>
        Class QaeCallbackParams
            <DataMember> Public Property ItemReference As String = ""
            <DataMember> Public Property QaeIndex As Integer
            <DataMember> Public Property QaeMode As Integer
            <DataMember> Public Property QaePosition As TimeSpan
        End Class

        <OperationContract(IsOneWay:=True)>
        Sub ServerTerminating()

        <OperationContract(IsOneWay:=True)>
        Sub QaeEventCallback(params As QaeCallbackParams)

        <OperationContract(IsOneWay:=True)>
        Sub StationClosedCallback(stationId As Integer)

        <OperationContract(IsOneWay:=True)>
        Sub StationOpenedCallback(stationInfo As StationInfo)

    End Interface

End Namespace
