Imports GaldeLio.MyriadPlayout5.Layouts

''' <summary>
''' 006's layout files: the default one shipped beside the program, and the files LoadFromFile
''' refuses.
''' </summary>
Public Class LayoutTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it after, so each test gets its own
    ''' empty folder.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "LayoutTests-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The default layout is read from the Layouts folder in the test output directory.
    ''' </summary>
    Private ReadOnly _DefaultFile As String = Path.Combine(AppContext.BaseDirectory, "Layouts", "Default.xml")

    Public Sub New()
        Directory.CreateDirectory(_Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Folder, True)
    End Sub

    <Fact>
    Public Sub TheShippedDefaultLayoutHoldsEveryTileType()
        Dim header As New Layout
        ' With True as the second argument the load reads the version but fills no screens.
        Assert.True(header.LoadFromFile(_DefaultFile, True, True))
        Assert.True(header.Version >= 5)
        Assert.Empty(header.Screens)

        Dim l As New Layout
        ' With False the screens and their tiles are loaded as well.
        Assert.True(l.LoadFromFile(_DefaultFile, False, True))
        Assert.Equal("Default", l.Header)
        Assert.Equal(1, l.Screens.Count)
        Dim types = {"MediaGridView", "MediaBrowserView", "MediaLibraryView", "ClockView", "SmartDisplayView", "SimpleMixerView", "FavouritesSetView", "HtmlView", "QuickRecorderView",
                     "AudioMonitorView", "PadView", "LogView", "MediaItemInfoView", "DashboardView", "SegueEditorView", "MediaPlayersView", "MiniMediaPlayersView", "SmartInfoView"}
        ' Comparing both lists sorted ignores tile order, but it still needs each type to occur
        ' exactly once.
        Assert.Equal(types.OrderBy(Function(t) t), l.AllTiles.Select(Function(t) t.Type).OrderBy(Function(t) t))
        ' A content container shows one tile only.
        Assert.All(l.Screens(0).Containers.Where(Function(c) c.Type = Layout.LayoutScreen.Container.ContainerTypeEnum.Content), Sub(c) Assert.Single(c.Tiles))
        ' The nested LogView class below is matched to tiles by its type's name.
        Assert.Single(l.AllTilesOfViewType(Of LogView)())
        ' The HTML tile keeps its own settings as XML, and its start page is the blank page.
        Assert.Equal("about:blank", l.AllTiles.Single(Function(t) t.Type = "HtmlView").TileSettings.Element("initialUrl").Value)
    End Sub

    <Theory>
    <InlineData("<layout header=""No version""><screen /></layout>")>
    <InlineData("<layout version=""5.0""><screen>")>
    Public Sub AFileThatIsNoLayoutIsRefused(text As String)
        Dim file As String = Path.Combine(_Folder, "Bad.xml")
        IO.File.WriteAllText(file, text)
        Assert.False(New Layout().LoadFromFile(file, True, True))
    End Sub

    ''' <summary>
    ''' A tile without a view counts by its type's name (006's LogView is a WPF control).
    ''' </summary>
    Private Class LogView
    End Class

End Class
