''' <summary>
''' The settings a profile shares between the programs, read from the profile's
''' SharedSettings.xml (see <see cref="Profiles"/>):
''' <code>
''' &lt;SharedSettings&gt;
'''   &lt;LocationId&gt;1&lt;/LocationId&gt;
'''   &lt;FileLocations&gt;
'''     &lt;SqlConnectionSettings&gt;
'''       &lt;ConnectionString&gt;Data Source=127.0.0.1,1433;User ID=sa;Password=...&lt;/ConnectionString&gt;
'''     &lt;/SqlConnectionSettings&gt;
'''     &lt;Data&gt;D:\Myriad\Data&lt;/Data&gt;
'''     &lt;Media&gt;D:\Myriad\Media&lt;/Media&gt;
'''     &lt;AdditionalMediaLocations&gt;&lt;Path&gt;E:\Media&lt;/Path&gt;&lt;/AdditionalMediaLocations&gt;
'''   &lt;/FileLocations&gt;
''' &lt;/SharedSettings&gt;
''' </code>
''' </summary>
Public Class SharedSettings

    ''' <summary>
    ''' Ordered: a result at or below ErrorFixed means the settings are not ready for use.
    ''' Loaded and Upgraded are other names for Success and SuccessButNeedsSaving.
    ''' </summary>
    Public Enum LoadSettingsResultEnum
        NotFound = -3
        Failed = -2
        ''' <summary>
        ''' A missing value was filled in, for the user to review.
        ''' </summary>
        ErrorFixed = -1
        Success = 0
        SuccessButNeedsSaving = 1
        Loaded = Success
        Upgraded = SuccessButNeedsSaving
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

    ''' <summary>
    ''' One more folder that holds media.
    ''' </summary>
    Public Class MediaLocation
        Public Property Path As String = ""
    End Class

    Public Class FileLocationsClass
        Public Property SqlConnectionSettings As New SqlConnectionSettings("")
        ''' <summary>
        ''' The folder of the profile's data; Users, Reports and Scripts are folders in it.
        ''' </summary>
        Public Property Data As String = ""
        ''' <summary>
        ''' The folder holding the media items' audio.
        ''' </summary>
        Public Property Media As String = ""
        Public Property AdditionalMediaLocations As New List(Of MediaLocation)

        Public ReadOnly Property Users As String
            Get
                Return IO.Path.Combine(Data, "Users")
            End Get
        End Property

        Public ReadOnly Property Reports As String
            Get
                Return IO.Path.Combine(Data, "Reports")
            End Get
        End Property

        Public ReadOnly Property Scripts As String
            Get
                Return IO.Path.Combine(Data, "Scripts")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Raised with True before the SQL Server connection is tested and with False after.
    ''' </summary>
    Public Event TestingSqlServerConnection(sender As SharedSettings, isTesting As Boolean)

    Public Property ProfileName As String = ""
    Public Property FileLocations As New FileLocationsClass
    ''' <summary>
    ''' The site this computer plays out at, recorded in the play logs.
    ''' </summary>
    Public Property LocationId As Integer

    ''' <summary>
    ''' The folder of the files the profile keeps on this computer only.
    ''' </summary>
    Public ReadOnly Property MyriadLocalFileDirectory As String
        Get
            Return GetLocalFilesDirectory(ProfileName)
        End Get
    End Property

    Private ReadOnly Property SettingsFile As String
        Get
            Return IO.Path.Combine(Profiles.ProfilesDirectory, ProfileName, Profiles.SettingsFileName)
        End Get
    End Property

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
            Dim locations As XElement = settings.Element("FileLocations")
            FileLocations.SqlConnectionSettings = New SqlConnectionSettings(ReadXmlValue(locations?.Element("SqlConnectionSettings"), "ConnectionString", ""))
            FileLocations.Data = ReadXmlValue(locations, "Data", "")
            FileLocations.Media = ReadXmlValue(locations, "Media", "")
            FileLocations.AdditionalMediaLocations = If(locations?.Element("AdditionalMediaLocations")?.Elements("Path"), Enumerable.Empty(Of XElement)).
                Select(Function(x) New MediaLocation With {.Path = x.Value}).ToList()
            LocationId = ReadXmlValue(settings, "LocationId", 0)
            Me.ProfileName = profileName
        Catch ex As Xml.XmlException
            ReportError($"loading profile '{profileName}'", ex, reporting = LoadProfileReportingLevelFlags.None)
            ExitMethod2(CommonShared.DebugMode, "failed")
            Return LoadSettingsResultEnum.Failed
        End Try
        ExitMethod2(CommonShared.DebugMode, "loaded")
        Return LoadSettingsResultEnum.Success
    End Function

    ''' <summary>
    ''' Writes the settings to the profile's settings file. False (and reported) when it can't.
    ''' </summary>
    Public Function SaveProfile() As Boolean
        EnterMethod2(CommonShared.DebugMode, ProfileName)
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(SettingsFile))
            With FileLocations
                Call New XElement("SharedSettings",
                                  ToXElement(LocationId, "LocationId"),
                                  New XElement("FileLocations",
                                               New XElement("SqlConnectionSettings", ToXElement(.SqlConnectionSettings.ConnectionString, "ConnectionString")),
                                               ToXElement(.Data, "Data"),
                                               ToXElement(.Media, "Media"),
                                               New XElement("AdditionalMediaLocations", .AdditionalMediaLocations.Select(Function(l) ToXElement(l.Path, "Path"))))).Save(SettingsFile)
            End With
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ReportError($"saving profile '{ProfileName}'", ex, False)
            ExitMethod2(CommonShared.DebugMode, "failed")
            Return False
        End Try
        ExitMethod2(CommonShared.DebugMode, "saved")
        Return True
    End Function

    ''' <summary>
    ''' Checks the settings can be used: Failed when the SQL Server can't be reached (raising
    ''' TestingSqlServerConnection around the test); ErrorFixed when the media folder was not
    ''' given and is now the Media folder in the data folder; otherwise Success.
    ''' </summary>
    Public Function ValidateSettings(reporting As LoadProfileReportingLevelFlags) As LoadSettingsResultEnum
        RaiseEvent TestingSqlServerConnection(Me, True)
        Dim connected As Boolean = FileLocations.SqlConnectionSettings.TestServerConnection(10, reporting = LoadProfileReportingLevelFlags.None)
        RaiseEvent TestingSqlServerConnection(Me, False)
        If Not connected Then Return LoadSettingsResultEnum.Failed
        If FileLocations.Media = "" AndAlso FileLocations.Data > "" Then
            FileLocations.Media = IO.Path.Combine(FileLocations.Data, "Media")
            ReportError($"checking profile '{ProfileName}'", $"no media folder was given, '{FileLocations.Media}' is used", reporting <> LoadProfileReportingLevelFlags.All)
            Return LoadSettingsResultEnum.ErrorFixed
        End If
        Return LoadSettingsResultEnum.Success
    End Function

    ''' <summary>
    ''' The data and media folders that Myriad v4 kept for the profile in the registry, or
    ''' Nothing when it kept none.
    ''' </summary>
    Public Function GetLegacyMyriadDataLocation(profileName As String) As Tuple(Of String, String)
        Dim key As String = $"SOFTWARE\PrinoVik\Myriad v3\Profiles\{profileName}\FileLocations"
        Dim data As String = BRRegistry.ReadString(BRRegistry.HiveConstants.HKLM, key, "Data", "")
        Dim media As String = BRRegistry.ReadString(BRRegistry.HiveConstants.HKLM, key, "Media", "")
        Return If(data = "" AndAlso media = "", Nothing, Tuple.Create(data, media))
    End Function

    ''' <summary>
    ''' Adds the settings' figures to the usage metrics.
    ''' </summary>
    Public Sub FillMetricsStatistics(properties As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
        properties("SharedSettings.ProfileName") = ProfileName
        metrics("SharedSettings.LocationId") = LocationId
        metrics("SharedSettings.AdditionalMediaLocations") = FileLocations.AdditionalMediaLocations.Count
    End Sub

End Class
