''' <summary>
''' A media item's information and timings kept in its WAV file.
''' </summary>
Public Class MediaItemTests

    ''' <summary>
    ''' Round trip through the file. The item is written with its timings and loop, then a fresh
    ''' item reads them back, so each assertion below checks that one value survived the WAV file.
    ''' </summary>
    <Fact>
    Public Sub TimingsAndLoopsWrittenIntoTheAudioFileAreReadBack()
        ' The tone lasts three seconds, the same as the item's total length, so the media length
        ' (0.1 to 2.9 s) and the extro (2.5 to 2.9 s) both fall inside the audio.
        Dim fileName = NewWaveFile(TimeSpan.FromSeconds(3))
        Dim item As New MediaItem(21, "Jingle", TimeSpan.FromSeconds(3)) With {.MediaLocation = fileName}
        item.MediaLength.SetStartAndEnd(TimeSpan.FromSeconds(0.1), TimeSpan.FromSeconds(2.9))
        item.Intro.SetStartAndEnd(TimeSpan.FromSeconds(0.1), TimeSpan.FromSeconds(0.8))
        item.Intro.Middle = TimeSpan.FromSeconds(0.5)
        item.Extro.SetStartAndEnd(TimeSpan.FromSeconds(2.5), TimeSpan.FromSeconds(2.9))
        item.Loops.Add(New MediaLoopTiming(TimeSpan.FromSeconds(1), TimeSpan.FromSeconds(2)) With {.Repeats = 3, .Caption = "Bed"})
        Assert.True(item.WriteToFile(fileName, True))

        ' A default-constructed item, so every value asserted below can only have come from the
        ' file.
        Dim read As New MediaItem
        Assert.True(read.ReadFromFile(fileName, True))
        Assert.Equal(21, read.MediaId)
        Assert.Equal("Jingle", read.ItemTitle)
        Assert.Equal(TimeSpan.FromSeconds(3), read.TotalLength)
        Assert.Equal(TimeSpan.FromSeconds(0.1), read.MediaLength.Start)
        Assert.Equal(TimeSpan.FromSeconds(2.9), read.MediaLength.End)
        Assert.Equal(TimeSpan.FromSeconds(0.5), read.Intro.Middle)
        Assert.Equal(TimeSpan.FromSeconds(2.5), read.Extro.Start)
        ' Single throws unless exactly one loop was read back, so a lost loop or a duplicated one
        ' fails here.
        Dim readLoop = read.Loops.Single()
        Assert.Equal(TimeSpan.FromSeconds(1), readLoop.Start)
        Assert.Equal(TimeSpan.FromSeconds(2), readLoop.End)
        Assert.Equal(3, readLoop.Repeats)
        Assert.Equal("Bed", readLoop.Caption)
    End Sub

End Class
