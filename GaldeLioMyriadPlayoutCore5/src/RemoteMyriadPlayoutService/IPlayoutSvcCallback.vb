Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather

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

        <OperationContract(IsOneWay:=True)>
        Sub CurrentUserChanged(user As MyriadUser)

        ''' <summary>
        ''' A log item changed: its reference, what changed and the new value in JSON.
        ''' </summary>
        <OperationContract(IsOneWay:=True)>
        Sub LogItemChanged(reference As Integer, changeType As ILog.ItemChangeTypeEnum, newValue As String)

        <OperationContract(IsOneWay:=True)>
        Sub SmartInfoCurrentItemUpdate(info As SmartInfoItem)

        <OperationContract(IsOneWay:=True)>
        Sub SmartInfoWeatherUpdate(info As WeatherReport)

        <OperationContract(IsOneWay:=True)>
        <ServiceKnownType(GetType(QaeMediaItem))>
        Sub QaeItemsUpdate(items As QaeItems)

        ''' <summary>
        ''' The position in the QAE's current item, by the item's log reference.
        ''' </summary>
        <OperationContract(IsOneWay:=True)>
        Sub QaeItemPositionUpdate(itemReference As Long, position As QnxtAudioEngine.QaeItemPositionUpdate)

    End Interface

End Namespace
