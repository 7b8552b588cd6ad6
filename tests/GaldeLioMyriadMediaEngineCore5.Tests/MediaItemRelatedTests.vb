''' <summary>
''' Lists and their related items, the item's tags and content, and artist names joined in one text.
''' </summary>
Public Class MediaItemRelatedTests

    ''' <summary>
    ''' Checks MediaItem and MediaEngCoreShared helpers without playing audio. ListOf builds a group
    ''' item 100 whose related items each have MediaId id and a length of id seconds. The tests
    ''' resolve which item a list or a single item plays, copy timings from the selected item,
    ''' replace tags, check whether content exists and split joined artist names.
    ''' </summary>
    Private Shared Function ListOf(ParamArray ids As Integer()) As MediaItem
        Dim list As New MediaItem(100, "List", TimeSpan.Zero) With {.ContentType = MediaItem.ContentTypesEnum.Group}
        For Each id In ids
            list.RelatedMediaItems.Add(New MediaItem(id, $"Song {id}", TimeSpan.FromSeconds(id)))
        Next
        Return list
    End Function

    <Fact>
    Public Sub AListPlaysItsSelectedRelatedItemElseItsFirstAndAnItemPlaysItself()
        Dim list = ListOf(1, 2, 3)
        ' With no index set, the first related item plays. Index 2 selects the third item, id 3;
        ' an empty list gives Nothing, and a plain song resolves to itself.
        Assert.Equal(1, MediaEngCoreShared.ResolveActualMediaToPlay(list).ItemToPlay.MediaId)
        list.SelectedRelatedMediaItemIndex = 2
        Assert.Equal(3, MediaEngCoreShared.ResolveActualMediaToPlay(list).ItemToPlay.MediaId)
        Assert.Null(MediaEngCoreShared.ResolveActualMediaToPlay(ListOf()).ItemToPlay)
        Dim song = list.RelatedMediaItems(0)
        Assert.Same(song, MediaEngCoreShared.ResolveActualMediaToPlay(song).ItemToPlay)
    End Sub

    <Fact>
    Public Sub AListTakesTheTimingsOfItsSelectedItemAsCopies()
        Dim list = ListOf(4, 7)
        ' Before an index is chosen, the update leaves the length at zero. With index 1 the list
        ' takes item 7's 7-second length and its extro start of 6 s, and the extro is a separate
        ' object, not shared.
        list.UpdateTimingFromRelated()
        Assert.Equal(TimeSpan.Zero, list.TotalLength)
        list.SelectedRelatedMediaItemIndex = 1
        list.RelatedMediaItems(1).Extro.SetStartAndEnd(TimeSpan.FromSeconds(6), TimeSpan.FromSeconds(7))
        list.UpdateTimingFromRelated()
        Assert.Equal(TimeSpan.FromSeconds(7), list.TotalLength)
        Assert.Equal(TimeSpan.FromSeconds(6), list.Extro.Start)
        Assert.NotSame(list.RelatedMediaItems(1).Extro, list.Extro)
    End Sub

    <Fact>
    Public Sub TagsAreReplacedByTheItemsValuesEscaped()
        Dim item As New MediaItem(12, "Rock & Roll", TimeSpan.Zero)
        ' Known tags are replaced with URL-escaped values, so the ampersand and spaces in the
        ' title become %26 and %20. An unknown tag stays as written.
        Assert.Equal("https://x/?q=Rock%20%26%20Roll&id=12&u={Unknown}", item.ProcessTags("https://x/?q={Title}&id={MediaId}&u={Unknown}"))
    End Sub

    <Fact>
    Public Sub ContentExistsAsSetElseAsTheFileIs()
        Dim item As New MediaItem With {.MediaLocation = IO.Path.Combine(IO.Path.GetTempPath(), $"none-{Guid.NewGuid():N}.wav")}
        ' With no value assigned, ContentExists follows whether the file exists. Once a value is
        ' assigned, that value is kept, even though the file now exists.
        Assert.Equal(MediaItem.ContentExistsEnum.NotFound, item.ContentExists)
        item.MediaLocation = NewWaveFile(TimeSpan.FromSeconds(0.1))
        Assert.Equal(MediaItem.ContentExistsEnum.Yes, item.ContentExists)
        item.ContentExists = MediaItem.ContentExistsEnum.NotFound
        Assert.Equal(MediaItem.ContentExistsEnum.NotFound, item.ContentExists)
    End Sub

    <Theory>
    <InlineData("Simon & Garfunkel", "Simon|Garfunkel")>
    <InlineData("Sandy Andrews", "Sandy Andrews")>
    <InlineData("", "")>
    Public Sub JoinedArtistNamesAreSplit(text As String, names As String)
        ' An ampersand between names splits them, but "And" inside a word does not. Empty text
        ' gives no names, which join to an empty string.
        Assert.Equal(names, String.Join("|", MediaEngCoreShared.SmartProcessArtistNameString(text)))
    End Sub

End Class
