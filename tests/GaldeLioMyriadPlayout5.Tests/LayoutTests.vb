Imports GaldeLio.MyriadPlayout5.Layouts

''' <summary>
''' 006's layout files: the default one shipped beside the program, saving and loading again, and
''' the files LoadFromFile refuses.
''' </summary>
Public Class LayoutTests
    Implements IDisposable

    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "LayoutTests-" & Guid.NewGuid.ToString("N"))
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
        Assert.True(header.LoadFromFile(_DefaultFile, True, True))
        Assert.True(header.Version >= 5)
        Assert.Empty(header.Screens)

        Dim l As New Layout
        Assert.True(l.LoadFromFile(_DefaultFile, False, True))
        Assert.Equal("Default", l.Header)
        Assert.Equal(1, l.Screens.Count)
        Dim types = {"MediaGridView", "MediaBrowserView", "MediaLibraryView", "ClockView", "SmartDisplayView", "SimpleMixerView", "FavouritesSetView", "HtmlView", "QuickRecorderView",
                     "AudioMonitorView", "PadView", "LogView", "MediaItemInfoView", "DashboardView", "SegueEditorView", "MediaPlayersView", "MiniMediaPlayersView", "SmartInfoView"}
        Assert.Equal(types.OrderBy(Function(t) t), l.AllTiles.Select(Function(t) t.Type).OrderBy(Function(t) t))
        ' A content container shows one tile only.
        Assert.All(l.Screens(0).Containers.Where(Function(c) c.Type = Layout.LayoutScreen.Container.ContainerTypeEnum.Content), Sub(c) Assert.Single(c.Tiles))
        Assert.Single(l.AllTilesOfViewType(Of LogView)())
        Assert.Equal("about:blank", l.AllTiles.Single(Function(t) t.Type = "HtmlView").TileSettings.Element("initialUrl").Value)
    End Sub

    <Fact>
    Public Sub ALayoutSavedAndLoadedAgainStaysTheSame()
        Dim l As New Layout
        Assert.True(l.LoadFromFile(_DefaultFile, False, True))
        l.Header = "Studio" : l.SuggestedAspectRatio = GaldeLio.MyriadPlayoutCore5.PlayoutCoreShared.ScreenAspectRatioEnum._16_9_Landscape_1080 Or GaldeLio.MyriadPlayoutCore5.PlayoutCoreShared.ScreenAspectRatioEnum._21_9_Landscape
        l.AllTiles(0).RibbonIsMinimised = True
        Dim file As String = Path.Combine(_Folder, "Studio.xml")
        Assert.True(l.SaveToFile(file))

        Dim again As New Layout
        Assert.True(again.LoadFromFile(file, False, True))
        Assert.Equal(file, again.Filename)
        Assert.Equal(Describe(l), Describe(again))
    End Sub

    Private Shared Function Describe(l As Layout) As String()
        Dim lines As New List(Of String) From {$"{l.Version} {l.Header} {l.SuggestedAspectRatio}"}
        For Each s In l.Screens
            lines.Add($"screen {s.TotalRows}x{s.TotalColumns}")
            For Each c In s.Containers
                lines.Add($"{c.Type} {c.Position.Row} {c.Position.RowSpan} {c.Position.Column} {c.Position.ColumnSpan}")
                lines.AddRange(c.Tiles.Select(Function(t) $"{t.Type} {t.Header} {t.RibbonIsMinimised} {t.TileSettings}"))
            Next
        Next
        Return lines.ToArray
    End Function

    <Theory>
    <InlineData("<layout header=""No version""><screen /></layout>")>
    <InlineData("<settings version=""5.0"" />")>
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
