' Stores the per-user tile preferences dictionary with DataContractSerializer and builds the main
' window title from the active station, the profile and the logged-in user. Reading returns a new
' empty dictionary for a missing or unreadable file instead of throwing. Writing goes through a
' temporary file, then deletes the old file and renames the temporary one into place. Each failing
' step is reported and makes the write return False.
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadPlayoutCore5

Partial Friend Class DesktopAppShared

    Friend Shared Function ReadUserTilePreferences(ByVal fileName As String) As TilePreferencesDictionary
        Const methodName As String = "ReadUserTilePreferences"

        EnterMethod(methodName, $"filename: {If(fileName, "")}")

        If CheckFileExists(fileName) Then
            Try
                Dim serializer2 As New Runtime.Serialization.DataContractSerializer(GetType(TilePreferencesDictionary))
                Using reader2 As New IO.StreamReader(fileName)
                    ' ReadObject reads the underlying stream directly, so the serializer works out
                    ' the XML encoding itself and the StreamReader does no decoding.
                    Dim result As TilePreferencesDictionary = serializer2.ReadObject(reader2.BaseStream)
                    ExitMethod(methodName, "Success")
                    Return result
                End Using
            Catch ex As Exception
                ' A corrupt or unreadable file is reported, and the caller gets an empty
                ' dictionary just as when no file exists.
                ReportError($"reading the preferences from '{fileName}'", ex)
                ExitMethod(methodName, "failed to read")
                Return New TilePreferencesDictionary
            End Try
        End If
        ExitMethod(methodName, "No file to read")
        Return New TilePreferencesDictionary
    End Function

    Friend Shared Function WriteUserTilePreferences(ByVal filename As String, ByVal tilePreferences As TilePreferencesDictionary, ByVal silentMode As Boolean) As Boolean
        Const methodName As String = "WriteUserTilePreferences"

        EnterMethod(methodName, $"filename: {If(filename, "")}")

        ' Firstly, let's write to a temporary file to see if this works....
        Dim tempFilename As String = IO.Path.ChangeExtension(filename, "tmp")
        ' ChangeExtension swaps the extension, so tiles.xml becomes tiles.tmp in the same folder.
        Append($"tempFilename: {tempFilename}")
        Try
            Dim serializer1 As New Runtime.Serialization.DataContractSerializer(GetType(TilePreferencesDictionary))
            ' False overwrites any existing temporary file instead of appending to it.
            Using writer1 As New IO.StreamWriter(tempFilename, False)
                serializer1.WriteObject(writer1.BaseStream, tilePreferences)
                writer1.Close()
            End Using
        Catch ex As Exception
            ReportError($"writing the preferences to the temporary file '{filename}'", ex, silentMode)
            Return False
        End Try

        ' If we get here, we were successful, so we can proceed to removing the previous one, if necessary....
        If CheckFileExists(filename) Then
            Try
                ' The old file must go first because File.Move throws when the destination exists.
                ' It is only removed after the temporary file was written, so a failed
                ' serialization leaves the previous preferences in place.
                DFSDelete(filename)
            Catch ex As Exception
                ReportError($"removing the old preferences file '{filename}'", ex, silentMode)
                ExitMethod(methodName, "failed")
                Return False
            End Try
        End If

        ' Finally we can rename the temporary file to the real filename...
        Try
            IO.File.Move(tempFilename, filename)
        Catch ex As Exception
            ReportError($"renaming the temporary file '{tempFilename}' to '{filename}'", ex, silentMode)
            ExitMethod(methodName, "failed")
            Return False
        End Try
        ExitMethod(methodName, "Success")
        Return True
    End Function

    ''' <summary>
    ''' GetWindowTitle reads this and adds a profile part only when it is set.
    ''' </summary>
    Public Shared ProfileDescription As ProfileDescription
    Public Shared ProfileName As String

    Public Shared Function GetWindowTitle() As String
        Dim strResult As String = My.Application.Info.Title

        ' The null-conditional chain lets the title stay without a station part when no station is
        ' active or the station has no name.
        If My.Application?.ActiveStations.Values.FirstOrDefault?.StationInfo?.StationName IsNot Nothing Then
            strResult &= " - " & My.Application.ActiveStations.Values.FirstOrDefault.StationInfo.StationName
        End If

        If ProfileDescription IsNot Nothing Then
            ' A profile named Profile1, in any case, adds nothing. Any other profile appends its
            ' Caption, which gives a title such as "<title> - <station> (Profile: <caption>) <user
            ' name> Logged in".
            If Not ProfileDescription.ProfileName.Equals("Profile1", StringComparison.CurrentCultureIgnoreCase) Then strResult &= String.Format(" (Profile: {0})", ProfileDescription.Caption)
        End If

        If My.Application.CurrentUser IsNot Nothing Then
            strResult &= $" {CType(My.Application.CurrentUser, Contact).Name} Logged in"
        End If

        Return strResult
    End Function

End Class
