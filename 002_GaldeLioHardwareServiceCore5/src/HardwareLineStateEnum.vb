Imports System.Runtime.Serialization

Namespace Global

    ''' <summary>
    ''' The state of a hardware line, shared by the service and the playout (which names it
    ''' Global.HardwareLineStateEnum). Clear is 0 and Set is 1: the devices turn a bit read from the
    ''' board into the state by number. The playout's names for the same states (Off, On, Pulsing,
    ''' UNKNOWN) have the same values; its other states are its own.
    ''' </summary>
    <DataContract>
    Public Enum HardwareLineStateEnum
        ''' <summary>
        ''' Not known: the line has not been read or set since it was created.
        ''' </summary>
        <EnumMember> Invalid = -1
        <EnumMember> Clear = 0
        <EnumMember> [Set] = 1
        ''' <summary>
        ''' On until the line's PulseEnd, then Clear.
        ''' </summary>
        <EnumMember> Pulse = 2
        ''' <summary>
        ''' On and off twice a second, as the service's poll loop flashes it.
        ''' </summary>
        <EnumMember> Flash = 3
        <EnumMember> HasAction = 4
        <EnumMember> IsOn = 5
        <EnumMember> Unconfigured = 6
        <EnumMember> Error_Flash = 7
        Off = Clear
        [On] = [Set]
        Pulsing = Pulse
        UNKNOWN = Invalid
    End Enum

End Namespace
