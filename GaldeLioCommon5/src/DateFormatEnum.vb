''' <summary>
''' The fixed date layouts of ModGeneral.ToFixedFormat.
''' </summary>
Public Enum DateFormatEnum
    ''' <summary>
    ''' 2024-03-01 14:05:09.123
    ''' </summary>
    dfYYYYMMDDHHMMSSFFF
End Enum
