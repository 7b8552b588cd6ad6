Namespace MultiStation

    ''' <summary>
    ''' The media engine a station opened in multi-station mode plays on: the program's shared
    ''' engine or one of its own. WithStationId and UsesName tell how the station's own folders
    ''' are named: by its id (as the stations of Myriad v4's standard database) or by its name.
    ''' </summary>
    Public Enum MediaEngineModeEnum
        [Shared] = 0
        Dedicated = 1
        WithStationId = 2
        UsesName = 3
    End Enum

    ''' <summary>
    ''' A station opened at start in multi-station mode (PlayoutSettingsCore.MultiStation).
    ''' </summary>
    Public Class MultiStationSettings
        Public Property StationId As Integer
        Public Property MediaEngineMode As MediaEngineModeEnum = MediaEngineModeEnum.Shared
    End Class

End Namespace
