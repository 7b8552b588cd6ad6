' Loads, saves and reports the playout configuration: media engine connection, directory/security
' options, mixer, smart info, hardware device connections and hardware line assignments.
' LoadSettingsFromXML reads each value by element path with a fallback default, and
' StoreSettingsIntoXML writes the same element names back after emptying each section, so both
' methods must keep identical names for a round trip. LoadLegacyProfile overwrites part of the
' same state from a registry profile after the base class has loaded its share. Each group
' instance is created once with this object and changed in place, so bindings to a group stay
' attached. FillMetricsStatistics flattens the current values into telemetry dictionaries.
Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports System.Xml.Linq
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Hardware

Public Class PlayoutSettings
	Inherits PlayoutSettingsCore

	''' <summary>
	''' Returns False without changing any state when no document is supplied. Otherwise it reads
	''' every group and rebuilds both hardware collections from scratch, so after a successful load
	''' they hold only what the document lists.
	''' </summary>
	Protected Overrides Function LoadSettingsFromXML(xDoc As XDocument) As Boolean
		If xDoc Is Nothing Then Return False

		With MediaEngineConnection
			' Each read passes a default, which is kept when the path is absent. A file without a
			' mediaEngine section therefore yields the pro player on localhost port 9191, the same
			' values the property initialisers give.
			.MediaEngineType = XmlFn.ReadSettingFromXml(xDoc, "./mediaEngine/engineType", MyriadMediaEngineCore5.MediaEngine.PlayerTypeEnum.ProPlayer)
			.RemoteEngineAddress = XmlFn.ReadSettingFromXml(xDoc, "./mediaEngine/remoteEngineAddress", "localhost:" & ModGeneral.ToInvariantString(9191))
		End With

		With Directory
			.AttemptAutoLoginOnStartup = XmlFn.ReadSettingFromXml(xDoc, "./security/attemptAutoLoginOnStartup", True)
			.AllowCustomisation = XmlFn.ReadSettingFromXml(xDoc, "./security/allowCustomisation", True)
			.OnlyLoggedInUsersCanQuit = XmlFn.ReadSettingFromXml(xDoc, "./security/onlyLoggedInUsersCanQuit", True)
			.RememberLastLoginName = XmlFn.ReadSettingFromXml(xDoc, "./security/rememberLastLoginName", False)
		End With

		With Mixer
			.MixerType = XmlFn.ReadSettingFromXml(xDoc, "./mixer/mixerType", MixerTypeEnum.None)
			.Connection = XmlFn.ReadSettingFromXml(xDoc, "./mixer/connection", "")
			With .Behaviour
				.RestorePreviewOnFaderClose = XmlFn.ReadSettingFromXml(xDoc, "./mixer/behaviour/restorePreviewOnFaderClose", True)
				.RecuePlayersOnButtonPress = XmlFn.ReadSettingFromXml(xDoc, "./mixer/behaviour/recuePlayersOnButtonPress", False)
				.RecuePreviewPlayersOnButtonPress = XmlFn.ReadSettingFromXml(xDoc, "./mixer/behaviour/recuePreviewPlayersOnButtonPress", True)
			End With
		End With

		With SmartInfo
			.AlwaysLoadInformation = XmlFn.ReadSettingFromXml(xDoc, "./smartInfo/alwaysLoadInformation", False)
			.DownloadItemInformation = XmlFn.ReadSettingFromXml(xDoc, "./smartInfo/downloadItemInformation", True)
		End With

		' Cleared before reading so that loading twice does not merge old and new devices.
		HardwareDeviceConnections.Clear()
		Dim hardwareDevicesXML = (From el In xDoc.Root.Elements("hardwareDevices").Elements("hardwareDevice")
							Select el).ToList
		If hardwareDevicesXML.Count > 0 Then
			For Each el In hardwareDevicesXML
				Dim deviceConnection As New Hardware.HardwareManagerBase.DeviceConnection

				With deviceConnection
					.ServerAddress = el...<address>.Value
					' Val returns 0 for a missing or non-numeric port, and 0 is then replaced by
					' 12542. StoreSettingsIntoXML omits the port element when it equals 12542, so
					' that default round-trips as "no port element".
					.ServerPort = CInt(Val(el...<port>.Value))
					If .ServerPort = 0 Then .ServerPort = 12542
					.DeviceReference = CInt(Val(el...<deviceReference>.Value))
					.Description = el...<description>.Value
				End With

				' The index attribute becomes the dictionary key. Each device must therefore carry
				' a distinct index.
				Dim deviceIndex = CInt(el.@index)
				Try
					' Dictionary.Add throws on a duplicate key. The exception is reported and that
					' device is skipped, so the first entry with a given index wins and loading
					' carries on.
					HardwareDeviceConnections.Add(deviceIndex, deviceConnection)
				Catch ex As Exception
					___BRDebug.ReportError($"adding the Hardware Connection {deviceConnection.ToString}", ex, False)
				End Try
			Next
		End If

		' Rebuilt from scratch like the device list. The collection is observable, so each Clear
		' and Add raises change notifications to any bound view.
		HardwareLineAssignments.Clear()
		Dim lineAssignmentsXML = (From el In xDoc.Root.Elements("hardwareLineAssignments").Elements("hardwareLineAssignment")
								  Select el).ToList
		If lineAssignmentsXML.Count > 0 Then
			For Each el In lineAssignmentsXML
				Dim assignmentType As Hardware.HardwareManagerBase.LineAssignmentTypeEnum
				' The element name of the first descendant of the assignment element selects the
				' action type. It is matched case-insensitively, so an element named showmessage
				' would parse as a ShowMessage member if one existed. An unrecognised name makes
				' that entry be skipped silently.
				Dim has = [Enum].TryParse(el.<assignment>.Descendants.First.Name.LocalName, True, assignmentType)
				If Not has Then Continue For

				' The parsed type picks the action class that the new line assignment is built
				' around. The description comes from the child element.
				Dim line As New Hardware.HardwareManagerBase.LineAssignment(Hardware.HardwareManager.GetHardwareActionClass(assignmentType)) With {.Description = el.<description>.Value}
				line.Address.AddressString = el.@address

				' The whole assignment element is handed over, so the action object receives its
				' full XML and not just the type name.
				line.Assignment.Xml = el.<assignment>.First

				HardwareLineAssignments.Add(line)
			Next
		End If

		Return True
	End Function

	''' <summary>
	''' Writes into the given element and returns False if it is Nothing. Every section is fetched
	''' or created, then emptied with RemoveAll before it is refilled, so values or entries removed
	''' in memory do not linger in the file.
	''' </summary>
	Protected Overrides Function StoreSettingsIntoXML(xml As XElement) As Boolean
		If xml Is Nothing Then Return False

		With MediaEngineConnection
			Dim mediaEngineXml = XmlFn.GetOrCreateElement(xml, "mediaEngine")
			mediaEngineXml.RemoveAll()
			mediaEngineXml.Add(XmlFn.ToXElement(.MediaEngineType, XName.Get("engineType")))
			mediaEngineXml.Add(XmlFn.ToXElement(.RemoteEngineAddress, XName.Get("remoteEngineAddress")))
		End With

		With Directory
			Dim securityXml = XmlFn.GetOrCreateElement(xml, "security")
			securityXml.RemoveAll()
			securityXml.Add(XmlFn.ToXElement(.AttemptAutoLoginOnStartup, XName.Get("attemptAutoLoginOnStartup")))
			securityXml.Add(XmlFn.ToXElement(.AllowCustomisation, XName.Get("allowCustomisation")))
			securityXml.Add(XmlFn.ToXElement(.OnlyLoggedInUsersCanQuit, XName.Get("onlyLoggedInUsersCanQuit")))
			securityXml.Add(XmlFn.ToXElement(.RememberLastLoginName, XName.Get("rememberLastLoginName")))
		End With

		With Mixer
			Dim mixerXml = XmlFn.GetOrCreateElement(xml, "mixer")
			mixerXml.RemoveAll()

			mixerXml.Add(XmlFn.ToXElement(.MixerType, XName.Get("mixerType")))
			mixerXml.Add(XmlFn.ToXElement(.Connection, XName.Get("connection")))

			Dim behaviour As New XElement("behaviour")
			behaviour.Add(XmlFn.ToXElement(Mixer.Behaviour.RestorePreviewOnFaderClose, XName.Get("restorePreviewOnFaderClose")))
			behaviour.Add(XmlFn.ToXElement(Mixer.Behaviour.RecuePlayersOnButtonPress, XName.Get("recuePlayersOnButtonPress")))
			behaviour.Add(XmlFn.ToXElement(Mixer.Behaviour.RecuePreviewPlayersOnButtonPress, XName.Get("recuePreviewPlayersOnButtonPress")))

			mixerXml.Add(behaviour)
		End With

		With SmartInfo
			Dim smartInfoXml = XmlFn.GetOrCreateElement(xml, "smartInfo")
			smartInfoXml.RemoveAll()
			' Element order differs from the load method. That is harmless, because loading looks
			' values up by path, not by position.
			smartInfoXml.Add(XmlFn.ToXElement(.DownloadItemInformation, XName.Get("downloadItemInformation")))
			smartInfoXml.Add(XmlFn.ToXElement(.AlwaysLoadInformation, XName.Get("alwaysLoadInformation")))
		End With

		With HardwareDeviceConnections
		End With
		With XmlFn.GetOrCreateElement(xml, "hardwareDevices")
			.RemoveAll()

			' One hardwareDevice element is built per dictionary entry, keyed by the index
			' attribute that LoadSettingsFromXML uses as the dictionary key. For a port of 12542
			' the embedded expression yields Nothing, so no port element is emitted. Any other
			' port, such as 5000, is written as a port element.
			For Each entry In (From kvp In HardwareDeviceConnections
							   Select <hardwareDevice index=<%= kvp.Key %>>
										  <address><%= kvp.Value.ServerAddress %></address>
										  <%= If(kvp.Value.ServerPort = 12542, Nothing, <port><%= kvp.Value.ServerPort %></port>) %>
										  <deviceReference><%= kvp.Value.DeviceReference %></deviceReference>
										  <description><%= kvp.Value.Description %></description>
									  </hardwareDevice>).ToList
				.Add(entry)
			Next
		End With

		With HardwareLineAssignments
		End With
		With XmlFn.GetOrCreateElement(xml, "hardwareLineAssignments")
			.RemoveAll()

			' Each line assignment is written with its address as an attribute, and its action XML
			' is placed under an assignment element. This mirrors the shape LoadSettingsFromXML
			' parses.
			For Each entry In (From line In HardwareLineAssignments
							   Select <hardwareLineAssignment address=<%= line.Address.AddressString %>>
										  <description><%= line.Description %></description>
										  <assignment><%= line.Assignment.Xml %></assignment>
									  </hardwareLineAssignment>).ToList
				.Add(entry)
			Next
		End With

		Return True
	End Function

	''' <summary>
	''' Imports a profile from the older registry layout under HKLM. An empty profile name returns
	''' False before any state is touched. The base class loads its own settings first, and the
	''' values read below then override the matching groups.
	''' </summary>
	Public Overrides Function LoadLegacyProfile(profile As String) As Boolean
		If profile = "" Then Return False

		Dim profileRegPath = "SOFTWARE\PrinoVik\Myriad v3\Profiles\" & profile

		MyBase.LoadLegacyProfile(profile)

		With Directory
			' Each DWord is read with a fallback used when the value is absent. Any non-zero value
			' maps to True, so a stored 2 also means enabled.
			.AttemptAutoLoginOnStartup = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKLM, profileRegPath & "\Directory", "Startup.AttemptAutoLogin", 0) <> 0

			.OnlyLoggedInUsersCanQuit = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKLM, profileRegPath & "\General", "OnlyLoggedInUsersCanQuit", 1) <> 0

			.AllowCustomisation = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKLM, profileRegPath & "\General", "AllowUsersToCustomise", 1) <> 0
		End With

		With Mixer
			' Only legacy type 1 maps to a mixer. Every other value, including a missing one
			' (default 0), leaves no mixer.
			Dim legacyMixerType = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKLM, profileRegPath & "\MixerInterface", "Type", 0)
			Select Case legacyMixerType
				Case 1
					.MixerType = MixerTypeEnum.SRM
				Case Else
					.MixerType = MixerTypeEnum.None
			End Select

			' The behaviour flags are imported only for the legacy mixer. With no mixer they keep
			' whatever values they already had.
			Select Case .MixerType
				Case MixerTypeEnum.SRM
					.Behaviour.RestorePreviewOnFaderClose = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKLM, profileRegPath & "\MixerInterface", "RestorePreviewOnFaderClose", 1) <> 0
					.Behaviour.RecuePlayersOnButtonPress = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKLM, profileRegPath & "\MixerInterface", "RecueOnButton", 0) <> 0
					.Behaviour.RecuePreviewPlayersOnButtonPress = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKLM, profileRegPath & "\MixerInterface", "RecuePreviewOnButton ", 1) <> 0
			End Select
		End With

		Return True
	End Function


#Region "Components"

#Region "Directory"

	''' <summary>
	''' Created once and never replaced; the property is read-only, so loaders update its members in
	''' place.
	''' </summary>
	Private _Directory As New PlayoutSettings.DirectorySettings
	Public ReadOnly Property Directory As PlayoutSettings.DirectorySettings
		Get
			Return _Directory
		End Get
	End Property
	''' <summary>
	''' Directory and login options. Only AllowCustomisation raises PropertyChanged, and only when
	''' its value actually changes. The other setters assign silently.
	''' </summary>
	Public Class DirectorySettings
		Implements INotifyPropertyChanged

		Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
		Protected Friend Sub NotifyPropertyChanged(propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		Private _AttemptAutoLoginOnStartup As Boolean = True
		Public Property AttemptAutoLoginOnStartup() As Boolean
			Get
				Return _AttemptAutoLoginOnStartup
			End Get
			Set(ByVal value As Boolean)
				_AttemptAutoLoginOnStartup = value
			End Set
		End Property

		Private _AllowCustomisation As Boolean = True
		Public Property AllowCustomisation() As Boolean
			Get
				Return _AllowCustomisation
			End Get
			Set(ByVal value As Boolean)
				If Not _AllowCustomisation.Equals(value) Then
					_AllowCustomisation = value
					NotifyPropertyChanged("AllowCustomisation")
				End If
			End Set
		End Property

		Private _OnlyLoggedInUsersCanQuit As Boolean = True
		Public Property OnlyLoggedInUsersCanQuit() As Boolean
			Get
				Return _OnlyLoggedInUsersCanQuit
			End Get
			Set(ByVal value As Boolean)
				_OnlyLoggedInUsersCanQuit = value
			End Set
		End Property

		Private _RememberLastLoginName As Boolean = False
		Public Property RememberLastLoginName() As Boolean
			Get
				Return _RememberLastLoginName
			End Get
			Set(ByVal value As Boolean)
				_RememberLastLoginName = value
			End Set
		End Property
	End Class

#End Region

#Region "Mixer"

	Private _Mixer As New PlayoutSettings.MixerSettings
	Public ReadOnly Property Mixer As PlayoutSettings.MixerSettings
		Get
			Return _Mixer
		End Get
	End Property
	''' <summary>
	''' Mixer selection and connection text. Behaviour is a read-only nested object whose flags are
	''' set directly by the loaders.
	''' </summary>
	Public Class MixerSettings
		Implements INotifyPropertyChanged

		Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
		Protected Friend Sub NotifyPropertyChanged(propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		Private _MixerType As MixerTypeEnum = MixerTypeEnum.None
		Public Property MixerType() As PlayoutSettings.MixerTypeEnum
			Get
				Return _MixerType
			End Get
			Set(ByVal value As PlayoutSettings.MixerTypeEnum)
				' The notification is raised only on a real change, so reassigning the same type
				' during a load does not signal listeners.
				If Not _MixerType.Equals(value) Then
					_MixerType = value
					NotifyPropertyChanged("MixerType")
				End If
			End Set
		End Property
		Private _Behaviour As New MixerInterface.BehaviourSettings
		Public ReadOnly Property Behaviour As MixerInterface.BehaviourSettings
			Get
				Return _Behaviour
			End Get
		End Property

		''' <summary>
		''' Free-form connection text, empty by default and when the file has no connection element.
		''' </summary>
		Public Property Connection() As String = ""

	End Class

	''' <summary>
	''' Explicit numeric values. The legacy registry import produces only None or SRM (value 1).
	''' </summary>
	Public Enum MixerTypeEnum
		None = 0
		<ComponentModel.Description("GaldeLio SRM v1/v2")> SRM = 1
		<ComponentModel.Description("AEQ Capitol/ForumIP")> AEQ = 11
		<ComponentModel.Description("D&R Airlite/Webstation")> DR = 21
	End Enum

#End Region

#Region "Media Engine"

	Private _MediaEngineConnection As New PlayoutSettings.MediaEngineConnectionSettings
	Public ReadOnly Property MediaEngineConnection As PlayoutSettings.MediaEngineConnectionSettings
		Get
			Return _MediaEngineConnection
		End Get
	End Property
	Public Class MediaEngineConnectionSettings
		Implements INotifyPropertyChanged

		Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
		Protected Friend Sub NotifyPropertyChanged(propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		Private _MediaEngineType As MyriadMediaEngineCore5.MediaEngine.PlayerTypeEnum = MyriadMediaEngineCore5.MediaEngine.PlayerTypeEnum.ProPlayer
		Public Property MediaEngineType() As MyriadMediaEngineCore5.MediaEngine.PlayerTypeEnum
			Get
				Return _MediaEngineType
			End Get
			Set(ByVal value As MyriadMediaEngineCore5.MediaEngine.PlayerTypeEnum)
				If Not _MediaEngineType.Equals(value) Then
					_MediaEngineType = value
					NotifyPropertyChanged("MediaEngineType")
				End If
			End Set
		End Property

		''' <summary>
		''' The same default as the one LoadSettingsFromXML falls back to, so a new object and one
		''' loaded from an empty document agree.
		''' </summary>
		Public Property RemoteEngineAddress As String = "localhost:" & ModGeneral.ToInvariantString(9191)

	End Class

#End Region

#Region "Hardware"

	Private _HardwareDeviceConnections As Dictionary(Of Integer, Hardware.HardwareManagerBase.DeviceConnection)
	''' <summary>
	''' The setter is private and used only by the constructor, so callers change the dictionary's
	''' contents, not the instance. The setter raises the inherited NotifyPropertyChanged when the
	''' reference is first set or replaced.
	''' </summary>
	Public Property HardwareDeviceConnections() As Dictionary(Of Integer, Hardware.HardwareManagerBase.DeviceConnection)
		Get
			Return _HardwareDeviceConnections
		End Get
		Private Set(ByVal value As Dictionary(Of Integer, Hardware.HardwareManagerBase.DeviceConnection))
			If _HardwareDeviceConnections Is Nothing OrElse Not _HardwareDeviceConnections.Equals(value) Then
				_HardwareDeviceConnections = value
				NotifyPropertyChanged("HardwareDeviceConnections")
			End If
		End Set
	End Property
	Private _HardwareLineAssignments As Collections.ObjectModel.ObservableCollection(Of Hardware.HardwareManagerBase.LineAssignment)
	Public Property HardwareLineAssignments() As Collections.ObjectModel.ObservableCollection(Of Hardware.HardwareManagerBase.LineAssignment)
		Get
			Return _HardwareLineAssignments
		End Get
		Private Set(ByVal value As Collections.ObjectModel.ObservableCollection(Of Hardware.HardwareManagerBase.LineAssignment))
			If _HardwareLineAssignments Is Nothing OrElse Not _HardwareLineAssignments.Equals(value) Then
				_HardwareLineAssignments = value
				NotifyPropertyChanged("HardwareLineAssignments")
			End If
		End Set
	End Property
	''' <summary>
	''' Creates both hardware collections so they are never Nothing when the loaders call Clear on
	''' them.
	''' </summary>
	Public Sub New()
		HardwareDeviceConnections = New Dictionary(Of Integer, Hardware.HardwareManagerBase.DeviceConnection)
		HardwareLineAssignments = New Collections.ObjectModel.ObservableCollection(Of Hardware.HardwareManagerBase.LineAssignment)
	End Sub

#End Region

#Region "SmartInfo"

	Private _SmartInfo As New PlayoutSettings.SmartInfoSettings
	Public ReadOnly Property SmartInfo As PlayoutSettings.SmartInfoSettings
		Get
			Return _SmartInfo
		End Get
	End Property
	''' <summary>
	''' Item-information options. Both setters notify only on an actual change.
	''' </summary>
	Public Class SmartInfoSettings
		Implements INotifyPropertyChanged

		Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
		Protected Friend Sub NotifyPropertyChanged(propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		Private _DownloadItemInformation As Boolean = True
		Public Property DownloadItemInformation() As Boolean
			Get
				Return _DownloadItemInformation
			End Get
			Set(ByVal value As Boolean)
				If Not _DownloadItemInformation.Equals(value) Then
					_DownloadItemInformation = value
					NotifyPropertyChanged("DownloadItemInformation")
				End If
			End Set
		End Property

		Private _AlwaysLoadInformation As Boolean = False
		Public Property AlwaysLoadInformation() As Boolean
			Get
				Return _AlwaysLoadInformation
			End Get
			Set(ByVal value As Boolean)
				If Not _AlwaysLoadInformation.Equals(value) Then
					_AlwaysLoadInformation = value
					NotifyPropertyChanged("AlwaysLoadInformation")
				End If
			End Set
		End Property

	End Class

#End Region

#End Region

	''' <summary>
	''' Adds one entry per setting to the caller's dictionaries. Dictionary.Add throws on an
	''' existing key, so both dictionaries must not already contain these keys, and a second call
	''' with the same dictionaries fails.
	''' </summary>
	Public Sub FillMetricsStatistics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
		With Mixer
			props.Add("mixer.mixerType", Mixer.MixerType.ToString)
			' In VB, CInt(True) is -1, so negating it records 1 for True and 0 for False. For
			' example, RecuePlayersOnButtonPress = True gives -(-1) = 1.
			metrics.Add("mixer.RecuePlayersOnButtonPress", -CInt(.Behaviour.RecuePlayersOnButtonPress))
			metrics.Add("mixer.RecuePreviewPlayersOnButtonPress", -CInt(.Behaviour.RecuePreviewPlayersOnButtonPress))
			metrics.Add("mixer.RestorePreviewOnFaderClose", -CInt(.Behaviour.RestorePreviewOnFaderClose))
		End With
		With SmartInfo
			metrics.Add("smartInfo.DownloadItemInformation", -CInt(.DownloadItemInformation))
			metrics.Add("smartInfo.AlwaysLoadInformation", -CInt(.AlwaysLoadInformation))
		End With

		With Directory
			metrics.Add("directory.RememberLastLoginName", -CInt(.RememberLastLoginName))
			metrics.Add("directory.AllowCustomisation", -CInt(.AllowCustomisation))
			metrics.Add("directory.AttemptAutoLoginOnStartup", -CInt(.AttemptAutoLoginOnStartup))
			metrics.Add("directory.OnlyLoggedInUsersCanQuit", -CInt(.OnlyLoggedInUsersCanQuit))
		End With

		With Connections
			metrics.Add("connections.XKeysSupportEnabled", -CInt(.XKeysSupportEnabled))
			' The safety mode is recorded as a string property rather than a numeric metric.
			props.Add("connections.XKeysButtonSafetyMode", CStr(.XKeysButtonSafetyMode))
			metrics.Add("connections.XKeysShowEmptyFavourites", -CInt(.XKeysShowEmptyFavourites))

			metrics.Add("connections.CmdProcessorTcpListenerEnabled", -CInt(.CmdProcessorTcpListenerEnabled))
			metrics.Add("connections.CmdProcessorUdpListenerEnabled", -CInt(.CmdProcessorUdpListenerEnabled))
			metrics.Add("connections.CmdProcessorSerialPortEnabled", -CInt(.CmdProcessorSerialPortEnabled))

			metrics.Add("connections.ServiceHostHttpEnabled", -CInt(.ServiceHostHttpEnabled))
			metrics.Add("connections.ServiceHostNetTcpEnabled", -CInt(.ServiceHostNetTcpEnabled))
		End With

		With Keyboard
			metrics.Add("keyboard.UseLegacyPlayerShortcuts", -CInt(.UseLegacyPlayerShortcuts))
		End With

		With Logging
			metrics.Add("logging.LogGoPressesInDirectory", -CInt(.LogGoPressesInDirectory))
		End With

		With Startup
			' NameOf produces the key "Startup.AutoOpenDatabase". Unlike the lower-case prefixes
			' above, this prefix is capitalised.
			metrics.Add($"{NameOf(Startup)}.{NameOf(Startup.AutoOpenDatabase)}", -CInt(.AutoOpenDatabase))
			metrics.Add($"{NameOf(Startup)}.{NameOf(Startup.AutoOpenStation)}", CInt(.AutoOpenStation))
			metrics.Add($"{NameOf(Startup)}.{NameOf(Startup.InitialStationId)}", CInt(.InitialStationId))
		End With

		With MultiStation
			metrics.Add($"{NameOf(MultiStation)}.Enabled", -CInt(MultiStationEnabled))
			' The station count is stored directly as a numeric metric, so 3 configured stations
			' give 3.0.
			metrics.Add($"{NameOf(MultiStation)}.StationsCount", .Stations.Count)
		End With
	End Sub

End Class
