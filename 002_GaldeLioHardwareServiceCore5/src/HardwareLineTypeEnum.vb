''' <summary>
''' Which way a line works. InputOutput is both bits, so a line fits a required type when
''' (LineType And required) = required.
''' </summary>
<Flags>
Public Enum HardwareLineTypeEnum
    Input = 1
    Output = 2
    InputOutput = 3
End Enum
