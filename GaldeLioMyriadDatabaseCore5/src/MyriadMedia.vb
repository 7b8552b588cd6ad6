''' <summary>
''' The media items of a Myriad database. Only declared so far, in the forms the utility (008)
''' calls them: its media actions are a later piece of work, and until then each member throws
''' NotImplementedException.
''' </summary>
Public Class MyriadMedia

    Private ReadOnly _Database As MyriadDatabase

    Friend Sub New(database As MyriadDatabase)
        _Database = database
    End Sub

    Public Class ReadItemStatusResult
        Public Property ItemTitle As String
    End Class

    Public Class ImportMediaFileResult
        Public Property Success As Boolean
    End Class

    Public Class ImportMediaFileParams
        Public Property Progress As ProgressClass
    End Class

    Public Class ImportTransportFileParams
        Public Property Progress As ProgressClass
    End Class

    Public Class ExportFileParams
        Public Property Progress As ProgressClass
        Public Property AudioFormat As Multimedia5.AudioFormat
    End Class

    Public Class ExportTransportFileParams
        Public Property Progress As ProgressClass
    End Class

    Public Function IsMediaIdValid(mediaId As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function ReadItemStatusAsync(mediaId As Integer, silent As Boolean) As Task(Of ReadItemStatusResult)
        Throw New NotImplementedException()
    End Function

    Public Function DeleteItemAsync(mediaId As Integer, progress As ProgressClass, silent As Boolean) As Task(Of Boolean)
        Throw New NotImplementedException()
    End Function

    Public Function ImportMediaFileAsync(mediaId As Integer, fileName As String, p As ImportMediaFileParams, silent As Boolean) As Task(Of ImportMediaFileResult)
        Throw New NotImplementedException()
    End Function

    Public Function ImportTransportFileAsync(mediaId As Integer, fileName As String, p As ImportTransportFileParams, silent As Boolean) As Task(Of ImportMediaFileResult)
        Throw New NotImplementedException()
    End Function

    Public Function ExportMediaFile(mediaId As Integer, fileName As String, p As ExportFileParams, silent As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function ExportTransportFile(mediaId As Integer, fileName As String, p As ExportTransportFileParams, silent As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function ReadIdsInUse(startMediaId As Integer, endMediaId As Integer, flag As Boolean, filter As String, parameters As List(Of SqlParameter), silent As Boolean) As List(Of Integer)
        Throw New NotImplementedException()
    End Function

    Public Shared Function GetMediaItemFileTitle(mediaId As Integer) As String
        Throw New NotImplementedException()
    End Function

End Class
