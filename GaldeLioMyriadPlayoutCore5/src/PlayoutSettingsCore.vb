Imports System.ComponentModel
Imports System.IO
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' A profile's playout settings, kept in PlayoutSettings.xml in the profile's folder. This class
''' reads and writes its own sections (startup, multiStation, connections, keyboard, logging,
''' onAirControl, audioEditor) under the root element; the program's settings class adds its sections through
''' LoadSettingsFromXML and StoreSettingsIntoXML. A profile without the file is imported from the
''' legacy registry profile (LoadLegacyProfile).
''' </summary>
Public MustInherit Class PlayoutSettingsCore
    Implements INotifyPropertyChanged

    Public Const SettingsFileName As String = "PlayoutSettings.xml"

    ''' <summary>
    ''' Which station is opened at start when the command line names none.
    ''' </summary>
    Public Enum OpenOnStartupEnum
        DoNotOpen = 0
        OnlyOpenThisStation = 1
    End Enum

    ''' <summary>
    ''' How the keypads' dangerous buttons (eject, record, stop) act: Standard asks for a hold to
    ''' confirm, AllSafetyOff leaves them out.
    ''' </summary>
    Public Enum ButtonsSafetyModeEnum
        Standard = 0
        AllSafetyOff = 1
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "Program state"

    ''' <summary>
    ''' Where the program keeps, for its next start, whether the QAE was running and which profile
    ''' it used: PlayoutState.xml beside the profiles.
    ''' </summary>
    Private Shared ReadOnly Property StateFile As String
        Get
            Return Path.Combine(Profiles.ProfilesDirectory, "PlayoutState.xml")
        End Get
    End Property

    Private Shared Function ReadState(Of T)(name As String, defaultValue As T) As T
        If Not File.Exists(StateFile) Then Return defaultValue
        Return XmlFn.ReadXmlValue(XElement.Load(StateFile), name, defaultValue)
    End Function

    Private Shared Sub WriteState(Of T)(name As String, value As T)
        Directory.CreateDirectory(Profiles.ProfilesDirectory)
        Dim state = If(File.Exists(StateFile), XElement.Load(StateFile), New XElement("playoutState"))
        state.Element(name)?.Remove()
        state.Add(XmlFn.ToXElement(value, name))
        state.Save(StateFile)
    End Sub

    ''' <summary>
    ''' Whether the QAE was running when the program last stopped, so a restart can carry on.
    ''' </summary>
    Public Shared Property LastQaeWasRunning As Boolean
        Get
            Return ReadState("lastQaeWasRunning", False)
        End Get
        Set(value As Boolean)
            WriteState("lastQaeWasRunning", value)
        End Set
    End Property

    Public Shared Property LastProfile As String
        Get
            Return ReadState("lastProfile", "")
        End Get
        Set(value As String)
            WriteState("lastProfile", value)
        End Set
    End Property

#End Region

#Region "Settings"

    Private _ProfileName As String = ""
    Public ReadOnly Property ProfileName As String
        Get
            Return _ProfileName
        End Get
    End Property

    ''' <summary>
    ''' This installation's own id, made the first time and kept in the file.
    ''' </summary>
    Public Property Guid As Guid = System.Guid.NewGuid()

    Public Property LastDatabase As String = ""

    Public Property LastStationId As Integer = -1

    Private _MultiStationEnabled As Boolean
    ''' <summary>
    ''' The stations of MultiStation are opened at start, each in a QAE of its own.
    ''' </summary>
    Public Property MultiStationEnabled As Boolean
        Get
            Return _MultiStationEnabled
        End Get
        Set(value As Boolean)
            If _MultiStationEnabled <> value Then
                _MultiStationEnabled = value
                NotifyPropertyChanged("MultiStationEnabled")
            End If
        End Set
    End Property

    Public Class StartupSettings
        Public Property AutoOpenDatabase As Boolean
        Public Property InitialDatabase As String = ""
        Public Property AutoOpenStation As OpenOnStartupEnum = OpenOnStartupEnum.DoNotOpen
        Public Property InitialStationId As Integer
    End Class

    Public ReadOnly Property Startup As New StartupSettings

    Public Class MultiStationModeSettings
        Public ReadOnly Property Stations As New List(Of MultiStation.MultiStationSettings)
    End Class

    Public ReadOnly Property MultiStation As New MultiStationModeSettings

    Public ReadOnly Property Connections As New ConnectionSettings

    Public Class KeyboardSettings
        ''' <summary>
        ''' The players answer the keys of earlier versions.
        ''' </summary>
        Public Property UseLegacyPlayerShortcuts As Boolean
    End Class

    Public ReadOnly Property Keyboard As New KeyboardSettings

    Public Class LoggingSettings
        ''' <summary>
        ''' Each GO press is recorded in the directory's event log.
        ''' </summary>
        Public Property LogGoPressesInDirectory As Boolean
    End Class

    Public ReadOnly Property Logging As New LoggingSettings

    ''' <summary>
    ''' How the program takes on-air control of the stations it opens (OnAirControl.ControlMode
    ''' and LockLevel), and whether it takes it when a log starts.
    ''' </summary>
    Public Class OnAirControlSettings
        Public Property ControlMode As GaldeLio.MyriadDatabaseCore5.OnAirControl.ControlModeEnum = GaldeLio.MyriadDatabaseCore5.OnAirControl.ControlModeEnum.Off
        Public Property LockLevel As Integer
        Public Property TakeAtLogStart As Boolean
    End Class

    Public ReadOnly Property OnAirControl As New OnAirControlSettings

    ''' <summary>
    ''' The external audio editor the media editor opens items in, at which process priority, and
    ''' the folder for temporary audio files (else the system's).
    ''' </summary>
    Public Class AudioEditorSettings
        Public Property IsEnabled As Boolean
        Public Property EditorFilename As String = ""
        Public Property PriorityClass As ProcessPriorityClass = ProcessPriorityClass.Normal
        Public Property UseTemporaryFilesPath As Boolean
        Public Property TemporaryFilesPath As String = ""
    End Class

    Public ReadOnly Property AudioEditor As New AudioEditorSettings

#End Region

#Region "Load and save"

    Private ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(_ProfileName), SettingsFileName)
        End Get
    End Property

    ''' <summary>
    ''' Reads the profile's file; without one, imports the legacy profile of that name and saves
    ''' it as the file. The file is read on every call, so reload has nothing more to do. False
    ''' when the file can't be read or the import fails.
    ''' </summary>
    Public Function LoadProfile(profileName As String, reload As Boolean) As Boolean
        EnterMethod2(DebugMode.Normal, profileName)
        _ProfileName = profileName
        NotifyPropertyChanged("ProfileName")
        If Not File.Exists(SettingsFile) Then
            Dim imported = LoadLegacyProfile(profileName)
            If imported Then SaveProfile()
            ExitMethod2(DebugMode.Normal, $"no file, legacy import {imported}")
            Return imported
        End If

        Dim xDoc As XDocument
        Try
            xDoc = XDocument.Load(SettingsFile)
        Catch ex As Xml.XmlException
            ReportError($"loading the playout settings of profile '{profileName}'", ex, False)
            ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try

        Guid = XmlFn.ReadSettingFromXml(xDoc, "./guid", Guid)
        LastDatabase = XmlFn.ReadSettingFromXml(xDoc, "./lastDatabase", LastDatabase)
        LastStationId = XmlFn.ReadSettingFromXml(xDoc, "./lastStationId", LastStationId)
        With Startup
            .AutoOpenDatabase = XmlFn.ReadSettingFromXml(xDoc, "./startup/autoOpenDatabase", .AutoOpenDatabase)
            .InitialDatabase = XmlFn.ReadSettingFromXml(xDoc, "./startup/initialDatabase", .InitialDatabase)
            .AutoOpenStation = XmlFn.ReadSettingFromXml(xDoc, "./startup/autoOpenStation", .AutoOpenStation)
            .InitialStationId = XmlFn.ReadSettingFromXml(xDoc, "./startup/initialStationId", .InitialStationId)
        End With
        MultiStationEnabled = XmlFn.ReadSettingFromXml(xDoc, "./multiStation/enabled", MultiStationEnabled)
        MultiStation.Stations.Clear()
        For Each station In xDoc.Root.Elements("multiStation").Elements("station")
            MultiStation.Stations.Add(New MultiStation.MultiStationSettings With {
                .StationId = XmlFn.ReadSettingFromXml(station, "./stationId", 0),
                .MediaEngineMode = XmlFn.ReadSettingFromXml(station, "./mediaEngineMode", GaldeLio.MyriadPlayoutCore5.MultiStation.MediaEngineModeEnum.Shared)})
        Next
        Connections.LoadFromXml(xDoc)
        Keyboard.UseLegacyPlayerShortcuts = XmlFn.ReadSettingFromXml(xDoc, "./keyboard/useLegacyPlayerShortcuts", Keyboard.UseLegacyPlayerShortcuts)
        Logging.LogGoPressesInDirectory = XmlFn.ReadSettingFromXml(xDoc, "./logging/logGoPressesInDirectory", Logging.LogGoPressesInDirectory)
        With OnAirControl
            .ControlMode = XmlFn.ReadSettingFromXml(xDoc, "./onAirControl/controlMode", .ControlMode)
            .LockLevel = XmlFn.ReadSettingFromXml(xDoc, "./onAirControl/lockLevel", .LockLevel)
            .TakeAtLogStart = XmlFn.ReadSettingFromXml(xDoc, "./onAirControl/takeAtLogStart", .TakeAtLogStart)
        End With
        With AudioEditor
            .IsEnabled = XmlFn.ReadSettingFromXml(xDoc, "./audioEditor/isEnabled", .IsEnabled)
            .EditorFilename = XmlFn.ReadSettingFromXml(xDoc, "./audioEditor/editorFilename", .EditorFilename)
            .PriorityClass = XmlFn.ReadSettingFromXml(xDoc, "./audioEditor/priorityClass", .PriorityClass)
            .UseTemporaryFilesPath = XmlFn.ReadSettingFromXml(xDoc, "./audioEditor/useTemporaryFilesPath", .UseTemporaryFilesPath)
            .TemporaryFilesPath = XmlFn.ReadSettingFromXml(xDoc, "./audioEditor/temporaryFilesPath", .TemporaryFilesPath)
        End With

        Dim loaded = LoadSettingsFromXML(xDoc)
        ExitMethod2(DebugMode.Normal, $"loaded {loaded}")
        Return loaded
    End Function

    ''' <summary>
    ''' Writes the settings to the profile's file. False (and reported) when it can't.
    ''' </summary>
    Public Function SaveProfile() As Boolean
        EnterMethod2(DebugMode.Normal, _ProfileName)
        Dim root As New XElement("playoutSettings",
                                 XmlFn.ToXElement(Guid, "guid"),
                                 XmlFn.ToXElement(LastDatabase, "lastDatabase"),
                                 XmlFn.ToXElement(LastStationId, "lastStationId"),
                                 New XElement("startup",
                                              XmlFn.ToXElement(Startup.AutoOpenDatabase, "autoOpenDatabase"),
                                              XmlFn.ToXElement(Startup.InitialDatabase, "initialDatabase"),
                                              XmlFn.ToXElement(Startup.AutoOpenStation, "autoOpenStation"),
                                              XmlFn.ToXElement(Startup.InitialStationId, "initialStationId")),
                                 New XElement("multiStation",
                                              XmlFn.ToXElement(MultiStationEnabled, "enabled"),
                                              MultiStation.Stations.Select(Function(s) New XElement("station",
                                                                                                   XmlFn.ToXElement(s.StationId, "stationId"),
                                                                                                   XmlFn.ToXElement(s.MediaEngineMode, "mediaEngineMode")))),
                                 Connections.StoreIntoXml(),
                                 New XElement("keyboard", XmlFn.ToXElement(Keyboard.UseLegacyPlayerShortcuts, "useLegacyPlayerShortcuts")),
                                 New XElement("logging", XmlFn.ToXElement(Logging.LogGoPressesInDirectory, "logGoPressesInDirectory")),
                                 New XElement("onAirControl",
                                              XmlFn.ToXElement(OnAirControl.ControlMode, "controlMode"),
                                              XmlFn.ToXElement(OnAirControl.LockLevel, "lockLevel"),
                                              XmlFn.ToXElement(OnAirControl.TakeAtLogStart, "takeAtLogStart")),
                                 New XElement("audioEditor",
                                              XmlFn.ToXElement(AudioEditor.IsEnabled, "isEnabled"),
                                              XmlFn.ToXElement(AudioEditor.EditorFilename, "editorFilename"),
                                              XmlFn.ToXElement(AudioEditor.PriorityClass, "priorityClass"),
                                              XmlFn.ToXElement(AudioEditor.UseTemporaryFilesPath, "useTemporaryFilesPath"),
                                              XmlFn.ToXElement(AudioEditor.TemporaryFilesPath, "temporaryFilesPath")))
        If Not StoreSettingsIntoXML(root) Then
            ExitMethod2(DebugMode.Normal, "not stored")
            Return False
        End If
        Try
            root.Save(SettingsFile)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ReportError($"saving the playout settings of profile '{_ProfileName}'", ex, False)
            ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try
        ExitMethod2(DebugMode.Normal, "saved")
        Return True
    End Function

    ''' <summary>
    ''' The program's settings from the settings XML (the root element holds the sections).
    ''' </summary>
    Protected MustOverride Function LoadSettingsFromXML(xDoc As XDocument) As Boolean

    ''' <summary>
    ''' The program's settings into the root element of the settings XML.
    ''' </summary>
    Protected MustOverride Function StoreSettingsIntoXML(xml As XElement) As Boolean

    ''' <summary>
    ''' Imports the settings of a profile of Myriad v3/v4, kept in the registry under
    ''' "SOFTWARE\PrinoVik\Myriad v3\Profiles\{profile}". The settings of this class have no
    ''' counterpart there and keep their values; the program's settings class reads its own. False
    ''' when no profile is named.
    ''' </summary>
    Public Overridable Function LoadLegacyProfile(profile As String) As Boolean
        Return profile > ""
    End Function

#End Region

End Class
