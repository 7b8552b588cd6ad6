Imports System.ServiceModel

''' <summary>
''' Extension 3 of the contract: subscribing returns the line's current state.
''' </summary>
<ServiceContract>
Public Interface IHardwareServerExt3

    <OperationContract>
    Function SubscribeWithStateReturn(ClientHandle As UInteger, ServiceDeviceNumber As Integer, LineNumber As Integer, ByRef currentLineState As Boolean) As HardwareReturnCodeEnum

End Interface
