''' <summary>
''' The media settings 006's editors read, and a media list's next item, on the SQL Server stand-in.
''' </summary>
Public Class MediaSettingsTests
    Implements IClassFixture(Of StandInServer)

    ''' <summary>
    ''' The server is shared across this class's tests. OpenDatabase gives each test its own
    ''' database name.
    ''' </summary>
    Private ReadOnly _Server As StandInServer

    Public Sub New(server As StandInServer)
        _Server = server
    End Sub

    Private Function OpenDatabase(name As String) As MyriadDatabase
        Assert.True(Databases.CreateDatabase(_Server.ConnectionString(), name, DatabaseDescription.DatabaseTypeEnum.Myriad, True))
        Dim database As New MyriadDatabase(Nothing, New SharedSettings.FileLocationsClass)
        Assert.True(database.OpenDatabase(name, _Server.ConnectionString(), False, True))
        Return database
    End Function

    <Fact>
    Public Sub SettingsNotSetTakeTheirDefaultsAndSetOnesAreRead()
        Dim database = OpenDatabase("MediaSettings")
        With database.DatabaseSettings
            ' These are the values read before anything is set.
            Assert.True(.Media.PeakFilesEnabled)
            Assert.False(.Media.ImportAudioAutoTop)
            Assert.Equal("JPG", .Media.DefaultImageFileExtension)
            Assert.Equal("", .Media.SearchUrls(DatabaseSettings.MediaWallSettings.SearchUrlsEnum.Isrc).Url)
            ' A value written through Setting is visible at once through the typed Media
            ' properties, which parse the string.
            .Setting("Media.PeakFilesEnabled", "") = "False"
            .Setting("Media.ImportAudioAutoTop", "") = "True"
            .Setting("Media.SearchUrls.Isrc", "") = "https://isrc.example/?q=<ISRC>"
            Assert.False(.Media.PeakFilesEnabled)
            Assert.True(.Media.ImportAudioAutoTop)
            Assert.Equal("https://isrc.example/?q=<ISRC>", .Media.SearchUrls(DatabaseSettings.MediaWallSettings.SearchUrlsEnum.Isrc).Url)
            ' Setting the ISRC search URL leaves the other search URLs empty.
            Assert.Equal("", .Media.SearchUrls(DatabaseSettings.MediaWallSettings.SearchUrlsEnum.SmoothEditImages).Url)
        End With
    End Sub

    <Fact>
    Public Sub TheNextItemOfAListIsKeptOnlyForAnItemThatExists()
        Dim database = OpenDatabase("MediaLists")
        Assert.True(database.Media.WriteItem(New MediaItem(12, "Jingles", TimeSpan.FromSeconds(5))))
        ' Writing the next item to play succeeds for item 12, which was just written. It returns
        ' False for item 13, which does not exist.
        Assert.True(database.Media.WriteMediaListItemNextToPlay(12, 2, True))
        Assert.False(database.Media.WriteMediaListItemNextToPlay(13, 0, True))
        ' Media and MediaBasic are the same object.
        Assert.Same(database.Media, database.MediaBasic)
    End Sub

    <Fact>
    Public Sub AnExportFiletitleFillsTheItemsTagsIntoTheSetPatternOrTheGivenOne()
        Dim database = OpenDatabase("ExportFiletitle")
        Dim item As New MediaItem(42, "Night/Mix", TimeSpan.Zero) With {.AlbumTitle = "Best"}
        With database.DatabaseSettings
            ' Without a set pattern, the "/" in the title becomes "_", and the middle field comes
            ' out empty.
            Assert.Equal("42 -  - Night_Mix", .Media.GetExportFiletitle(item, ""))
            ' The placeholders {Album} and {MediaId} are filled from the item's tags.
            .Setting("Media.ExportFiletitle", "") = "{Album}-{MediaId}"
            Assert.Equal("Best-42", .Media.GetExportFiletitle(item, ""))
            ' A non-empty pattern passed in is used instead of the set one.
            Assert.Equal("Night_Mix 42", .Media.GetExportFiletitle(item, "{Title} {MediaId}"))
        End With
    End Sub

End Class
