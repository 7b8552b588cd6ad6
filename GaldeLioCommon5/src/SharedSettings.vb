''' <summary>
''' The settings a profile shares between the programs, read from the profile's
''' SharedSettings.xml (see <see cref="Profiles"/>):
''' <code>
''' &lt;SharedSettings&gt;
'''   &lt;FileLocations&gt;
'''     &lt;SqlConnectionSettings&gt;
'''       &lt;ConnectionString&gt;Data Source=127.0.0.1,1433;User ID=sa;Password=...&lt;/ConnectionString&gt;
'''     &lt;/SqlConnectionSettings&gt;
'''     &lt;Media&gt;D:\Myriad\Media&lt;/Media&gt;
'''   &lt;/FileLocations&gt;
''' &lt;/SharedSettings&gt;
''' </code>
''' </summary>
Public Class SharedSettings

    Public Enum LoadSettingsResultEnum
        Success
        SuccessButNeedsSaving
        NotFound
        Failed
    End Enum

    ''' <summary>
    ''' Which load problems are also shown to the user (on the standard error stream); all are
    ''' written to the debug log.
    ''' </summary>
    <Flags>
    Public Enum LoadProfileReportingLevelFlags
        None = 0
        Errors = 1
        All = 65535
    End Enum

    Public Class FileLocationsClass
        Public Property SqlConnectionSettings As New SqlConnectionSettings("")
        ''' <summary>
        ''' The folder holding the media items' audio.
        ''' </summary>
        Public Property Media As String = ""
    End Class

    Public Property ProfileName As String = ""
    Public Property FileLocations As New FileLocationsClass

    ''' <summary>
    ''' Reads the profile's settings file. The file is read on every call, so reload has nothing
    ''' more to do.
    ''' </summary>
    Public Function LoadProfile(profileName As String, reload As Boolean, reporting As LoadProfileReportingLevelFlags) As LoadSettingsResultEnum
        EnterMethod2(CommonShared.DebugMode, profileName)
        Dim file As String = IO.Path.Combine(Profiles.ProfilesDirectory, profileName, Profiles.SettingsFileName)
        If Not IO.File.Exists(file) Then
            ReportError($"loading profile '{profileName}'", New IO.FileNotFoundException($"'{file}' was not found"), reporting = LoadProfileReportingLevelFlags.None)
            ExitMethod2(CommonShared.DebugMode, "not found")
            Return LoadSettingsResultEnum.NotFound
        End If
        Try
            Dim settings As XElement = XElement.Load(file)
            Dim sql As XElement = settings.Element("FileLocations")?.Element("SqlConnectionSettings")
            FileLocations.SqlConnectionSettings = New SqlConnectionSettings(ReadXmlValue(sql, "ConnectionString", ""))
            FileLocations.Media = ReadXmlValue(settings.Element("FileLocations"), "Media", "")
            Me.ProfileName = profileName
        Catch ex As Xml.XmlException
            ReportError($"loading profile '{profileName}'", ex, reporting = LoadProfileReportingLevelFlags.None)
            ExitMethod2(CommonShared.DebugMode, "failed")
            Return LoadSettingsResultEnum.Failed
        End Try
        ExitMethod2(CommonShared.DebugMode, "loaded")
        Return LoadSettingsResultEnum.Success
    End Function

End Class
