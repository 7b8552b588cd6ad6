Imports Microsoft.Win32

''' <summary>
''' Values read from the Windows registry (on Mono, its own registry store). A missing key or
''' value gives the default.
''' </summary>
Public Module BRRegistry

    ''' <summary>
    ''' The key under which the programs keep the settings they share, below a hive.
    ''' </summary>
    Public Const SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Shared"

    ''' <summary>
    ''' HKLM is another name for HKEY_LOCAL_MACHINE.
    ''' </summary>
    Public Enum HiveConstants
        HKEY_LOCAL_MACHINE = RegistryHive.LocalMachine
        HKLM = HKEY_LOCAL_MACHINE
    End Enum

    Public Function ReadDWord(hive As HiveConstants, key As String, name As String, defaultValue As Integer) As Integer
        Return CInt(If(ReadValue(hive, key, name), defaultValue))
    End Function

    Public Function ReadString(hive As HiveConstants, key As String, name As String, defaultValue As String) As String
        Return CStr(If(ReadValue(hive, key, name), defaultValue))
    End Function

    Private Function ReadValue(hive As HiveConstants, key As String, name As String) As Object
        Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(CType(hive, RegistryHive), RegistryView.Default)
            Using subKey As RegistryKey = baseKey.OpenSubKey(key)
                Return subKey?.GetValue(name)
            End Using
        End Using
    End Function

End Module
