Imports System.ServiceModel

''' <summary>
''' The service contract of the Hardware Service, served at
''' net.tcp://&lt;host&gt;:&lt;tcpPort&gt;/GaldeLio.HardwareService5. It takes in the later
''' contracts, so one endpoint serves them all. Every client registers first; the service calls it
''' back through <see cref="IHardwareCallback"/>.
''' </summary>
<ServiceContract(CallbackContract:=GetType(IHardwareCallback), SessionMode:=SessionMode.Required)>
Public Interface IHardwareServer
    Inherits IHardwareServer2, IHardwareServerExt3, IHardwareServerIPC

    ''' <summary>
    ''' The handle and id key come back through the ByRef parameters. Later per-client calls take
    ''' the handle, and the key is the clientIdKey that IHardwareCallback.HardwareEvents passes
    ''' back.
    ''' </summary>
    <OperationContract>
    Function Register(RegistrationKey As String, YourConnectionReference As String, ByRef iClientHandle As UInteger, ByRef sClientIdKey As String) As HardwareReturnCodeEnum

    <OperationContract>
    Function UnRegister(ClientHandle As UInteger) As HardwareReturnCodeEnum

    <OperationContract>
    Function Ping(ClientHandle As UInteger) As HardwareReturnCodeEnum

    ''' <summary>
    ''' Devices derived from DeviceBase2, such as SendAEQVirtualGPI, are left out here and appear
    ''' only in QueryHardware2, so older clients never see device types they do not know.
    ''' </summary>
    <OperationContract>
    Function QueryHardware() As HardwareConfiguration

    ''' <summary>
    ''' newState and Duration travel together; Line and HardwareServerLogEntry both keep a
    ''' PulseDuration alongside a line state.
    ''' </summary>
    <OperationContract>
    Function SetHardwareLine(ClientHandle As UInteger, ServiceDeviceNumber As Integer, LineNumber As Integer, newState As HardwareLineStateEnum, Duration As TimeSpan) As HardwareReturnCodeEnum

    ''' <summary>
    ''' The current state is not returned here; IHardwareServerExt3.SubscribeWithStateReturn returns
    ''' it in the same call.
    ''' </summary>
    <OperationContract>
    Function Subscribe(ClientHandle As UInteger, ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum

    <OperationContract>
    Function Unsubscribe(ClientHandle As UInteger, ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum

    ''' <summary>
    ''' Takes no ClientHandle. HardwareServerLogEntry documents that changes made by the
    ''' configuration tools carry no client.
    ''' </summary>
    <OperationContract>
    Function SetHardwareConfig(newConfig As HardwareConfiguration) As HardwareReturnCodeEnum

    <OperationContract>
    Function GetAvailableDaqDevices() As List(Of DeviceBase)

    <OperationContract>
    Function GetAvailableJoystickDevices() As List(Of DeviceBase)

    <OperationContract>
    Function GetAvailableSerialDevices() As List(Of DeviceBase)

    <OperationContract>
    Function GetAvailableKMTronicDevices() As List(Of DeviceBase)

    <OperationContract>
    Function GetAvailableBmcUsbDevices() As List(Of DeviceBase)

    <OperationContract>
    Function GetAvailableBrSwitcherDevices() As List(Of DeviceBase)

    <OperationContract>
    Function GetAvailableHardware() As HardwareConfiguration

    <OperationContract>
    Function GetAllHardware() As HardwareConfiguration

    <OperationContract>
    Function RegisterHeartbeatLine(ClientHandle As UInteger, DeviceIndex As Integer, LineIndex As Integer) As HardwareReturnCodeEnum

    <OperationContract>
    Function UnregisterHeartbeatLine(ClientHandle As UInteger, DeviceIndex As Integer, LineIndex As Integer) As HardwareReturnCodeEnum

    ''' <summary>
    ''' A line that has never been read or set reports Invalid, the state every new Line starts
    ''' with.
    ''' </summary>
    <OperationContract>
    Function GetLineState(ClientHandle As UInteger, ServiceDeviceIndex As Integer, LineIndex As Integer) As HardwareLineStateEnum

    <OperationContract>
    Function GetAllLineStates(Password As String) As List(Of CurrentLineState)

    <OperationContract>
    Function SubscribeToMonitoring(ClientHandle As Integer) As HardwareReturnCodeEnum

    <OperationContract>
    Function UnsubscribeFromMonitoring(ClientHandle As Integer) As HardwareReturnCodeEnum

    <OperationContract>
    Function GetVersion() As Version

End Interface
