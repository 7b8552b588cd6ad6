Imports System.ServiceModel

''' <summary>
''' The calls of the configuration tools on the service's own computer.
''' </summary>
<ServiceContract>
Public Interface IHardwareServerIPC

    <OperationContract>
    Function GetPatchBayConfiguration(ByRef config As PatchBay) As HardwareReturnCodeEnum

End Interface
