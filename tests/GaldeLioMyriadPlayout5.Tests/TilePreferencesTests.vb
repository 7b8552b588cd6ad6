Imports GaldeLio.MyriadPlayoutCore5

''' <summary>
''' A user's tile preferences, as 006 keeps them per layout (DesktopAppShared.TilePreferences.vb).
''' </summary>
Public Class TilePreferencesTests

    <Fact>
    Public Sub WrittenPreferencesReadBackAndReplaceTheOldFile()
        ' Each run gets its own file name in the temp folder, so concurrent runs never share a
        ' file, and the Finally block removes it.
        Dim file As String = Path.Combine(Path.GetTempPath(), "tileprefs-" & Guid.NewGuid().ToString("N") & ".xml")
        Try
            Dim prefs As New TilePreferencesDictionary From {{"MediaLibraryView", New MediaLibraryTilePreferences With {.AutoShowSmartInfo = True}}}
            Assert.True(GaldeLio.MyriadPlayout5.DesktopAppShared.WriteUserTilePreferences(file, prefs, True))
            prefs("MediaLibraryView") = New MediaLibraryTilePreferences With {.AutoShowSmartInfo = False}
            prefs.Add("MediaGridView", New MediaLibraryTilePreferences With {.AutoShowSmartInfo = True})
            ' This write changes one key's value and adds a second key, so the read-back proves
            ' that the old content was replaced and not merged or kept.
            Assert.True(GaldeLio.MyriadPlayout5.DesktopAppShared.WriteUserTilePreferences(file, prefs, True))

            Dim read As TilePreferencesDictionary = GaldeLio.MyriadPlayout5.DesktopAppShared.ReadUserTilePreferences(file)
            Assert.False(DirectCast(read("MediaLibraryView"), MediaLibraryTilePreferences).AutoShowSmartInfo)
            Assert.True(DirectCast(read("MediaGridView"), MediaLibraryTilePreferences).AutoShowSmartInfo)
            ' After a successful write, no file with the .tmp extension is left beside the
            ' preferences file.
            Assert.False(IO.File.Exists(Path.ChangeExtension(file, "tmp")))

            ' Content that is not XML must read back as an empty dictionary, not as an exception.
            IO.File.WriteAllText(file, "not xml")
            Assert.Empty(GaldeLio.MyriadPlayout5.DesktopAppShared.ReadUserTilePreferences(file))
        Finally
            ' This runs even when an assertion fails, so no test file is left behind.
            If IO.File.Exists(file) Then IO.File.Delete(file)
        End Try
    End Sub

End Class
