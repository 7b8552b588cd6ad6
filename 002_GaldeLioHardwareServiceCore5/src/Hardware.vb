''' <summary>
''' The purpose of the <see cref="Hardware"/> class is to provide a source of global constants 
''' used by the Hardware Service.
''' </summary>
Public NotInheritable Class Hardware

    Friend Const RegistrationKey As String = "{ECECA602-9DAB-46F8-8E46-62B24AF38E18}"
    Public Const ServerAddressPrefix As String = "net.tcp://"
    Public Const ServerAddressSuffix As String = "/GaldeLio.HardwareService5"
    ''' <summary>
    ''' This value times 4 is 65535.
    ''' </summary>
    Friend Const POSFACTOR As Single = 16383.75
    Public Const InvalidClientHandle As UInteger = 666666
    Public Const MaxDevices As Integer = 1000   ' enough room for 100 bmcm units (x10 devices each)
    Public Const MaxBmcmDevices As Integer = 10
    Public Const MaxLines As Integer = 100
    Public Const MaxClients As Integer = 256
    Public Const ConfigFilename As String = "HardwareService5.xml"
    Public Const HardwareServiceName As String = "GaldeLio Hardware Service v5"
    Public Const DefaultPort As Integer = 12542
    Public Const RegistryKey As String = "SOFTWARE\GaldeLio\HardwareService v5"
    Public Const CommandTerminator As String = "|"
    Public Const PacketTerminator As String = ControlChars.Cr
    Public Const DefaultAeqPort As Integer = 2001
    Public Const AeqCommand As String = "AEQ_RUN:"
    Public Const AeqAck As String = "AEQ_ACK:"

    ''' <summary>
    ''' Retrieve the path to a profile. 
    ''' </summary>
    ''' <param name="ProfileName">Includes the filename of the desired profile.</param>
    ''' <returns>The path to that profile.</returns>
    Public Shared ReadOnly Property ProfilePath(ProfileName) As String
        Get

            ___BRDebug.EnterMethod()

            ' ProfileName is appended without checks. Any path separators in it lead into
            ' subfolders of Profiles.
            Dim result As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\GaldeLio\Profiles\" & ProfileName

            ___BRDebug.ExitMethod("Profile path is " & result)

            Return result

        End Get
    End Property

    ''' <summary>
    ''' Clamps a value to the TCP port range 0 to 65535. For example, 70000 gives 65535 and -1
    ''' gives 0. Value itself is never changed.
    ''' </summary>
    Friend Shared Function TCPPortRange(ByRef Value As Integer) As Integer
        If Value < 0 Then
            Return 0
        End If
        If Value > 65535 Then
            Return 65535
        End If
        Return Value
    End Function

    Public Shared Sub InitDebug(customFilePart As String)
        ' The first element is the executable path, followed by the command line arguments.
        Dim args As List(Of String) = Environment.GetCommandLineArgs().ToList()
        ___BRDebug.InitDebug(customFilePart, args)
    End Sub

End Class
