''' <summary>
''' Presets and note types kept in a Myriad database on the SQL Server stand-in, as 006's item
''' editor keeps its hour restrictions presets and names its kinds of note.
''' </summary>
Public Class PresetsTests
    Implements IClassFixture(Of StandInServer)

    ''' <summary>
    ''' Saves, replaces and deletes presets, names note types and reads custom-field captions, each
    ''' in a database created for that test. xUnit's class fixture shares one StandInServer across
    ''' the three tests, so each test uses its own database name to stay independent. Every test
    ''' creates a database, opens it with OpenDatabase, and then works through the static Presets
    ''' helpers or the opened database's DatabaseSettings.
    ''' </summary>
    Private ReadOnly _Server As StandInServer

    Public Sub New(server As StandInServer)
        _Server = server
    End Sub

    <Fact>
    Public Sub APresetSavedIsReadBackReplacedAndDeleted()
        Assert.True(Databases.CreateDatabase(_Server.ConnectionString(), "Presets", DatabaseDescription.DatabaseTypeEnum.Myriad, True))
        Dim database As New MyriadDatabase(Nothing, New SharedSettings.FileLocationsClass)
        Assert.True(database.OpenDatabase("Presets", _Server.ConnectionString(), False, True))
        Dim hourType = Presets.PresetTypeEnum.HourRestrictionsPreset

        ' Saving again under an existing name of the same type replaces that preset. After the
        ' third save, the list holds only Days and Nights, with Nights carrying "[3]" and Days
        ' listed first. The expected items are new instances, so the comparison passes only if
        ' PresetItem compares by name and settings.
        Assert.True(Presets.SavePreset(database, hourType, New PresetItem With {.PresetName = "Nights", .PresetSettings = "[1]"}))
        Assert.True(Presets.SavePreset(database, hourType, New PresetItem With {.PresetName = "Days", .PresetSettings = "[2]"}))
        Assert.True(Presets.SavePreset(database, hourType, New PresetItem With {.PresetName = "Nights", .PresetSettings = "[3]"}))
        Assert.Equal({New PresetItem With {.PresetName = "Days", .PresetSettings = "[2]"}, New PresetItem With {.PresetName = "Nights", .PresetSettings = "[3]"}},
                     Presets.ReadPresets(database, hourType, True))

        ' The test expects this delete, made under MediaHourRestrictionsPreset, to remove the
        ' Nights saved as an hour-restrictions preset. The delete under hourType that follows
        ' therefore finds nothing and returns False, and only Days remains.
        Assert.True(Presets.DeletePreset(database, Presets.PresetTypeEnum.MediaHourRestrictionsPreset, "Nights", True))
        Assert.False(Presets.DeletePreset(database, hourType, "Nights", True))
        Assert.Equal({"Days"}, Presets.ReadPresets(database, hourType, True).Select(Function(p) p.PresetName))
    End Sub

    <Fact>
    Public Sub NoteTypesAreNamedByTheDatabaseSettings()
        Assert.True(Databases.CreateDatabase(_Server.ConnectionString(), "Notes", DatabaseDescription.DatabaseTypeEnum.Myriad, True))
        Dim database As New MyriadDatabase(Nothing, New SharedSettings.FileLocationsClass)
        Assert.True(database.OpenDatabase("Notes", _Server.ConnectionString(), False, True))
        ' Storing a text under NoteTypes.Presenter names that type. General has no setting, so it
        ' keeps the description "General".
        database.DatabaseSettings.Setting("NoteTypes.Presenter", "") = "For the presenter"

        Dim types = database.DatabaseSettings.ReadNoteTypes()
        Assert.Equal("For the presenter", types.Single(Function(t) t.NotesType = NoteType.NotesTypeEnum.Presenter).Description)
        Assert.Equal("General", types.Single(Function(t) t.NotesType = NoteType.NotesTypeEnum.General).Description)
    End Sub

    <Fact>
    Public Sub CustomFieldsAreTheNumberedSettingsWithTheirCaptions()
        Assert.True(Databases.CreateDatabase(_Server.ConnectionString(), "Fields", DatabaseDescription.DatabaseTypeEnum.Myriad, True))
        Dim database As New MyriadDatabase(Nothing, New SharedSettings.FileLocationsClass)
        Assert.True(database.OpenDatabase("Fields", _Server.ConnectionString(), False, True))
        database.DatabaseSettings.Setting("CustomFields.2", "") = "Label"
        database.DatabaseSettings.Setting("CustomFields.10", "") = "Mood"
        ' Only keys whose suffix after "CustomFields." is a number become fields. The "x" entry is
        ' left out, and the keys are sorted here because dictionary order is not relied upon.
        database.DatabaseSettings.Setting("CustomFields.x", "") = "Not a field"

        Dim fields = database.DatabaseSettings.ReadCustomFields()
        Assert.Equal({2, 10}, fields.Keys.OrderBy(Function(k) k))
        Assert.Equal("Mood", fields(10))
    End Sub

End Class
