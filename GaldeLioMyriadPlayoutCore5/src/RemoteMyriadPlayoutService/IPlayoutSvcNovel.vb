Imports GaldeLio.MyriadDatabaseCore5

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

    End Interface

End Namespace
