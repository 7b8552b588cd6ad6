Imports System.IO

''' <summary>
''' The media library tile's search of a Myriad database on the SQL Server stand-in.
''' </summary>
Public Class MediaLibraryViewModelTests

    Private Shared Function Found(model As MediaLibraryViewModel) As Integer()
        Return model.FilteredDisplayItems.Select(Function(i) i.MediaId).ToArray()
    End Function

    <Fact>
    Public Sub SearchFindsTitlesInTheRangeAndTimingDiscrepancies()
        ' An ambient transaction scope other tests leave on the thread (completed) fails Mono's SqlConnection.Open.
        Using noTransaction As New System.Transactions.TransactionScope(System.Transactions.TransactionScopeOption.Suppress), server As New StandInServer
            Assert.True(Databases.CreateDatabase(server.ConnectionString(), "Library", DatabaseDescription.DatabaseTypeEnum.Myriad, True))
            Dim database As New MyriadDatabase(Nothing, New SharedSettings.FileLocationsClass)
            Assert.True(database.OpenDatabase("Library", server.ConnectionString(), True, True))
            Dim wav As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".wav")
            WriteSilentWav(wav, 44100)
            Try
                For Each item In {New MediaItem(40, "Morning Jingle", TimeSpan.FromSeconds(1)),
                                  New MediaItem(41, "Evening Jingle", TimeSpan.FromSeconds(2)),
                                  New MediaItem(42, "News Bed", TimeSpan.FromSeconds(3))}
                    item.ContentType = MediaItem.ContentTypesEnum.MusicTrak
                    item.MediaLocation = wav
                    Assert.True(database.Media.WriteItem(item))
                Next
                Dim model As New MediaLibraryViewModel With {.MyriadDatabaseBasic = database, .StationId = 1}

                ' A simple search needs text.
                Assert.False(model.SearchMediaCommand.CanExecute())
                model.SearchMediaParams.SearchText = "jingle"
                model.SearchMediaCommand.Execute()
                Assert.Equal({40, 41}, Found(model))
                Assert.False(model.DidSearchForTimingDiscrepancy)

                ' Advanced: the ids from 41 on, then only the items not as long as their 1 s file.
                model.SearchMediaParams.AdvancedMode = True
                model.SearchMediaParams.FromMediaId = 41
                model.SearchMediaCommand.Execute()
                Assert.Equal({41}, Found(model))
                model.SearchMediaParams.SearchText = ""
                model.SearchMediaParams.FromMediaId = 1
                model.SearchMediaParams.TimingDiscrepancy = True
                model.SearchMediaCommand.Execute()
                Assert.Equal({41, 42}, Found(model))
                Assert.True(model.DidSearchForTimingDiscrepancy)

                model.ShowRange(42, 60)
                Assert.Equal({42}, Found(model))
                Assert.False(model.DidSearchForTimingDiscrepancy)
            Finally
                File.Delete(wav)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A mono 16-bit PCM WAV file of the given number of silent samples at 44.1 kHz.
    ''' </summary>
    Private Shared Sub WriteSilentWav(fileName As String, samples As Integer)
        Using w As New BinaryWriter(File.Create(fileName))
            w.Write(Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + samples * 2) : w.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(44100) : w.Write(88200) : w.Write(CShort(2)) : w.Write(CShort(16))
            w.Write(Encoding.ASCII.GetBytes("data")) : w.Write(samples * 2) : w.Write(New Byte(samples * 2 - 1) {})
        End Using
    End Sub

End Class
