Imports System.IO

Public Class EngineHostSettingsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so each test gets its own profile.
    ''' _SettingsFile depends on this field and must stay declared after it.
    ''' </summary>
    Private ReadOnly _ProfileName As String = NewProfile(Nothing)
    Private ReadOnly _SettingsFile As String = Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(_ProfileName), "MediaEngineHostSettings.xml")

    ''' <summary>
    ''' Runs after each test and deletes that test's profile folder, together with the settings file
    ''' in it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Path.GetDirectoryName(_SettingsFile), True)
    End Sub

    <Fact>
    Public Sub SavedSettingsAreLoadedBackFromTheProfileFolder()
        Dim saved As New EngineHostSettings
        Assert.True(saved.LoadProfile(_ProfileName))
        saved.LoggingLevel = MediaEngCoreShared.LoggingLevelEnum.Detailed
        Assert.True(saved.SaveProfile())

        Dim loaded As New EngineHostSettings
        Assert.True(loaded.LoadProfile(_ProfileName))
        Assert.Equal(MediaEngCoreShared.LoggingLevelEnum.Detailed, loaded.LoggingLevel)
        Assert.Equal(saved.Guid, loaded.Guid)
        ' Checks the saved file itself: the level is stored as the enum's name under
        ' logging/level.
        Assert.Equal("Detailed", XDocument.Load(_SettingsFile).Root.Element("logging").Element("level").Value)
    End Sub

    <Fact>
    Public Sub AnUnreadableLevelFallsBackToCriticalAndKeepsTheGuid()
        Dim guid As Guid = Guid.NewGuid()
        ' The file is written before LoadProfile, with a level name that no enum value has and
        ' with a known GUID.
        File.WriteAllText(_SettingsFile, $"<engineHostSettings><guid>{guid}</guid><logging><level>Loud</level></logging></engineHostSettings>")

        Dim loaded As New EngineHostSettings
        Assert.True(loaded.LoadProfile(_ProfileName))
        Assert.Equal(MediaEngCoreShared.LoggingLevelEnum.Critical, loaded.LoggingLevel)
        Assert.Equal(guid, loaded.Guid)
    End Sub

End Class
