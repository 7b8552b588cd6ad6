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
    ''' Only declared so far, in the form the utility's (008) media export calls it: that action
    ''' is a later piece of work, and until then this throws NotImplementedException.
    ''' </summary>
    Public Function CheckDirectoryIsValid(path As String, flag As Boolean) As CheckDirectoryResultsEnum
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The folder of the files that a profile keeps on this computer:
    ''' &lt;CommonApplicationData&gt;/GaldeLio/Local Files/&lt;profileName&gt;. It is not created here.
    ''' </summary>
    Public Function GetLocalFilesDirectory(profileName As String) As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Local Files", profileName)
    End Function

End Module
