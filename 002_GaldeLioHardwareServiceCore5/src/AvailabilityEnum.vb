''' <summary>
''' Whether a configured device is used. Missing is a physical device that was not found when the
''' configuration was read. The numbers are stored in the configuration file (availability).
''' </summary>
Public Enum AvailabilityEnum
    Disabled = 0
    Enabled = 1
    Missing = 2
End Enum
