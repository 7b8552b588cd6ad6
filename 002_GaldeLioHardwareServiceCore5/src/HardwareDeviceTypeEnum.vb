''' <summary>
''' The kind of a device. The numbers are stored in the configuration file (deviceType).
''' </summary>
Public Enum HardwareDeviceTypeEnum
    Invalid = 0
    ''' <summary>
    ''' A device stored with this type is not loaded.
    ''' </summary>
    Disabled = 1
    AdvantechDAQNavi = 2
    Joystick = 3
    RS232 = 4
    KMTronic = 5
    BmcmUsbPio = 6
    BrSwitcher = 7
    VirtualNetwork = 8
    AeqSendGpi = 9
    AeqReceiveGpo = 10
End Enum
