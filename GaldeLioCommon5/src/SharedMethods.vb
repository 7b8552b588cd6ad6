''' <summary>
''' Folder helpers.
''' </summary>
Public Module SharedMethods

    ''' <summary>
    ''' Creates the folder (and those above it) unless it exists. False when it can't.
    ''' </summary>
    Public Function CreateDirectory(path As String, silent As Boolean) As Boolean
        Try
            IO.Directory.CreateDirectory(path)
            Return True
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            ReportError($"creating the folder '{path}'", ex, silent)
            Return False
        End Try
    End Function

End Module
