''' <summary>
''' General file and folder checks.
''' </summary>
Public Module ___BRGeneral

    Public Enum CheckDirectoryResultsEnum
        Valid = 0
        ValidButMissing
        IsEmpty
        InvalidPath
    End Enum

    Public Function CheckFileExists(fileName As String) As Boolean
        Return IO.File.Exists(fileName)
    End Function

    ''' <summary>
    ''' Only declared so far, in the form the utility's (008) media export calls it: that action
    ''' is a later piece of work, and until then this throws NotImplementedException.
    ''' </summary>
    Public Function CheckDirectoryIsValid(path As String, flag As Boolean) As CheckDirectoryResultsEnum
        Throw New NotImplementedException()
    End Function

End Module
