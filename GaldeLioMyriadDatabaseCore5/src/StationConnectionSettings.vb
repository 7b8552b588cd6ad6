' Kept in GaldeLio.MyriadPlayoutCore5, the namespace its users import, though it lives here so
' that the database can read and write it.
Namespace Global.GaldeLio.MyriadPlayoutCore5

    ''' <summary>
    ''' Where a station's link (MyriadNetConnectionBase.Settings) connects: the address, port and
    ''' enabled state stored for the station, and what the command line forces over them
    ''' (/OCPAddress, /OCPPort, /NoOcp, /MyriadNetworkAddress, /MyriadNetworkPort, /NoMyriadNetwork).
    ''' </summary>
    Public Class StationConnectionSettings

        Public Property ComputerAddress As String = ""
        Public Property ComputerPort As Integer
        Public Property Enabled As Boolean

        Public Property ForceComputerAddress As String = ""
        ''' <summary>
        ''' Any port but 0 is used instead of ComputerPort.
        ''' </summary>
        Public Property ForceComputerPort As Integer
        Public Property ForceDisabled As Boolean

        Public ReadOnly Property EffectiveComputerAddress As String
            Get
                Return If(ForceComputerAddress > "", ForceComputerAddress, ComputerAddress)
            End Get
        End Property

        Public ReadOnly Property EffectiveComputerPort As Integer
            Get
                Return If(ForceComputerPort <> 0, ForceComputerPort, ComputerPort)
            End Get
        End Property

        Public ReadOnly Property EffectiveEnabled As Boolean
            Get
                Return Enabled AndAlso Not ForceDisabled
            End Get
        End Property

    End Class

End Namespace
