''' <summary>
''' General file helpers shared by the parts.
''' </summary>
Public Module ___BRGeneral

    ''' <summary>
    ''' True when a file name is given and the file exists; a blank name gives False.
    ''' </summary>
    Public Function CheckFileExists(fileName As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(fileName) AndAlso IO.File.Exists(fileName)
    End Function

    ''' <summary>
    ''' The file's length in bytes, or 0 when there is no such file.
    ''' </summary>
    Public Function GetFileLength(fileName As String) As Long
        If Not CheckFileExists(fileName) Then Return 0
        Return New IO.FileInfo(fileName).Length
    End Function

End Module
