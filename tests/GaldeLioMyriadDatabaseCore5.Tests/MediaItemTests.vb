''' <summary>
''' Media items in a Myriad database on the SQL Server stand-in, as 006 writes and reads them.
''' </summary>
Public Class MediaItemTests
    Implements IClassFixture(Of StandInServer)

    ''' <summary>
    ''' IClassFixture shares one server across this class's tests. Each test therefore creates its
    ''' own named database and media folder.
    ''' </summary>
    Private ReadOnly _Server As StandInServer

    Public Sub New(server As StandInServer)
        _Server = server
    End Sub

    <Fact>
    Public Sub AnItemSavedWithCategoriesCustomFieldsSchedulingAndNotesIsFoundAgain()
        Assert.True(Databases.CreateDatabase(_Server.ConnectionString(), "Media", DatabaseDescription.DatabaseTypeEnum.Myriad, True))
        Dim database As New MyriadDatabase(Nothing, New SharedSettings.FileLocationsClass With {.Media = Path.Combine(_Server.DataFolder, "Media")})
        Assert.True(database.OpenDatabase("Media", _Server.ConnectionString(), False, True))
        Dim history As New List(Of EventItem)
        ' Every logged action is collected, and exactly one is expected after the write.
        AddHandler database.LogActionEvent, Sub(sender, logItem) history.Add(logItem)

        Dim item As New MediaItem(40, "Morning Jingle", TimeSpan.FromSeconds(12)) With {.ItemDescription = "Station ident"}
        ' The extro runs from 10 seconds to the item's end at 12 seconds.
        item.Extro.SetStartAndEnd(TimeSpan.FromSeconds(10), TimeSpan.FromSeconds(12))
        ' Category 3 goes in attribute slot 0, and GetFirstAttribute reads it back from the same
        ' slot.
        item.SetFirstAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category, 3)
        ' Only custom fields 1 and 3 are set. The read-back holds just those two values, ordered
        ' by key.
        item.CustomFields(1) = "Composer: Ann"
        item.CustomFields(3) = "Mood: bright"
        item.ItemScheduling(0) = New MediaItemScheduling(0) With {.SchedulingInhibited = True}
        ' Restricting hour 23 on Sunday comes back as bit 23 of that day's value, 1 << 23 =
        ' 8388608. The read item also holds all seven days, numbered 0 to 6, although only Sunday
        ' was touched.
        item.ItemScheduling(0).DayHourRestrictions(DayOfWeek.Sunday).HourRestrictions(23) = 1
        item.Notes.Add(New MediaNote("Fade early", NoteType.NotesTypeEnum.Presenter))
        Assert.True(database.Media.WriteItem(item, MediaItem.AdditionalInfoEnum.All, MyriadMedia.WriteMediaItemFlags.None))

        ' The only id in use from 1 to 100 is 40, so the first id available from 40 is 41.
        Assert.Equal({40}, database.Media.ReadIdsInUse(1, 100, False, True))
        Assert.Equal(41, database.Media.ReadFirstAvailableId(40, True))
        Dim found As MediaItem = database.Media.ReadItem(40, MediaItem.AdditionalInfoEnum.All, False, True)
        Assert.Equal("Morning Jingle", found.ItemTitle)
        Assert.Equal("Station ident", found.ItemDescription)
        Assert.Equal(TimeSpan.FromSeconds(10), found.Extro.Start)
        Assert.Equal(3, found.GetFirstAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category))
        Assert.Equal({"Composer: Ann", "Mood: bright"}, found.CustomFields.OrderBy(Function(f) f.Key).Select(Function(f) f.Value))
        Assert.True(found.ItemScheduling(0).SchedulingInhibited)
        Assert.Equal({0, 1, 2, 3, 4, 5, 6}, found.ItemScheduling(0).DayHourRestrictions.Values.Select(Function(d) d.DayOfWeek))
        Assert.Equal(1 << 23, found.ItemScheduling(0).DayHourRestrictions(DayOfWeek.Sunday).GetDayHourRestrictionValue())
        Assert.Equal(NoteType.NotesTypeEnum.Presenter, found.Notes.Single().NoteType)
        Assert.Equal("Fade early", found.Notes.Single().Text)
        Assert.Equal(database.Media.GetItemFilename(40), found.MediaLocation)
        ' The single logged event must carry the create-new-audio subtype.
        Assert.Equal(SecurityLogging.MediaWallEventIdsEnum.CreateNewAudio, CType(history.Single().EventSubType, SecurityLogging.MediaWallEventIdsEnum))
    End Sub

    <Fact>
    Public Sub AnImportedItemIsOfTheAudioContentTypeAndKeepsWhenItWasAddedAndLastWrittenAlsoWhenMoved()
        ' A separate database and media folder keep this import apart from the other test's items.
        Assert.True(Databases.CreateDatabase(_Server.ConnectionString(), "Import", DatabaseDescription.DatabaseTypeEnum.Myriad, True))
        Dim database As New MyriadDatabase(Nothing, New SharedSettings.FileLocationsClass With {.Media = Path.Combine(_Server.DataFolder, "ImportMedia")})
        Assert.True(database.OpenDatabase("Import", _Server.ConnectionString(), False, True))
        Dim wav As String = Path.Combine(_Server.DataFolder, "Jingle.wav")
        ' This builds a minimal PCM WAV: mono, 16-bit, 44100 Hz, byte rate 88200 (44100 × 2),
        ' block align 2. It has 200 zero bytes of data, which is 100 samples, and a RIFF size of
        ' 36 + 200.
        Using w As New BinaryWriter(File.Create(wav))
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + 200) : w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(44100) : w.Write(88200) : w.Write(CShort(2)) : w.Write(CShort(16))
            w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(200) : w.Write(New Byte(199) {})
        End Using
        ' Result blocks until the asynchronous import finishes.
        Assert.True(database.Media.ImportMediaFileAsync(50, wav, New MyriadMedia.ImportMediaFileParams, True).Result.Success)

        ' As imported, and again once written whole (as the media editor writes it): the media
        ' report exports it as audio, with when it was added and last written.
        Dim imported As MediaItem = database.Media.ReadItem(50, MediaItem.AdditionalInfoEnum.All, False, True)
        Assert.Equal(MediaItem.ContentTypesEnum.MusicTrak, imported.ContentType)
        ' Date.Now is local time, so the creation time must fall within the last minute in local
        ' time.
        Assert.InRange(imported.CreatedDateTime.Value, Date.Now.AddMinutes(-1), Date.Now)
        ' On import, the creation and last-written times must agree within one second.
        Assert.Equal(imported.CreatedDateTime.Value, imported.LastModifiedDateTime.Value, TimeSpan.FromSeconds(1))
        Threading.Thread.Sleep(1500)
        Assert.True(database.Media.WriteItem(imported, MediaItem.AdditionalInfoEnum.All, MyriadMedia.WriteMediaItemFlags.None))
        Dim written As MediaItem = database.Media.ReadItem(50, MediaItem.AdditionalInfoEnum.All, False, True)
        Assert.Equal(MediaItem.ContentTypesEnum.MusicTrak, written.ContentType)
        ' Writing the whole item again leaves the creation time unchanged.
        Assert.Equal(imported.CreatedDateTime, written.CreatedDateTime)
        Assert.True(written.LastModifiedDateTime.Value > imported.CreatedDateTime.Value.AddSeconds(1))
        ' Moved to another id, as the media report moves it, it keeps when it was added.
        Assert.True(database.Media.MoveItemAsync(50, 51, Nothing, True).Result)
        Assert.Equal(imported.CreatedDateTime, database.Media.ReadItem(51, MediaItem.AdditionalInfoEnum.All, False, True).CreatedDateTime)
    End Sub

End Class
