Imports System.ServiceModel
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Diagnostics
Imports System.Threading

''' <summary>
''' The Hardware Server object.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, AutomaticSessionShutdown:=True, ConcurrencyMode:=ConcurrencyMode.Reentrant, IncludeExceptionDetailInFaults:=True, MaxItemsInObjectGraph:=Integer.MaxValue)>
Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer
    Implements IDisposable

    Private Const IMAGE_PLUS_BASE64 As String = "data:image/bmp;base64,Qk0yAQAAAAAAADYAAAAoAAAACQAAAAkAAAABABgAAAAAAAAAAADEDgAAxA4AAAAAAAAAAAAAvLu6kZGRkZGRkZGRkZGRkZGRkZGRkZGRvLu6/5GRkePj4+Pj4+Pj4+Pj4+Pj4+Pj4+Pj45GRkf+RkZHj4+Pj4+Pj4+NyQinj4+Pj4+Pj4+ORkZH/kZGR7O3t7O3t7O3tckIp7O3t7O3t7O3tkZGR/5GRkfv7+qdjS6djS6djS6djS6djS/v7+pGRkf+RkZH7+/r7+/r7+/pyQin7+/r7+/r7+/qRkZH/kZGR/Pz8/Pz8/Pz8ckIp/Pz8/Pz8/Pz8kZGR/5GRkfz8/Pz8/Pz8/Pz8/Pz8/Pz8/Pz8/JGRkf+8u7qRkZGRkZGRkZGRkZGRkZGRkZGRkZG8u7r/"
    Private Const IMAGE_MINUS_BASE64 As String = "data:image/bmp;base64,Qk0yAQAAAAAAADYAAAAoAAAACQAAAAkAAAABABgAAAAAAAAAAADEDgAAxA4AAAAAAAAAAAAAvLu6kZGRkZGRkZGRkZGRkZGRkZGRkZGRvLu6/5GRkePj4+Pj4+Pj4+Pj4+Pj4+Pj4+Pj45GRkf+RkZHj4+Pj4+Pj4+Pj4+Pj4+Pj4+Pj4+ORkZH/kZGR7O3t7O3t7O3t7O3t7O3t7O3t7O3tkZGR/5GRkezt7adjS6djS6djS6djS6djS+zt7ZGRkf+RkZH7+/r7+/r7+/r7+/r7+/r7+/r7+/qRkZH/kZGR+/v6+/v6+/v6+/v6+/v6+/v6+/v6kZGR/5GRkfv7+vv7+vv7+vv7+vv7+vv7+vv7+pGRkf+8u7qRkZGRkZGRkZGRkZGRkZGRkZGRkZG8u7r/"
    Private Const AdminPassword As String = "ADMIN_PASSWORD_PLACEHOLDER"
    ''' <summary>
    ''' 2.5 minutes is 150 seconds.
    ''' </summary>
    Public Const ClientExpiryTimeoutMins = 2.5F
#Region "Log"
    Private ReadOnly LogEntryExpiry As TimeSpan = TimeSpan.FromDays(2)
    Public Property LogEvents() As List(Of HardwareServerLogEntry)
        Get
            Return mLogEvents
        End Get
        Set(value As List(Of HardwareServerLogEntry))
            mLogEvents = value
        End Set
    End Property
#End Region
#Region "Events and Dependencies"

    ''' <summary>
    ''' An event raised when a client registers.
    ''' </summary>
    Public Event ClientRegistered As ClientRegisteredEventHandler

    ''' <summary>
    ''' An event raised when a client unregisters.
    ''' </summary>
    Public Event ClientUnregistered As ClientUnregisteredEventHandler

    ''' <summary>
    ''' An event raised when a client queries a hardware line.
    ''' </summary>
    Public Event ClientQueryHardware As ClientQueryHardwareEventHandler

    ''' <summary>
    ''' An event raised when a client sets a hardware line.
    ''' </summary>
    Public Event ClientSetHardwareLine As ClientSetHardwareLineEventHandler

    ''' <summary>
    ''' An event raised when a subscription to the server is requested.
    ''' </summary>
    Public Event ClientSubscribe As ClientSubscribeEventHandler

    ''' <summary>
    ''' An event raised when an unsubscription from the server is requested.
    ''' </summary>
    Public Event ClientUnsubscribe As ClientUnsubscribeEventHandler

    ''' <summary>
    ''' An event that's raised when a communication error occurs.
    ''' </summary>
    Public Event ClientCommunicationError As ClientCommunicationErrorEventHandler

    ''' <summary>
    ''' An event raised when a client times out.
    ''' </summary>
    Public Event ClientTimedOut As ClientTimedOutEventHandler

    ''' <summary>
    ''' An event raised then the server faults.
    ''' </summary>
    Public Event Faulted As FaultedEventHandler

    ''' <summary>
    ''' An event raised then the server closes.
    ''' </summary>
    Public Event Closed As ClosedEventHandler



    ''' <summary>
    ''' A watcher on this objects metrics.
    ''' </summary>
    Public WithEvents MetricsWatcher As ObjectWatcher

#End Region
#Region "Private Members"

    Private mStartTime As DateTime
    Private mTCPPort As UShort
    Private mLatency As UShort
    Private mbActive As Boolean
    Private mUpdateTimer As System.Timers.Timer
    Private WithEvents mServiceHost As ServiceHost
    Private mProfileName As String
    Private mConfig As HardwareConfiguration
    Private mClients As List(Of ClientConnectionInfo)
    Private mBadClients As New List(Of ClientConnectionInfo)
    Private mStoppedEvent As ManualResetEvent
    Private mDaqEnabled As Boolean  'True is hardware enabled; False is running in software emulator mode.
    Private mServerInfo As ServerInfo
    Private mBMCMUSBPIODevices As List(Of DeviceBase)
    Private mLogEvents As New List(Of HardwareServerLogEntry)
    Private mPatchBay As New PatchBay
    Private mMutex As Mutex
    Private disposedValue As Boolean
    Private _FirstRunStatsSent As Boolean = False

#End Region
#Region "Construction"

    Public Sub New()
        Dim sTemp As String = ""
        ' The full command line, including the program path as the first item, is handed to
        ' InitDebug.
        Dim arrayString As List(Of String) = Environment.GetCommandLineArgs.ToList
        InitDebug(sTemp, arrayString)
        mClients = New List(Of ClientConnectionInfo)
        mLatency = 50  'milliseconds
    End Sub


#End Region


    ''' <summary>
    ''' Registers the client.
    ''' </summary>
    ''' <param name="iClientHandle">The handle that is used to identify the client. You use this when unregistering</param>
    ''' <returns>OK if pass; otherwise an error code.</returns>
    ''' <remarks>iClientHandle is sent back to you.</remarks>
    Public Function Register(RegistrationKey As String, YourConnectionReference As String, ByRef iClientHandle As UInteger, ByRef sClientIdKey As String) As HardwareReturnCodeEnum Implements IHardwareServer.Register
        Dim Result As HardwareReturnCodeEnum
        ' This return comes before EnterMethod, so no ExitMethod call is paired with it.
        If YourConnectionReference Is Nothing OrElse String.IsNullOrWhiteSpace(YourConnectionReference) Then Return HardwareReturnCodeEnum.InvalidParameter
        EnterMethod()
        ' CompareMethod.Text makes the key check case-insensitive.
        If StrComp(RegistrationKey, "REGISTRATION_KEY_PLACEHOLDER", CompareMethod.Text) <> 0 Then
            ExitMethod(HardwareReturnCodeEnum.InvalidRegistrationKey.ToString)
            Return HardwareReturnCodeEnum.InvalidRegistrationKey
        End If
        ' This limit matches the 256 handles the search below can hand out. The count is taken
        ' before any earlier registration of the same client is dropped.
        If mClients.Count >= Hardware.MaxClients Then
            ExitMethod(HardwareReturnCodeEnum.TooManyClients.ToString)
            Return HardwareReturnCodeEnum.TooManyClients
        End If
        'Find out which client is registering and see if we need to un-register a client.
        Try
            ' 666666 lies outside the 1 to 256 handle range, so it marks "no free handle found" at
            ' the check below.
            Dim NewClientHandle As UInteger = Hardware.InvalidClientHandle
            Dim ClientIsRegistered As Boolean = False
            Dim remoteEndpoint As System.ServiceModel.Channels.RemoteEndpointMessageProperty = CType(OperationContext.Current.IncomingMessageProperties.Item(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name), System.ServiceModel.Channels.RemoteEndpointMessageProperty)
            ' IPAddress.Parse throws if the remote address text is not a valid address. The Catch
            ' below then turns that into CommunicationError.
            Dim clientEndPoint As New Net.IPEndPoint(System.Net.IPAddress.Parse(remoteEndpoint.Address), remoteEndpoint.Port)
            Append("Register request from " & clientEndPoint.Address.ToString, DebugMode.Normal, DebugIndent.None)
            'See if we have the client registered already
            For i As Integer = (mClients.Count - 1) To 0 Step -1
                ' A client counts as the same one when the IP address (not the port) and its
                ' connection reference both match. Its old registration is dropped before a free
                ' handle is searched for.
                If mClients(i).IPEndpoint.Address.ToString = clientEndPoint.Address.ToString AndAlso mClients(i).TheirConnectionReference = YourConnectionReference Then
                    UnRegister(mClients(i).ClientHandle, False)
                End If
            Next
            'Get the next open client handle
            Dim HandleList As IOrderedEnumerable(Of UInteger) = From c In mClients Select c.ClientHandle Order By ClientHandle
            ' Handles run from 1 to 256 and the lowest free one is reused, so handle 0 is never
            ' given out. For example, with handles 1, 2 and 4 in use the new client gets 3.
            For i As Integer = 1 To Hardware.MaxClients
                ClientIsRegistered = False
                If HandleList.Contains(CUInt(i)) Then
                    ClientIsRegistered = True
                End If
                If Not ClientIsRegistered Then
                    NewClientHandle = CUInt(i)
                    Exit For
                End If
            Next
            If NewClientHandle = Hardware.InvalidClientHandle Then
                Result = HardwareReturnCodeEnum.TooManyClients
                ExitMethod("Too many clients")
                Return Result
            End If
            Append("Client handle is " & NewClientHandle, DebugMode.Normal, DebugIndent.None)
            Dim remoteObjectCallback As IHardwareCallback
            Dim ClientInfo As ClientConnectionInfo
            ' This takes the callback channel of the current call, so it only works when Register
            ' is called over a duplex channel.
            remoteObjectCallback = OperationContext.Current.GetCallbackChannel(Of IHardwareCallback)()
            ' sClientIdKey is only read here and stored. It is never assigned, so the caller gets
            ' back the value it sent.
            Append("Registering new client with handle " & NewClientHandle & " and ClientKey of " & sClientIdKey, DebugMode.Normal, DebugIndent.None)
            ClientInfo = New ClientConnectionInfo(NewClientHandle, remoteObjectCallback, sClientIdKey) With {.IPEndpoint = clientEndPoint, .TheirConnectionReference = YourConnectionReference}
            mClients.Add(ClientInfo)
            AddServerLogEntry(ClientInfo, HardwareServerLogEntry.LogEntryTypeEnum.Register, "-1", "-1", HardwareLineStateEnum.Invalid, TimeSpan.Zero)
            ClientInfo.LastCommunicationTime = DateTime.Now
            ' iClientHandle is set only on success. On any failure it keeps the value the caller
            ' passed in.
            iClientHandle = NewClientHandle
            Append("Client is registered with handle " & CStr(NewClientHandle), DebugMode.Normal, DebugIndent.None)
            ' The event is raised after the client is in mClients, so handlers already see it in
            ' the list.
            RaiseEvent ClientRegistered(Me, New HardwareRequestEventArgs(ClientInfo.IPEndpoint, NewClientHandle, ""))
            Result = HardwareReturnCodeEnum.OK
        Catch ex As Exception
            Result = HardwareReturnCodeEnum.CommunicationError
            Append("Error registering client: " & ex.Message, DebugMode.Normal, DebugIndent.None)
        End Try
        ExitMethod()
        Return Result
    End Function

End Class
