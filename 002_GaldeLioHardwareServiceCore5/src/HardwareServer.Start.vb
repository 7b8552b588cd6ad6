Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Threading
Imports GaldeLio.Common5.Metrics

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, IDisposable

#Region "Start"

    ''' <summary>
    ''' Starts the service for a profile: reads its configuration (writing a default one from the
    ''' detected hardware when there is none), opens the enabled devices, starts the poll thread
    ''' and opens the WCF host on net.tcp://localhost:&lt;tcpPort&gt;/GaldeLio.HardwareService5,
    ''' which listens on every address of the computer. StopServer stops it.
    ''' </summary>
    ''' <param name="hostBehavior">Added to the host's behaviors when given, for what the hosting
    ''' platform needs.</param>
    ''' <returns>False when the configuration cannot be read or the host cannot be opened.</returns>
    Public Function StartServer(profileName As String, Optional hostBehavior As IServiceBehavior = Nothing) As Boolean
        ___BRDebug.EnterMethod()
        Try
            mProfileName = profileName
            mTCPPort = Hardware.DefaultPort
            mMutex = New Mutex()
            mStoppedEvent = New ManualResetEvent(False)
            mDaqEnabled = DaqTester.IsDaqAvailable

            If Not ReadConfiguration(profileName) Then
                ___BRDebug.ExitMethod("Could not read the configuration")
                Return False
            End If
            MetricsWatcher = New ObjectWatcher(Me)

            InitialiseDAQDevices()
            For Each device In mConfig.Devices.Where(Function(d) d IsNot Nothing AndAlso d.Availability = AvailabilityEnum.Enabled)
                device.ServerInfo = mServerInfo
                If device.Type = HardwareDeviceTypeEnum.VirtualNetwork Then CType(device, VirtualNetworkDevice).Mutex = mMutex
                Try
                    If Not device.Open() Then ___BRDebug.Append("Device " & device.Description & " did not open")
                Catch ex As Exception
                    ___BRDebug.Append("Error opening device " & device.Description & " : " & ex.Message)
                End Try
            Next

            mStartTime = Now
            mbActive = True
            Dim updater As New Thread(AddressOf UpdateThread) With {.IsBackground = True, .Name = "Hardware update"}
            updater.Start()

            Dim address As New Uri(Hardware.ServerAddressPrefix & "localhost:" & mTCPPort & Hardware.ServerAddressSuffix)
            mServiceHost = New ServiceHost(Me, address)
            mServiceHost.AddServiceEndpoint(GetType(IHardwareServer), New NetTcpBinding(SecurityMode.None) With {.MaxReceivedMessageSize = Integer.MaxValue}, "")
            If hostBehavior IsNot Nothing Then mServiceHost.Description.Behaviors.Add(hostBehavior)
            mServiceHost.Open()
            ___BRDebug.Append(Hardware.HardwareServiceName & " listening on " & address.ToString())

            SendMetricsStatistics()
        Catch ex As Exception
            ___BRDebug.ReportError("starting " & Hardware.HardwareServiceName, ex, True)
            ___BRDebug.ExitMethod()
            Return False
        End Try
        ___BRDebug.ExitMethod()
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Unregisters the calling client: the handle must be one the client's own address registered.
    ''' </summary>
    Public Overloads Function UnRegister(ByVal ClientHandle As UInteger) As HardwareReturnCodeEnum Implements IHardwareServer.UnRegister
        Return UnRegister(ClientHandle, True)
    End Function

End Class
