''' <summary>
''' Media items in a Myriad database on the SQL Server stand-in, as 006 writes and reads them.
''' </summary>
Public Class MediaItemTests
    Implements IClassFixture(Of StandInServer)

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
        AddHandler database.LogActionEvent, Sub(sender, logItem) history.Add(logItem)

        Dim item As New MediaItem(40, "Morning Jingle", TimeSpan.FromSeconds(12)) With {.ItemDescription = "Station ident"}
        item.Extro.SetStartAndEnd(TimeSpan.FromSeconds(10), TimeSpan.FromSeconds(12))
        item.SetFirstAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category, 3)
        item.CustomFields(1) = "Composer: Ann"
        item.CustomFields(3) = "Mood: bright"
        item.ItemScheduling(0) = New MediaItemScheduling(0) With {.SchedulingInhibited = True}
        item.Notes.Add(New MediaNote("Fade early", NoteType.NotesTypeEnum.Presenter))
        Assert.True(database.Media.WriteItem(item, MediaItem.AdditionalInfoEnum.All, MyriadMedia.WriteMediaItemFlags.None))

        Assert.Equal({40}, database.Media.ReadIdsInUse(1, 100, False, True))
        Assert.Equal(41, database.Media.ReadFirstAvailableId(40, True))
        Dim found As MediaItem = database.Media.ReadItem(40, MediaItem.AdditionalInfoEnum.All, False, True)
        Assert.Equal("Morning Jingle", found.ItemTitle)
        Assert.Equal("Station ident", found.ItemDescription)
        Assert.Equal(TimeSpan.FromSeconds(10), found.Extro.Start)
        Assert.Equal(3, found.GetFirstAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category))
        Assert.Equal({"Composer: Ann", "Mood: bright"}, found.CustomFields.OrderBy(Function(f) f.Key).Select(Function(f) f.Value))
        Assert.True(found.ItemScheduling(0).SchedulingInhibited)
        Assert.Equal(NoteType.NotesTypeEnum.Presenter, found.Notes.Single().NoteType)
        Assert.Equal("Fade early", found.Notes.Single().Text)
        Assert.Equal(database.Media.GetItemFilename(40), found.MediaLocation)
        Assert.Equal(SecurityLogging.MediaWallEventIdsEnum.CreateNewAudio, CType(history.Single().EventSubType, SecurityLogging.MediaWallEventIdsEnum))
    End Sub

    <Fact>
    Public Sub AnItemKeepsWhenItWasAddedAndWhenItWasLastWritten()
        Assert.True(Databases.CreateDatabase(_Server.ConnectionString(), "MediaDates", DatabaseDescription.DatabaseTypeEnum.Myriad, True))
        Dim database As New MyriadDatabase(Nothing, New SharedSettings.FileLocationsClass With {.Media = Path.Combine(_Server.DataFolder, "MediaDates")})
        Assert.True(database.OpenDatabase("MediaDates", _Server.ConnectionString(), False, True))
        Dim added As Date = Date.Now
        Assert.True(database.Media.WriteItem(New MediaItem(7, "News Intro", TimeSpan.FromSeconds(5)), MediaItem.AdditionalInfoEnum.All, MyriadMedia.WriteMediaItemFlags.None))
        Dim item As MediaItem = database.Media.ReadItem(7)
        Assert.InRange(item.CreatedDateTime.Value, added.AddSeconds(-1), Date.Now.AddSeconds(1))
        Assert.Equal(item.CreatedDateTime.Value, item.LastModifiedDateTime.Value, TimeSpan.FromSeconds(1))

        Threading.Thread.Sleep(1500)
        item.ItemTitle = "News Intro (new)"
        Assert.True(database.Media.WriteItem(item, MediaItem.AdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None))
        Dim written As MediaItem = database.Media.ReadItem(7)
        Assert.Equal(item.CreatedDateTime, written.CreatedDateTime)
        Assert.True(written.LastModifiedDateTime.Value > item.CreatedDateTime.Value.AddSeconds(1))
    End Sub

End Class
