' Stand-in for the Windows MMDevice API: the MMDeviceEnumerator coclass and its audio endpoints.
' It holds a stereo and an eight-channel render endpoint and a stereo capture endpoint, all at
' 48 kHz; their audio clients play into WAV files (AudioClient.vb). RemoveDevice takes an endpoint
' away as unplugging it would, and tells the registered notification clients.
Imports System.Runtime.InteropServices
Imports GaldeLio.Smx5.COM
Imports GaldeLio.Smx5.MediaFoundation

Namespace CoreAudio

    Friend Class MMDeviceEnumerator
        Implements IMMDeviceEnumerator

        Friend Const E_NOTFOUND As Integer = &H80070490

        ''' <summary>
        ''' The folder the render clients write their WAV files to.
        ''' </summary>
        Public Shared Property OutputFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "GaldeLioSmx5")

        Public ReadOnly Property Endpoints As New List(Of AudioEndpoint) From {
            New AudioEndpoint("{0.0.0.00000000}.{stand-in-stereo}", "Stand-in Stereo", DataFlow.Render, 2, 48000),
            New AudioEndpoint("{0.0.0.00000000}.{stand-in-8-channel}", "Stand-in 8 Channel", DataFlow.Render, 8, 48000),
            New AudioEndpoint("{0.0.1.00000000}.{stand-in-line-in}", "Stand-in Line In", DataFlow.Capture, 2, 48000)}

        Private ReadOnly _NotificationClients As New List(Of IMMNotificationClient)

        Public Sub EnumAudioEndpoints(dataFlow As DataFlow, stateMask As DeviceState, ByRef devices As IMMDeviceCollection) Implements IMMDeviceEnumerator.EnumAudioEndpoints
            SyncLock Endpoints
                devices = New EndpointCollection(Endpoints.Where(Function(e) e.Flow = dataFlow AndAlso (e.State And stateMask) <> 0).ToList())
            End SyncLock
        End Sub

        ''' <summary>
        ''' The first active endpoint of the flow is the default for every role.
        ''' </summary>
        Public Sub GetDefaultAudioEndpoint(dataFlow As DataFlow, role As Role, ByRef endpoint As IMMDevice) Implements IMMDeviceEnumerator.GetDefaultAudioEndpoint
            SyncLock Endpoints
                endpoint = Endpoints.FirstOrDefault(Function(e) e.Flow = dataFlow AndAlso e.State = DeviceState.DEVICE_STATE_ACTIVE)
            End SyncLock
            If endpoint Is Nothing Then Throw New COMException("No endpoint found.", E_NOTFOUND)
        End Sub

        Public Sub GetDevice(id As String, ByRef device As IMMDevice) Implements IMMDeviceEnumerator.GetDevice
            SyncLock Endpoints
                device = Endpoints.FirstOrDefault(Function(e) e.Id = id)
            End SyncLock
            If device Is Nothing Then Throw New COMException($"No endpoint has the id '{id}'.", E_NOTFOUND)
        End Sub

        Public Function RegisterEndpointNotificationCallback(client As IMMNotificationClient) As Integer Implements IMMDeviceEnumerator.RegisterEndpointNotificationCallback
            SyncLock _NotificationClients
                _NotificationClients.Add(client)
            End SyncLock
            Return 0
        End Function

        Public Function UnregisterEndpointNotificationCallback(client As IMMNotificationClient) As Integer Implements IMMDeviceEnumerator.UnregisterEndpointNotificationCallback
            SyncLock _NotificationClients
                Return If(_NotificationClients.Remove(client), 0, E_NOTFOUND)
            End SyncLock
        End Function

        ''' <summary>
        ''' Takes the endpoint away: it leaves the list, its state becomes not present, and every
        ''' registered notification client is told.
        ''' </summary>
        Public Sub RemoveDevice(id As String)
            Dim endpoint As AudioEndpoint
            SyncLock Endpoints
                endpoint = Endpoints.Single(Function(e) e.Id = id)
                Endpoints.Remove(endpoint)
            End SyncLock
            endpoint.State = DeviceState.DEVICE_STATE_NOTPRESENT
            Dim clients As IMMNotificationClient()
            SyncLock _NotificationClients
                clients = _NotificationClients.ToArray()
            End SyncLock
            For Each client As IMMNotificationClient In clients
                client.OnDeviceRemoved(id)
            Next
        End Sub

    End Class

    Friend Class EndpointCollection
        Implements IMMDeviceCollection

        Private ReadOnly _Endpoints As List(Of AudioEndpoint)

        Public Sub New(endpoints As List(Of AudioEndpoint))
            _Endpoints = endpoints
        End Sub

        Public Sub GetCount(ByRef count As Integer) Implements IMMDeviceCollection.GetCount
            count = _Endpoints.Count
        End Sub

        Public Sub Item(index As Integer, ByRef device As IMMDevice) Implements IMMDeviceCollection.Item
            If index < 0 OrElse index >= _Endpoints.Count Then Throw New COMException("No endpoint at this index.", MMDeviceEnumerator.E_NOTFOUND)
            device = _Endpoints(index)
        End Sub

    End Class

    ''' <summary>
    ''' One endpoint, which is also its own read-only property store.
    ''' </summary>
    Friend Class AudioEndpoint
        Implements IMMDevice, IPropertyStore

        Private Const VT_LPWSTR As Short = 31
        Private Const E_NOINTERFACE As Integer = &H80004002
        Private Const STG_E_ACCESSDENIED As Integer = &H80030005

        Public ReadOnly Property Id As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property Flow As DataFlow
        Public ReadOnly Property Channels As Integer
        Public ReadOnly Property SampleRate As Integer
        Public Property State As DeviceState = DeviceState.DEVICE_STATE_ACTIVE
        ''' <summary>
        ''' The audio client last initialised on the endpoint.
        ''' </summary>
        Public Property LastClient As AudioClient

        Public Sub New(id As String, name As String, flow As DataFlow, channels As Integer, sampleRate As Integer)
            Me.Id = id
            Me.Name = name
            Me.Flow = flow
            Me.Channels = channels
            Me.SampleRate = sampleRate
        End Sub

        Public Sub Activate(ByRef iid As Guid, clsCtx As CLS_CTX, activationParams As IntPtr, ByRef [interface] As Object) Implements IMMDevice.Activate
            If iid <> Guids.IID_IAudioClient Then Throw New COMException("Only IAudioClient is stood in.", E_NOINTERFACE)
            [interface] = New AudioClient(Me)
        End Sub

        Public Sub OpenPropertyStore(stgmAccess As StorageAccessMode, ByRef properties As IPropertyStore) Implements IMMDevice.OpenPropertyStore
            properties = Me
        End Sub

        Public Sub GetId(ByRef id As IntPtr) Implements IMMDevice.GetId
            id = Marshal.StringToCoTaskMemUni(Me.Id)
        End Sub

        Public Sub VtblGap1_2() Implements IPropertyStore._VtblGap1_2 : End Sub

        ''' <summary>
        ''' Only the friendly name is held; any other key gives an empty value.
        ''' </summary>
        Public Sub GetValue(ByRef key As PropertyKey, ByRef value As PropVariant) Implements IPropertyStore.GetValue
            value = New PropVariant
            If key.fmtid = PropertyKeys.PKEY_Device_FriendlyName AndAlso key.pid = 14 Then
                value.vt = VT_LPWSTR
                value.pointerValue = Marshal.StringToCoTaskMemUni(Name)
            End If
        End Sub

        Public Sub SetValue(ByRef key As PropertyKey, ByRef value As PropVariant) Implements IPropertyStore.SetValue
            Throw New COMException("The endpoint properties are read-only.", STG_E_ACCESSDENIED)
        End Sub

    End Class

End Namespace
