''' <summary>
''' The result of a service call. OK is not 0: the checks that end a call with Exit Function or
''' Return 0 give InternalError.
''' </summary>
Public Enum HardwareReturnCodeEnum
    InternalError = 0
    OK = 1
    CommunicationError = 2
    InvalidRegistrationKey = 3
    InvalidParameter = 4
    TooManyClients = 5
    NotRegistered = 6
    PermissionDenied = 7
    DeviceNotAvailable = 8
    LineNotAvailable = 9
    NotAnOutputLine = 10
    AlreadySubscribed = 11
    NotSubscribed = 12
    HeartbeatLineNotRegistered = 13
    FilePatchBayConfigurationError = 14
End Enum
