Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' A profile's media engine settings, kept in MediaEngineSettings{suffix}.xml in the profile's
''' local files folder: how many players, and each player's output device and SMX channel pair.
''' </summary>
<DataContract>
Public Class MediaEngineSettings

    Public Enum LoadProfileAppTypeEnum
        EngineHost = 0
        Playout = 1
    End Enum


    ''' <summary>
    ''' One player's output: the render device's name (empty for the default device) and the
    ''' channel pair (0 for channels 1-2).
    ''' </summary>
    <DataContract>
    Public Class PlayerOutput
        <DataMember> Public Property DeviceName As String = ""
        <DataMember> Public Property ChannelPair As Integer
    End Class

    Public Const DefaultNumberPlayers As Integer = 4

    <DataMember> Public Property ProfileName As String = ""

    <DataMember> Public Property NumberPlayers As Integer = DefaultNumberPlayers

    ''' <summary>
    ''' Where players in preview mode play (empty for the default device).
    ''' </summary>
    <DataMember> Public Property PreviewDeviceName As String = ""

    <DataMember> Public Property Players As New List(Of PlayerOutput)

    ''' <summary>
    ''' The players each content type plays on, in order; a type not listed plays on any free player.
    ''' </summary>
    <DataMember> Public Property PlayerOrders As New Dictionary(Of MediaItem.ContentTypesEnum, List(Of Integer))

    <DataMember> Public Property NewMedia As New NewMediaSettings

    <DataMember> Public Property MediaDevices As New MediaDevicesSettings

    Private _SettingsFilename As String = ""

    ''' <summary>
    ''' Reads the profile's file; a missing file gives the defaults (defaultNumberPlayers players
    ''' on the default device's channels 1-2). There are at most maxNumberPlayers players, and
    ''' Players is made as long as NumberPlayers.
    ''' </summary>
    Public Sub LoadProfile(profileName As String, settingsSuffix As String, Optional defaultNumberPlayers As Integer = DefaultNumberPlayers, Optional maxNumberPlayers As Integer = Integer.MaxValue)
        Me.ProfileName = profileName
        _SettingsFilename = Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName), $"MediaEngineSettings{settingsSuffix}.xml")
        Players.Clear()
        NumberPlayers = defaultNumberPlayers
        If File.Exists(_SettingsFilename) Then
            Dim root = XDocument.Load(_SettingsFilename).Root
            NumberPlayers = XmlFn.ReadXmlValue(root, "numberPlayers", defaultNumberPlayers)
            PreviewDeviceName = XmlFn.ReadXmlValue(root, "previewDevice", "")
            NewMedia.RecordMediaLocally = XmlFn.ReadXmlValue(root, "recordMediaLocally", False)
            NewMedia.AllowNonGlobalFormat = XmlFn.ReadXmlValue(root, "allowNonGlobalFormat", False)
            MediaDevices.RecordAudio = CShort(XmlFn.ReadXmlValue(root, "recordAudio", -1))
            MediaDevices.EditAudio = CShort(XmlFn.ReadXmlValue(root, "editAudio", -1))
            For Each element In root.Elements("player")
                Players.Add(New PlayerOutput With {.DeviceName = XmlFn.ReadXmlValue(element, "device", ""), .ChannelPair = XmlFn.ReadXmlValue(element, "channelPair", 0)})
            Next
        End If
        NumberPlayers = Math.Min(NumberPlayers, maxNumberPlayers)
        Do While Players.Count < NumberPlayers
            Players.Add(New PlayerOutput)
        Loop
    End Sub

    Public Sub SaveProfile()
        Dim root As New XElement("mediaEngineSettings",
                                 XmlFn.ToXElement(NumberPlayers, "numberPlayers"),
                                 XmlFn.ToXElement(PreviewDeviceName, "previewDevice"),
                                 XmlFn.ToXElement(NewMedia.RecordMediaLocally, "recordMediaLocally"),
                                 XmlFn.ToXElement(NewMedia.AllowNonGlobalFormat, "allowNonGlobalFormat"),
                                 XmlFn.ToXElement(CInt(MediaDevices.RecordAudio), "recordAudio"),
                                 XmlFn.ToXElement(CInt(MediaDevices.EditAudio), "editAudio"))
        For Each player In Players.Take(NumberPlayers)
            root.Add(New XElement("player", XmlFn.ToXElement(player.DeviceName, "device"), XmlFn.ToXElement(player.ChannelPair, "channelPair")))
        Next
        root.Save(_SettingsFilename)
    End Sub

End Class

''' <summary>
''' How new media is made.
''' </summary>
<DataContract>
Public Class NewMediaSettings
    ''' <summary>
    ''' Recordings are made in the temporary folder and moved to the media folder when saved.
    ''' </summary>
    <DataMember> Public Property RecordMediaLocally As Boolean
    ''' <summary>
    ''' Media may be imported in its own format rather than the database's.
    ''' </summary>
    <DataMember> Public Property AllowNonGlobalFormat As Boolean
End Class

''' <summary>
''' The devices used for making media.
''' </summary>
<DataContract>
Public Class MediaDevicesSettings
    ''' <summary>
    ''' The capture device recorders record from: its index among the capture devices, -1 for
    ''' the default device.
    ''' </summary>
    <DataMember> Public Property RecordAudio As Short = -1
    ''' <summary>
    ''' The output device the audio editor plays to: its index among the render devices, -1 for
    ''' the default device.
    ''' </summary>
    <DataMember> Public Property EditAudio As Short = -1
End Class
