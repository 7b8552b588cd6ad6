Imports System.Threading
Imports System.Windows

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
    ''' flag and flag2, which change nothing here.
    ''' </summary>
    Public Function CheckDirectoryIsValid(path As String, flag As Boolean, Optional flag2 As Boolean = True) As CheckDirectoryResultsEnum
        If String.IsNullOrWhiteSpace(path) Then Return CheckDirectoryResultsEnum.IsEmpty
        Dim fromRoot As Boolean = If(IO.Path.DirectorySeparatorChar = "\"c,
                                     path.StartsWith("\\") OrElse Text.RegularExpressions.Regex.IsMatch(path, "^[A-Za-z]:\\"),
                                     path.StartsWith(IO.Path.DirectorySeparatorChar))
        If Not fromRoot OrElse path.IndexOfAny(IO.Path.GetInvalidPathChars()) >= 0 OrElse IO.File.Exists(path) Then Return CheckDirectoryResultsEnum.InvalidPath
        Return If(IO.Directory.Exists(path), CheckDirectoryResultsEnum.Valid, CheckDirectoryResultsEnum.ValidButMissing)
    End Function

    ''' <summary>
    ''' The folder of the files that a profile keeps on this computer:
    ''' &lt;CommonApplicationData&gt;/GaldeLio/Local Files/&lt;profileName&gt;. It is not created here.
    ''' </summary>
    Public Function GetLocalFilesDirectory(profileName As String) As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Local Files", profileName)
    End Function

    ''' <summary>
    ''' True when the drive of the temporary folder (the system drive on Windows) has at least
    ''' requiredBytes free; otherwise the shortfall is reported (to the log only when silent).
    ''' </summary>
    Public Function CheckAvailableSystemDiskSpace(requiredBytes As Long, silent As Boolean) As Boolean
        Dim drive As New IO.DriveInfo(IO.Path.GetPathRoot(IO.Path.GetTempPath()))
        If drive.AvailableFreeSpace >= requiredBytes Then Return True
        ReportError($"checking the free space on '{drive.Name}'", $"{drive.AvailableFreeSpace} bytes free, {requiredBytes} needed", silent)
        Return False
    End Function

    ''' <summary>
    ''' Marks the file as temporary, so the system may keep it in memory rather than write it.
    ''' </summary>
    Public Sub SetTemporaryFileAttribute(fileName As String)
        IO.File.SetAttributes(fileName, IO.File.GetAttributes(fileName) Or IO.FileAttributes.Temporary)
    End Sub

    ''' <summary>
    ''' Marks the file as kept again (the reverse of SetTemporaryFileAttribute).
    ''' </summary>
    Public Sub ClearTemporaryFileAttribute(fileName As String)
        IO.File.SetAttributes(fileName, IO.File.GetAttributes(fileName) And Not IO.FileAttributes.Temporary)
    End Sub

    Private _InstanceMutex As Mutex

    ''' <summary>
    ''' The title of the running program (its AssemblyTitle, else its name).
    ''' </summary>
    Public Function GetApplicationTitle() As String
        Dim assembly = If(Reflection.Assembly.GetEntryAssembly(), Reflection.Assembly.GetExecutingAssembly())
        Dim info As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(assembly)
        Return If(String.IsNullOrEmpty(info.Title), info.AssemblyName, info.Title)
    End Function

    ''' <summary>
    ''' True when the Visual C++ 2015 runtime that the named native library needs is installed;
    ''' otherwise the user is told to install it (unless there is no Windows registry to ask, as
    ''' on other systems, where the check passes) and False is returned.
    ''' </summary>
    Public Function CheckAndPromptForVS2015Runtimes(dllName As String) As Boolean
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return True
        Dim key = $"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\VisualStudio\14.0\VC\Runtimes\{If(Environment.Is64BitProcess, "x64", "x86")}"
        If CInt(If(Microsoft.Win32.Registry.GetValue(key, "Installed", 0), 0)) = 1 Then Return True
        MessageBox.Show($"{dllName} needs the Microsoft Visual C++ 2015 runtime, which is not installed. Please install it and start {GetApplicationTitle()} again.",
                        GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Error)
        Return False
    End Function

    ''' <summary>
    ''' True when another copy of this program is running on this computer (it then says so,
    ''' unless silent). The first copy holds a named mutex until it ends.
    ''' </summary>
    Public Function IsApplicationAlreadyRunning(silent As Boolean) As Boolean
        Dim createdNew As Boolean
        _InstanceMutex = New Mutex(True, "Global\" & GetApplicationTitle().Replace("\", "_"), createdNew)
        If createdNew Then Return False
        If Not silent Then
            MessageBox.Show($"{GetApplicationTitle()} is already running.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        End If
        Return True
    End Function

End Module
