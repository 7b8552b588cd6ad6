Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather

Namespace RemoteMyriadPlayoutService

    ''' <summary>
    ''' The operations both playout services offer: over net.tcp (IPlayoutDuplexSvc) and over
    ''' HTTP (IPlayoutSimpleSvc, where a call that changes something is a POST with its parameters
    ''' in a JSON object, and the others a GET with them in the query).
    ''' </summary>
    <ServiceContract>
    Public Interface IPlayoutSvcBase

        ''' <summary>
        ''' The playout program's version.
        ''' </summary>
        <DataContract>
        Class ApplicationVersion
            <DataMember> Public Property AssemblyVersion As String = ""
            <DataMember> Public Property InformationVersion As String = ""
            <DataMember> Public Property FileVersion As String = ""
        End Class

        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function HardwareWriteLine(deviceIndex As Integer, lineIndex As Integer, lineState As HardwareLineStateEnum) As Boolean

        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function OnAirControlRequest() As Boolean

        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function OnAirControlRelease() As Boolean

        <OperationContract>
        <WebGet>
        Function SmartInfoGetCurrentWeather() As WeatherReport

        ''' <summary>
        ''' Takes the QAE's active item at the index out (with its secondary item, as dumpType says).
        ''' </summary>
        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Sub QaeDumpItem(itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum)

    End Interface

End Namespace
