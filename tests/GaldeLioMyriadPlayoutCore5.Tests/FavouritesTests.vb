Imports System.IO

''' <summary>
''' Favourites sets in their files.
''' </summary>
Public Class FavouritesTests

    <Fact>
    Public Sub SavedSetLoadsBack()
        Dim filename As String = Path.Combine(Path.GetTempPath(), "favourites-" & Guid.NewGuid().ToString("N"), "Morning.xml")
        Try
            ' The set's database is not used to save or load it.
            Dim saved As New FavouritesSet(DbCoreShared.FavouritesTypeEnum.SharedType, Nothing, 1) With {.Title = "Morning"}
            saved.FavouritesList.Add(New FavouriteItemViewModel With {.Index = 1, .MediaId = 1201, .Caption = "Jingle"})
            saved.FavouritesList.Add(New FavouriteItemViewModel With {.Index = 3, .MediaId = 4077, .Caption = "Bed"})
            Assert.True(saved.SaveToFile(filename))

            Dim loaded As New FavouritesSet(DbCoreShared.FavouritesTypeEnum.SharedType, Nothing, 1)
            Assert.True(loaded.LoadFromFile(filename))
            Assert.Equal("Morning", loaded.Title)
            Assert.Equal({"1:1201:Jingle", "3:4077:Bed"}, loaded.FavouritesList.Select(Function(f) $"{f.ListIndex}:{f.MediaId}:{f.Caption}").ToArray())
        Finally
            Directory.Delete(Path.GetDirectoryName(filename), True)
        End Try
    End Sub

End Class
