''' <summary>
''' General file and folder helpers shared by the parts.
''' </summary>
Public Module ___BRGeneral

    Public Enum CheckDirectoryResultsEnum
        Valid = 0
        ValidButMissing
        IsEmpty
        InvalidPath
    End Enum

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

    ''' <summary>
    ''' Whether the path can name a folder: IsEmpty when blank; InvalidPath unless it is a full
    ''' path from the file system's root (on Windows a network path such as "\\MyServer\MyShare"
    ''' or one with a drive letter such as "d:\Myriad", where the separator is "/" one starting
    ''' with it), and when it holds a character no path may hold or names a file; otherwise Valid
    ''' when the folder exists and ValidButMissing when it does not. The callers all pass True for
    ''' flag, which changes nothing here.
    ''' </summary>
    Public Function CheckDirectoryIsValid(path As String, flag As Boolean) As CheckDirectoryResultsEnum
        If String.IsNullOrWhiteSpace(path) Then Return CheckDirectoryResultsEnum.IsEmpty
        Dim fromRoot As Boolean = If(IO.Path.DirectorySeparatorChar = "\"c,
                                     path.StartsWith("\\") OrElse Text.RegularExpressions.Regex.IsMatch(path, "^[A-Za-z]:\\"),
                                     path.StartsWith(IO.Path.DirectorySeparatorChar))
        If Not fromRoot OrElse path.IndexOfAny(IO.Path.GetInvalidPathChars()) >= 0 OrElse IO.File.Exists(path) Then Return CheckDirectoryResultsEnum.InvalidPath
        Return If(IO.Directory.Exists(path), CheckDirectoryResultsEnum.Valid, CheckDirectoryResultsEnum.ValidButMissing)
    End Function

End Module
