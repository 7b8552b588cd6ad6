''' <summary>
''' A profile: a named set of settings (SharedSettings.xml) in a folder of its own.
''' </summary>
Public Class ProfileDescription

    ''' <summary>
    ''' Where profiles are kept. WorldAppData: the machine's profiles, in Profiles.ProfilesDirectory.
    ''' </summary>
    <Flags>
    Public Enum LocationTypeFlags
        WorldAppData = 1
    End Enum

    Public Property ProfileName As String
    Public Property LocationType As LocationTypeFlags

End Class
