Partial Public Class PlayoutSettingsCore

    ''' <summary>
    ''' The playout's ports: the command processor's TCP and UDP ports and serial port, the
    ''' playout services (net.tcp and HTTP, at "{host}:{port}{ServiceBasePath}") and the X-keys
    ''' keypads. A port of 0 is not set.
    ''' </summary>
    Public Class ConnectionSettings

        ''' <summary>
        ''' Defaults are False and 0 until LoadFromXml reads the saved values; each Enabled flag
        ''' goes with the port or name that follows it.
        ''' </summary>
        Public Property CmdProcessorTcpListenerEnabled As Boolean
        Public Property CmdProcessorTcpListenerPort As Integer
        Public Property CmdProcessorUdpListenerEnabled As Boolean
        Public Property CmdProcessorUdpListenerPort As Integer
        Public Property CmdProcessorSerialPortEnabled As Boolean
        ''' <summary>
        ''' The serial port's name, such as "COM1".
        ''' </summary>
        Public Property CmdProcessorSerialPort As String = ""

        ''' <summary>
        ''' The net.tcp service's port has no default (0), unlike the HTTP port below.
        ''' </summary>
        Public Property ServiceHostNetTcpEnabled As Boolean
        Public Property ServiceHostNetTcpPort As Integer
        Public Property ServiceHostHttpEnabled As Boolean
        ''' <summary>
        ''' 9700 stays the HTTP port whenever the saved settings give no other, and
        ''' HttpServiceHelpUrl is built from it.
        ''' </summary>
        Public Property ServiceHostHttpPort As Integer = 9700
        ''' <summary>
        ''' Keep the leading "/": HttpServiceHelpUrl puts this path straight after the port, with no
        ''' separator between them.
        ''' </summary>
        Public Property ServiceBasePath As String = "/MyriadPlayoutServiceHttpControl"
        ''' <summary>
        ''' The help page of the HTTP playout service on this computer, at this port and path (as
        ''' the playout's service host listens): it lists the service's calls.
        ''' </summary>
        Public ReadOnly Property HttpServiceHelpUrl As String
            Get
                Return $"http://localhost:{ServiceHostHttpPort}{ServiceBasePath}/help"
            End Get
        End Property
        ''' <summary>
        ''' How long the services wait to send a message or to close.
        ''' </summary>
        Public Property ServerMessageTimeout As TimeSpan = TimeSpan.FromSeconds(10)
        ''' <summary>
        ''' A subscriber not heard from for this long is dropped.
        ''' </summary>
        Public Property SubscriberTimeout As TimeSpan = TimeSpan.FromMinutes(2.5)
        ''' <summary>
        ''' The services' history log gets the entries of this level and below.
        ''' </summary>
        Public Property ServiceLoggingLevel As MyriadMediaEngineCore5.MediaEngCoreShared.LoggingLevelEnum = MyriadMediaEngineCore5.MediaEngCoreShared.LoggingLevelEnum.Normal

        ''' <summary>
        ''' Defaults: X-keys support off, Standard safety mode and XKeysShowEmptyFavourites False,
        ''' unless the saved settings give other values.
        ''' </summary>
        Public Property XKeysSupportEnabled As Boolean
        Public Property XKeysButtonSafetyMode As ButtonsSafetyModeEnum = ButtonsSafetyModeEnum.Standard
        Public Property XKeysShowEmptyFavourites As Boolean

        ''' <summary>
        ''' Reads each setting from the element of the same name, first letter lowered, under
        ''' connections, handing ReadSettingFromXml the property's present value along with the
        ''' path; the names must match the ones StoreIntoXml writes.
        ''' </summary>
        Friend Sub LoadFromXml(xDoc As XDocument)
            CmdProcessorTcpListenerEnabled = XmlFn.ReadSettingFromXml(xDoc, "./connections/cmdProcessorTcpListenerEnabled", CmdProcessorTcpListenerEnabled)
            CmdProcessorTcpListenerPort = XmlFn.ReadSettingFromXml(xDoc, "./connections/cmdProcessorTcpListenerPort", CmdProcessorTcpListenerPort)
            CmdProcessorUdpListenerEnabled = XmlFn.ReadSettingFromXml(xDoc, "./connections/cmdProcessorUdpListenerEnabled", CmdProcessorUdpListenerEnabled)
            CmdProcessorUdpListenerPort = XmlFn.ReadSettingFromXml(xDoc, "./connections/cmdProcessorUdpListenerPort", CmdProcessorUdpListenerPort)
            CmdProcessorSerialPortEnabled = XmlFn.ReadSettingFromXml(xDoc, "./connections/cmdProcessorSerialPortEnabled", CmdProcessorSerialPortEnabled)
            CmdProcessorSerialPort = XmlFn.ReadSettingFromXml(xDoc, "./connections/cmdProcessorSerialPort", CmdProcessorSerialPort)
            ServiceHostNetTcpEnabled = XmlFn.ReadSettingFromXml(xDoc, "./connections/serviceHostNetTcpEnabled", ServiceHostNetTcpEnabled)
            ServiceHostNetTcpPort = XmlFn.ReadSettingFromXml(xDoc, "./connections/serviceHostNetTcpPort", ServiceHostNetTcpPort)
            ServiceHostHttpEnabled = XmlFn.ReadSettingFromXml(xDoc, "./connections/serviceHostHttpEnabled", ServiceHostHttpEnabled)
            ServiceHostHttpPort = XmlFn.ReadSettingFromXml(xDoc, "./connections/serviceHostHttpPort", ServiceHostHttpPort)
            ServiceBasePath = XmlFn.ReadSettingFromXml(xDoc, "./connections/serviceBasePath", ServiceBasePath)
            ' TimeSpan settings go through the same call as the plain ones; when nothing has been
            ' loaded yet, the values passed in are the defaults, 10 seconds and 2.5 minutes.
            ServerMessageTimeout = XmlFn.ReadSettingFromXml(xDoc, "./connections/serverMessageTimeout", ServerMessageTimeout)
            SubscriberTimeout = XmlFn.ReadSettingFromXml(xDoc, "./connections/subscriberTimeout", SubscriberTimeout)
            ServiceLoggingLevel = XmlFn.ReadSettingFromXml(xDoc, "./connections/serviceLoggingLevel", ServiceLoggingLevel)
            XKeysSupportEnabled = XmlFn.ReadSettingFromXml(xDoc, "./connections/xKeysSupportEnabled", XKeysSupportEnabled)
            ' Enum settings, this one and ServiceLoggingLevel above, are read the same way, with
            ' their current value passed in.
            XKeysButtonSafetyMode = XmlFn.ReadSettingFromXml(xDoc, "./connections/xKeysButtonSafetyMode", XKeysButtonSafetyMode)
            XKeysShowEmptyFavourites = XmlFn.ReadSettingFromXml(xDoc, "./connections/xKeysShowEmptyFavourites", XKeysShowEmptyFavourites)
        End Sub

        ''' <summary>
        ''' Builds the connections element with one child per setting, in the order LoadFromXml
        ''' reads them; HttpServiceHelpUrl is left out. A setting added to this class must be added
        ''' here and in LoadFromXml under the same element name, or it will not come back after a
        ''' save and reload.
        ''' </summary>
        Friend Function StoreIntoXml() As XElement
            ' Each XmlFn.ToXElement call pairs a value with its element name; these names are the
            ' last step of the paths LoadFromXml reads.
            Return New XElement("connections",
                                XmlFn.ToXElement(CmdProcessorTcpListenerEnabled, "cmdProcessorTcpListenerEnabled"),
                                XmlFn.ToXElement(CmdProcessorTcpListenerPort, "cmdProcessorTcpListenerPort"),
                                XmlFn.ToXElement(CmdProcessorUdpListenerEnabled, "cmdProcessorUdpListenerEnabled"),
                                XmlFn.ToXElement(CmdProcessorUdpListenerPort, "cmdProcessorUdpListenerPort"),
                                XmlFn.ToXElement(CmdProcessorSerialPortEnabled, "cmdProcessorSerialPortEnabled"),
                                XmlFn.ToXElement(CmdProcessorSerialPort, "cmdProcessorSerialPort"),
                                XmlFn.ToXElement(ServiceHostNetTcpEnabled, "serviceHostNetTcpEnabled"),
                                XmlFn.ToXElement(ServiceHostNetTcpPort, "serviceHostNetTcpPort"),
                                XmlFn.ToXElement(ServiceHostHttpEnabled, "serviceHostHttpEnabled"),
                                XmlFn.ToXElement(ServiceHostHttpPort, "serviceHostHttpPort"),
                                XmlFn.ToXElement(ServiceBasePath, "serviceBasePath"),
                                XmlFn.ToXElement(ServerMessageTimeout, "serverMessageTimeout"),
                                XmlFn.ToXElement(SubscriberTimeout, "subscriberTimeout"),
                                XmlFn.ToXElement(ServiceLoggingLevel, "serviceLoggingLevel"),
                                XmlFn.ToXElement(XKeysSupportEnabled, "xKeysSupportEnabled"),
                                XmlFn.ToXElement(XKeysButtonSafetyMode, "xKeysButtonSafetyMode"),
                                XmlFn.ToXElement(XKeysShowEmptyFavourites, "xKeysShowEmptyFavourites"))
        End Function

    End Class

End Class
