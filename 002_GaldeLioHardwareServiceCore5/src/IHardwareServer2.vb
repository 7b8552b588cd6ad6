Imports System.ServiceModel

''' <summary>
''' Version 2 of the contract: QueryHardware2 also returns the devices (<see cref="DeviceBase2"/>)
''' that QueryHardware hides from older clients.
''' </summary>
<ServiceContract>
Public Interface IHardwareServer2

    <OperationContract>
    Function QueryHardware2() As HardwareConfiguration

End Interface
