Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo

Namespace RemoteMyriadPlayoutService

    ''' <summary>
    ''' The log operations both playout services offer.
    ''' </summary>
    <ServiceContract>
    Public Interface IPlayoutSvcNovel

        ''' <summary>
        ''' The log items shown between the two sequence bases.
        ''' </summary>
        <OperationContract>
        <WebGet>
        Function LogReadDisplayItems(startSequenceBase As Integer, endSequenceBase As Integer) As LogItems

        ''' <summary>
        ''' As LogReadDisplayItems for whole hours; with populateMissingSequences, the sequences
        ''' with no item are filled in.
        ''' </summary>
        <OperationContract>
        <WebGet>
        Function LogReadDisplayItemsForHours(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean) As LogItems

        ''' <summary>
        ''' Sets how the log item leads into the next one.
        ''' </summary>
        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function LogSetItemChainType(logReference As Integer, chainType As LogItemChainTypeEnum) As Boolean

        ''' <summary>
        ''' The smart info of the item playing now.
        ''' </summary>
        <OperationContract>
        <WebGet>
        Function SmartInfoGetCurrentItemInfo() As SmartInfoItem

    End Interface

End Namespace
