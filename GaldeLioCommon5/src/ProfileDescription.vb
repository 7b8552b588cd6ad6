''' <summary>
''' A profile: a named set of settings (SharedSettings.xml) in a folder of its own.
''' </summary>
Public Class ProfileDescription

    ''' <summary>
    ''' Where profiles are found. WorldAppData (also named MyAppData): the machine's profiles, in
    ''' Profiles.ProfilesDirectory. CommandLine: the profile the program's command line names
    ''' with "/Profile=name".
    ''' </summary>
    <Flags>
    Public Enum LocationTypeFlags
        WorldAppData = 1
        MyAppData = WorldAppData
        CommandLine = 2
    End Enum

    Public Property ProfileName As String
    Public Property LocationType As LocationTypeFlags

    ''' <summary>
    ''' The profile as shown to the user.
    ''' </summary>
    Public ReadOnly Property Caption As String
        Get
            Return ProfileName
        End Get
    End Property

End Class
