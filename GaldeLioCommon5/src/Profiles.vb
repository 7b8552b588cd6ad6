''' <summary>
''' The profiles of this machine: folders under ProfilesDirectory, each holding the
''' SharedSettings.xml that <see cref="SharedSettings.LoadProfile"/> reads.
''' </summary>
Public NotInheritable Class Profiles

    Public Const SettingsFileName As String = "SharedSettings.xml"

    ''' <summary>
    ''' "%ProgramData%\GaldeLio\Profiles". %ProgramData% is the common application data folder of
    ''' Windows; where it is not set, that folder as the runtime gives it (/usr/share on Mono).
    ''' </summary>
    Public Shared ReadOnly Property ProfilesDirectory As String
        Get
            Dim programData As String = Environment.GetEnvironmentVariable("ProgramData")
            If String.IsNullOrEmpty(programData) Then programData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Return IO.Path.Combine(programData, "GaldeLio", "Profiles")
        End Get
    End Property

    ''' <summary>
    ''' Kept in Profiles.xml beside the profile folders; off when that file is missing.
    ''' </summary>
    Public Shared Property IsMultiProfilesEnabled As Boolean
        Get
            Dim file As String = IO.Path.Combine(ProfilesDirectory, "Profiles.xml")
            If Not IO.File.Exists(file) Then Return False
            Return ReadXmlValue(XElement.Load(file), "IsMultiProfilesEnabled", False)
        End Get
        Set(value As Boolean)
            IO.Directory.CreateDirectory(ProfilesDirectory)
            Call New XElement("Profiles", ToXElement(value, "IsMultiProfilesEnabled")).Save(IO.Path.Combine(ProfilesDirectory, "Profiles.xml"))
        End Set
    End Property

    ''' <summary>
    ''' The profiles found in the locations given: each folder holding a SharedSettings.xml, and
    ''' first the profile the command line names when it is not among them.
    ''' </summary>
    Public Shared Function ReadAllProfiles(locations As ProfileDescription.LocationTypeFlags) As List(Of ProfileDescription)
        Dim result As New List(Of ProfileDescription)
        If locations.HasFlag(ProfileDescription.LocationTypeFlags.WorldAppData) AndAlso IO.Directory.Exists(ProfilesDirectory) Then
            For Each folder As String In IO.Directory.GetDirectories(ProfilesDirectory).OrderBy(Function(f) f)
                If IO.File.Exists(IO.Path.Combine(folder, SettingsFileName)) Then
                    result.Add(New ProfileDescription With {.ProfileName = IO.Path.GetFileName(folder), .LocationType = ProfileDescription.LocationTypeFlags.WorldAppData})
                End If
            Next
        End If
        Dim commandLineProfile As String = GetStringSection2(Environment.CommandLine, "/Profile")
        If locations.HasFlag(ProfileDescription.LocationTypeFlags.CommandLine) AndAlso commandLineProfile > "" AndAlso
           Not result.Any(Function(p) p.ProfileName.Equals(commandLineProfile, StringComparison.OrdinalIgnoreCase)) Then
            result.Insert(0, New ProfileDescription With {.ProfileName = commandLineProfile, .LocationType = ProfileDescription.LocationTypeFlags.CommandLine})
        End If
        Return result
    End Function

End Class
