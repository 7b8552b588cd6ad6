''' <summary>
''' General file helpers shared by the parts.
''' </summary>
Public Module ___BRGeneral

    ''' <summary>
    ''' The folder of the files that a profile keeps on this computer:
    ''' &lt;CommonApplicationData&gt;/GaldeLio/Local Files/&lt;profileName&gt;. It is not created here.
    ''' </summary>
    Public Function GetLocalFilesDirectory(profileName As String) As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Local Files", profileName)
    End Function

End Module
