' Holds the settings of an audio level monitor: caption, meter scale and thresholds, audio source,
' silence timing, a sharing port, e-mail notification details and a program and URL for the start
' and end of silence. Most setters raise PropertyChanged only on a real change, and some adjust
' the value or a partner property first. GetXml writes the whole state into one namespaced XML
' tree, and SetXml reads such a tree back, taking fallbacks from a freshly constructed instance.
' ShowSettings runs a modal window seeded with XML and hands back the edited settings as XML, or
' Nothing on cancel.
Imports System.ComponentModel
Imports System.Windows
Imports System.Xml.Serialization
Imports GaldeLio.Common5.Email
Imports GaldeLio.Common5.Logging
Imports <xmlns:ams="http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings">

''' <summary>
''' The serializer attributes give the root element name and namespace, which match the ams:
''' literals that GetXml builds and SetXml reads with LINQ to XML.
''' </summary>
<Serializable(), XmlType(AnonymousType:=True),
    XmlRoot([Namespace]:="http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings", IsNullable:=False, ElementName:="audioMonitorSettings")>
Public Class AudioMonitorSettings
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' These two auto-properties get their defaults here rather than from backing fields; SetXml
    ''' relies on a new instance for its fallbacks, so a change here changes what a missing element
    ''' reads back as.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        LevelUpdateInterval = TimeSpan.FromMilliseconds(100)
        SilenceThreshold = 5
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Passing Nothing as the name, as both SetXml methods do, tells bound listeners to refresh
    ''' every property at once.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    Private _DefaultCaption As String = "My Station Name"

    Public Property DefaultCaption As String
        Get
            Return _DefaultCaption
        End Get
        Set

            ' The Is Nothing test avoids calling Equals on a null field; when the field is set and
            ' Value equals it, nothing is assigned and no event is raised.
            If (_DefaultCaption Is Nothing OrElse Not _DefaultCaption.Equals(Value)) Then
                _DefaultCaption = Value

                ' With a local audio device the reported caption follows the default caption, so
                ' ConnectionCaption stays the same whichever of the two it picks.
                If Source.SourceType = AudioMonitorSource.SourceTypeEnum.LocalAudioDevice Then
                    ReportedConnectionCaption = Value
                End If

                NotifyPropertyChanged("DefaultCaption")
                ' ConnectionCaption has no setter, so each property it reads from must raise its
                ' change itself, as this setter and the two below do.
                NotifyPropertyChanged("ConnectionCaption")
            End If

        End Set
    End Property


    Private _ReportedConnectionCaption As String = ""

    ''' <summary>
    ''' The setter is Friend, so code outside this assembly can read the reported caption but not
    ''' set it.
    ''' </summary>
    Public Property ReportedConnectionCaption As String
        Get
            Return _ReportedConnectionCaption
        End Get
        Friend Set

            If (_ReportedConnectionCaption Is Nothing OrElse Not _ReportedConnectionCaption.Equals(Value)) Then
                _ReportedConnectionCaption = Value
                NotifyPropertyChanged("ReportedConnectionCaption")
                NotifyPropertyChanged("ConnectionCaption")
            End If

        End Set
    End Property

    Private _AlwaysShowDefaultCaption As Boolean = False

    Public Property AlwaysShowDefaultCaption As Boolean
        Get
            Return _AlwaysShowDefaultCaption
        End Get
        Set

            If (_AlwaysShowDefaultCaption.Equals(Value) = False) Then
                _AlwaysShowDefaultCaption = Value

                NotifyPropertyChanged("AlwaysShowDefaultCaption")
                NotifyPropertyChanged("ConnectionCaption")
            End If
        End Set
    End Property


    Public ReadOnly Property ConnectionCaption As String
        Get

            ' Example: AlwaysShowDefaultCaption False and a reported caption of "" or spaces gives
            ' "<Unknown>"; Trim turns Nothing into "", so a Nothing caption gives "<Unknown>" too.
            Dim result = If(_AlwaysShowDefaultCaption, _DefaultCaption, _ReportedConnectionCaption)

            If (Trim(result) = "") Then
                result = "<Unknown>"
            End If

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Created once and exposed read-only; SetXml changes its members in place instead of replacing
    ''' it, so references held by bindings stay valid.
    ''' </summary>
    Private _Source As AudioMonitorSource = New AudioMonitorSource

    Public ReadOnly Property Source As AudioMonitorSource
        Get
            Return _Source
        End Get
    End Property

    ''' <summary>
    ''' This, SilenceThreshold, UseBlinkDevice and the two URL properties are auto-properties that
    ''' raise no event on their own; SetXml's closing all-properties notification is what updates
    ''' the UI after a load.
    ''' </summary>
    Public Property LevelUpdateInterval As TimeSpan

    Public Property SilenceThreshold As Double

    Private _SilenceLengthStart As TimeSpan = TimeSpan.FromSeconds(8)

    Public Property SilenceLengthStart As TimeSpan
        Get
            Return _SilenceLengthStart
        End Get
        Set
            ' Value goes through Max with one second before the comparison, so an adjusted value
            ' that equals the stored one raises no event.
            Value = Max(Value, TimeSpan.FromSeconds(1))
            If (_SilenceLengthStart.Equals(Value) = False) Then
                _SilenceLengthStart = Value
                NotifyPropertyChanged("SilenceLengthStart")
            End If
        End Set
    End Property

    Private _SilenceLengthEnd As TimeSpan = TimeSpan.FromSeconds(2)

    Public Property SilenceLengthEnd As TimeSpan
        Get
            Return _SilenceLengthEnd
        End Get
        Set
            ' Uses the same one-second Max as SilenceLengthStart; no order between start and end
            ' lengths is enforced.
            Value = Max(Value, TimeSpan.FromSeconds(1))
            If (_SilenceLengthEnd.Equals(Value) = False) Then
                _SilenceLengthEnd = Value
                NotifyPropertyChanged("SilenceLengthEnd")
            End If
        End Set
    End Property


    Private _MinimumDisplayLevel As Double = 40

    Public Property MinimumDisplayLevel As Double
        Get
            Return _MinimumDisplayLevel
        End Get
        Set
            ' The value is passed through ToRange with 0 and 95 before use; the upper limit of 95
            ' sits below the maximum's upper limit of 100, which leaves room for the one-step gap
            ' kept below.
            Value = ToRange(Value, 0, 95)
            If (_MinimumDisplayLevel.Equals(Value) = False) Then
                _MinimumDisplayLevel = Value
                ' The field is already updated, so the nested MaximumDisplayLevel setter sees the
                ' new minimum and does not push back. Example: with a maximum of 50, setting the
                ' minimum to 60 makes the maximum 61; that setter finds 61 above 60 and stops. The
                ' nested notification fires before this one.
                If (_MinimumDisplayLevel >= _MaximumDisplayLevel) Then
                    MaximumDisplayLevel = _MinimumDisplayLevel + 1
                End If
                NotifyPropertyChanged("MinimumDisplayLevel")
            End If
        End Set
    End Property


    Private _MaximumDisplayLevel As Double = 100

    Public Property MaximumDisplayLevel As Double
        Get
            Return _MaximumDisplayLevel
        End Get
        Set
            Value = ToRange(Value, 5, 100)
            If (_MaximumDisplayLevel.Equals(Value) = False) Then
                _MaximumDisplayLevel = Value
                ' Mirrors the minimum setter: with a minimum of 40, setting the maximum to 30
                ' makes the minimum 29, and the nested setter finds 29 below 30 and stops.
                If (_MaximumDisplayLevel <= _MinimumDisplayLevel) Then
                    MinimumDisplayLevel = _MaximumDisplayLevel - 1
                End If
                NotifyPropertyChanged("MaximumDisplayLevel")
            End If
        End Set
    End Property


    Private _WarningThreshold As Double = 45

    Public Property WarningThreshold As Double
        Get
            Return _WarningThreshold
        End Get
        Set
            ' No range is applied and no order against DangerThreshold is enforced; any Double is
            ' stored as given.
            If (_WarningThreshold.Equals(Value) = False) Then
                _WarningThreshold = Value
                NotifyPropertyChanged("WarningThreshold")
            End If
        End Set
    End Property

    Private _DangerThreshold As Double = 60

    Public Property DangerThreshold As Double
        Get
            Return _DangerThreshold
        End Get
        Set
            If (_DangerThreshold.Equals(Value) = False) Then
                _DangerThreshold = Value
                NotifyPropertyChanged("DangerThreshold")
            End If
        End Set
    End Property


    Private _UseShareTcpPort As Boolean = True

    Public Property UseShareTcpPort As Boolean
        Get
            Return _UseShareTcpPort
        End Get
        Set
            If (_UseShareTcpPort.Equals(Value) = False) Then
                _UseShareTcpPort = Value
                NotifyPropertyChanged("UseShareTcpPort")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Int16 holds at most 32767, so a port number above that cannot be stored here, and SetXml
    ''' reads this element as Int16 as well.
    ''' </summary>
    Private _ShareTcpPort As Int16 = 6991

    Public Property ShareTcpPort As Int16
        Get
            Return _ShareTcpPort
        End Get
        Set
            If (_ShareTcpPort.Equals(Value) = False) Then
                _ShareTcpPort = Value
                NotifyPropertyChanged("ShareTcpPort")
            End If
        End Set
    End Property

    Public Property UseBlinkDevice As Boolean = False


    ''' <summary>
    ''' The constructor creates every e-mail object, so GetXml can call GetXml on each without a
    ''' null check; MyriadLoggingUrl stays Nothing until set.
    ''' </summary>
    <Serializable(), XmlType(AnonymousType:=True, TypeName:="notification")> Public Class NotificationSettingsClass

        Public Sub New()
            MyBase.New()
            Me.EmailEnabled = False
            Me.EmailServer = New EmailServerDetails
            Me.EmailSender = New EmailAddress
            Me.EmailRecipients = New EmailAddresses
        End Sub


        Public Property EmailEnabled As Boolean

        Public Property EmailServer As EmailServerDetails
        Public Property EmailSender As EmailAddress
        Public Property EmailRecipients As EmailAddresses

        Public Property MyriadLoggingUrl As String

    End Class

    Private _Notification As NotificationSettingsClass = New NotificationSettingsClass

    Public ReadOnly Property Notification As NotificationSettingsClass
        Get
            Return _Notification
        End Get
    End Property

    ''' <summary>
    ''' Describes one program to start with arguments. It notifies changes on its own, has its own
    ''' XML round trip, and runs the program on a worker thread.
    ''' </summary>
    Public Class LaunchApplication
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' Sets each property through its setter, so bound listeners see the cleared values; SetXml
        ''' on the outer class calls this first so that an event missing from the XML ends up
        ''' disabled.
        ''' </summary>
        Public Sub ResetParameters()
            Me.IsEnabled = False
            Me.LaunchPath = ""
            Me.CommandLine = ""
        End Sub

        Private _IsEnabled As Boolean

        Public Property IsEnabled As Boolean
            Get
                Return _IsEnabled
            End Get
            Set

                If (_IsEnabled.Equals(Value) = False) Then
                    _IsEnabled = Value
                    NotifyPropertyChanged("IsEnabled")
                End If

            End Set
        End Property

        ''' <summary>
        ''' Starts as Nothing, so the setter's Is Nothing test is what lets the first assignment
        ''' through.
        ''' </summary>
        Private _LaunchPath As String

        Public Property LaunchPath As String
            Get
                Return _LaunchPath
            End Get
            Set

                If (_LaunchPath Is Nothing OrElse Not _LaunchPath.Equals(Value)) Then
                    _LaunchPath = Value
                    NotifyPropertyChanged("LaunchPath")
                End If

            End Set
        End Property

        Private _CommandLine As String

        Public Property CommandLine As String
            Get
                Return _CommandLine
            End Get
            Set

                If (_CommandLine Is Nothing OrElse Not _CommandLine.Equals(Value)) Then
                    _CommandLine = Value
                    NotifyPropertyChanged("CommandLine")
                End If

            End Set
        End Property

        ''' <summary>
        ''' Produces a launchApplication element in the shared namespace; path and command line use
        ''' the CData form of the helper and the flag the plain form.
        ''' </summary>
        Public Function GetXml() As XElement
            Dim ns As XNamespace = GetXmlNamespace(ams)

            Dim x As XElement =
                <ams:launchApplication>
                        <%= XmlFn.ToXElement(Me.IsEnabled, ns + "enabled") %>
                        <%= XmlFn.ToXElementCData(Me.LaunchPath, ns + "launchPath") %>
                        <%= XmlFn.ToXElementCData(Me.CommandLine, ns + "commandLine") %>
                    </ams:launchApplication>

            Return x
        End Function

        Public Function SetXml(xElement As XElement) As Boolean
            Dim result As Boolean

            ' A null or childless element returns False and leaves every property as it was.
            If (xElement Is Nothing OrElse xElement.Nodes.Count = 0) Then
                result = False
            Else
                Dim ns As XNamespace = GetXmlNamespace(ams)

                ' Each missing child falls back to False or "", so a partial element still yields
                ' a full, consistent set of values.
                Me.IsEnabled = XmlFn.ReadXmlValue(Of Boolean)(xElement, ns + "enabled", False)
                Me.LaunchPath = XmlFn.ReadXmlValue(xElement, ns + "launchPath", "")
                Me.CommandLine = XmlFn.ReadXmlValue(xElement, ns + "commandLine", "")

                ' Added after the three setters' own events so that listeners bound to the whole
                ' object refresh as well.
                NotifyPropertyChanged(Nothing)

                result = True
            End If

            Return result
        End Function

        ''' <summary>
        ''' Async Sub, so callers cannot await it or see its exceptions; the launch runs on a
        ''' thread-pool task so the calling thread does not wait for Process.Start. Nothing is done
        ''' when disabled or when the path is Nothing or empty.
        ''' </summary>
        Public Async Sub ExecuteAsync(silentMode As Boolean)
            If (Me.IsEnabled = True) AndAlso (String.IsNullOrEmpty(Me._LaunchPath) = False) Then
                Await Task.Run(Sub()
                                   Try
                                       Process.Start(Me._LaunchPath, Me._CommandLine)
                                   Catch ex As Exception
                                       ' Failures are caught inside the task and handed to
                                       ' ReportError with silentMode, so no exception leaves the
                                       ' task.
                                       ReportError($"launching '{Me._LaunchPath}' ('{Me._CommandLine}') ", ex, silentMode)
                                   End Try
                               End Sub)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Both actions are created once and only changed in place, through ResetParameters and SetXml,
    ''' so the objects returned by these properties stay the same for this instance's life.
    ''' </summary>
    Private _ApplicationOnSilenceStart As New LaunchApplication
    Public ReadOnly Property ApplicationOnSilenceStart As LaunchApplication
        Get
            Return _ApplicationOnSilenceStart
        End Get
    End Property

    Private _ApplicationOnSilenceEnd As New LaunchApplication
    Public ReadOnly Property ApplicationOnSilenceEnd As LaunchApplication
        Get
            Return _ApplicationOnSilenceEnd
        End Get
    End Property

    ''' <summary>
    ''' Written under getUrl elements inside each event in GetXml; SetXml resets both to "" before
    ''' reading.
    ''' </summary>
    Public Property UrlOnSilenceStart As String = ""
    Public Property UrlOnSilenceEnd As String = ""

    ''' <summary>
    ''' Builds the full tree. includeNotification controls whether the e-mail section is written;
    ''' ShowSettings passes True.
    ''' </summary>
    Public Function GetXml(includeNotification As Boolean) As XElement
        Dim ns As XNamespace = GetXmlNamespace(ams)

        Dim xDefaultCaption As XElement = XmlFn.ToXElementCData(Me.DefaultCaption, ns + "defaultCaption")
        ' The alwaysShow attribute is written only when True; on reading, a missing attribute
        ' makes Boolean.TryParse fail and store False, so both cases round-trip.
        If (Me.AlwaysShowDefaultCaption = True) Then
            xDefaultCaption.SetAttributeValue("alwaysShow", True)
        End If

        ' Each e-mail object's XML is wrapped in its own named element; SetXml takes the first
        ' child of each wrapper back out.
        Dim xNotificationSettings =
            <ams:notification>
                    <%= XmlFn.ToXElement(Me.Notification.EmailEnabled, ns + "emailEnabled") %>
                    <ams:emailServer><%= Me.Notification.EmailServer.GetXml() %></ams:emailServer>
                    <ams:emailSender><%= Me.Notification.EmailSender.GetXml() %></ams:emailSender>
                    <ams:emailRecipients><%= Me.Notification.EmailRecipients.GetXml() %></ams:emailRecipients>
                    <%= XmlFn.ToXElement(Me.Notification.MyriadLoggingUrl, ns + "myriadLoggingUrl") %>
                </ams:notification>

        Dim xSource =
            <ams:source>
                    <%= XmlFn.ToXElement(Me._Source.LineInDeviceId, ns + "lineInDeviceId") %>
                    <%= XmlFn.ToXElement(Me._Source.RemoteTcpAddress, ns + "remoteTcpAddress") %>
                    <%= XmlFn.ToXElement(Me._Source.RemoteTcpPort, ns + "remoteTcpPort") %>
                    <%= XmlFn.ToXElement(Me._Source.ExternalMixerSourceReference, ns + "externalMixerSourceReference") %>
                </ams:source>
        ' The enum is written as an attribute and read back in SetXml with Enum.TryParse.
        xSource.SetAttributeValue("type", Me._Source.SourceType)

        Dim x As XElement =
            <ams:audioMonitorSettings>
                    <ams:display>
                        <%= xDefaultCaption %>
                        <%= XmlFn.ToXElement(Me.MinimumDisplayLevel, ns + "minimumDisplayLevel") %>
                        <%= XmlFn.ToXElement(Me.MaximumDisplayLevel, ns + "maximumDisplayLevel") %>
                        <%= XmlFn.ToXElement(Me.WarningThreshold, ns + "warningThreshold") %>
                        <%= XmlFn.ToXElement(Me.DangerThreshold, ns + "dangerThreshold") %>
                    </ams:display>
                    <%= xSource %>
                    <%= XmlFn.ToXElement(Me.LevelUpdateInterval, ns + "levelUpdateInterval") %>
                    <%= XmlFn.ToXElement(Me.UseShareTcpPort, ns + "useShareTcpPort") %>
                    <%= XmlFn.ToXElement(Me.ShareTcpPort, ns + "shareTcpPort") %>
                    <%= XmlFn.ToXElement(Me.UseBlinkDevice, ns + "useBlinkDevice") %>
                    <%= XmlFn.ToXElement(Me.SilenceThreshold, ns + "silenceThreshold") %>
                    <%= XmlFn.ToXElement(Me.SilenceLengthStart, ns + "silenceLengthStart") %>
                    <%= XmlFn.ToXElement(Me.SilenceLengthEnd, ns + "silenceLengthEnd") %>
                    <%= If(includeNotification, xNotificationSettings, Nothing) %>
                    <ams:events>
                        <ams:onSilenceStart>
                            <%= Me.ApplicationOnSilenceStart.GetXml() %>
                            <%= XmlFn.ToXElementCData(Me.UrlOnSilenceStart, ns + "getUrl") %>
                        </ams:onSilenceStart>
                        <ams:onSilenceEnd>
                            <%= Me.ApplicationOnSilenceEnd.GetXml() %>
                            <%= XmlFn.ToXElementCData(Me.UrlOnSilenceEnd, ns + "getUrl") %>
                        </ams:onSilenceEnd>
                    </ams:events>
                </ams:audioMonitorSettings>

        Return x
    End Function

    ''' <summary>
    ''' Returns False for a null or childless element without changing anything. Otherwise it reads
    ''' each section, using a new instance for fallbacks, and returns True.
    ''' </summary>
    Public Function SetXml(x As XElement) As Boolean
        Dim result As Boolean

        If (x Is Nothing OrElse x.Nodes.Count = 0) Then
            result = False
        Else
            Dim defaults As New AudioMonitorSettings
            Dim ns As XNamespace = GetXmlNamespace(ams)

            ' When the display element is missing, caption, levels and thresholds keep their
            ' current values instead of going back to defaults, unlike the top-level values below.
            Dim xDisplay As XElement = x.Elements(ns + "display").FirstOrDefault()

            If (xDisplay IsNot Nothing) Then
                Dim xDefaultCaption As XElement = xDisplay.Elements(ns + "defaultCaption").FirstOrDefault()
                If (xDefaultCaption IsNot Nothing) Then
                    Dim alwaysShow As String = xDefaultCaption.@alwaysShow
                    ' Boolean.TryParse writes through the property by reference, so the setter
                    ' runs with the parsed value, or False when the attribute is absent or not a
                    ' Boolean.
                    Boolean.TryParse(alwaysShow, Me.AlwaysShowDefaultCaption)
                    Me.DefaultCaption = xDefaultCaption.Value
                End If

                ' Minimum is set before maximum, and each setter can move the other. Example: a
                ' saved minimum of 60 and maximum of 50 first lifts the maximum to 61, then
                ' setting 50 drops the minimum to 49, leaving 49 and 50.
                Me.MinimumDisplayLevel = XmlFn.ReadXmlValue(xDisplay, ns + "minimumDisplayLevel", defaults.MinimumDisplayLevel)

                Me.MaximumDisplayLevel = XmlFn.ReadXmlValue(xDisplay, ns + "maximumDisplayLevel", defaults.MaximumDisplayLevel)

                Me.WarningThreshold = XmlFn.ReadXmlValue(xDisplay, ns + "warningThreshold", defaults.WarningThreshold)

                Me.DangerThreshold = XmlFn.ReadXmlValue(xDisplay, ns + "dangerThreshold", defaults.DangerThreshold)
            End If

            ' Done after the caption is read and whatever the source type, so ConnectionCaption
            ' shows the configured caption until something inside the assembly reports another.
            Me.ReportedConnectionCaption = Me.DefaultCaption

            Dim xSource As XElement = x.Elements(ns + "source").FirstOrDefault

            If (xSource IsNot Nothing) Then
                Dim sourceType As String = xSource.@type
                ' On a failed parse, including a missing type attribute, Enum.TryParse writes the
                ' enum's zero value into SourceType.
                System.Enum.TryParse(sourceType, Me.Source.SourceType)

                ' These fallbacks are literals, not values from the defaults instance; the port is
                ' read as text and converted with CInt.
                Me.Source.LineInDeviceId = XmlFn.ReadXmlValue(Of Integer)(xSource, ns + "lineInDeviceId", -1)
                Me.Source.RemoteTcpAddress = XmlFn.ReadXmlValue(xSource, ns + "remoteTcpAddress", "MyOtherPc")
                Me.Source.RemoteTcpPort = CInt(XmlFn.ReadXmlValue(xSource, ns + "remoteTcpPort", "6991"))
                Me.Source.ExternalMixerSourceReference = XmlFn.ReadXmlValue(xSource, ns + "externalMixerSourceReference", "")
            End If

            ' Unlike the display section, these top-level values return to their defaults when
            ' their elements are missing.
            Me.LevelUpdateInterval = XmlFn.ReadXmlValue(Of TimeSpan)(x, ns + "levelUpdateInterval", defaults.LevelUpdateInterval)
            Me.UseShareTcpPort = XmlFn.ReadXmlValue(Of Boolean)(x, ns + "useShareTcpPort", defaults.UseShareTcpPort)
            Me.ShareTcpPort = XmlFn.ReadXmlValue(Of Int16)(x, ns + "shareTcpPort", defaults.ShareTcpPort)
            Me.UseBlinkDevice = XmlFn.ReadXmlValue(Of Boolean)(x, ns + "useBlinkDevice", defaults.UseBlinkDevice)
            Me.SilenceThreshold = XmlFn.ReadXmlValue(Of Double)(x, ns + "silenceThreshold", defaults.SilenceThreshold)
            Me.SilenceLengthStart = XmlFn.ReadXmlValue(Of TimeSpan)(x, ns + "silenceLengthStart", defaults.SilenceLengthStart)
            Me.SilenceLengthEnd = XmlFn.ReadXmlValue(Of TimeSpan)(x, ns + "silenceLengthEnd", defaults.SilenceLengthEnd)

            ' When the notification element is missing, the e-mail settings keep their current
            ' values.
            Dim xNotificationSettings As XElement = x.Elements(ns + "notification").FirstOrDefault()
            If (xNotificationSettings IsNot Nothing) Then

                With Me._Notification
                    .EmailEnabled = XmlFn.ReadXmlValue(Of Boolean)(xNotificationSettings, ns + "emailEnabled", defaults.Notification.EmailEnabled)

                    Dim xEmailServer As XElement = xNotificationSettings.Elements(ns + "emailServer").FirstOrDefault

                    If (xEmailServer IsNot Nothing) Then
                        ' The wrapper's first child element is passed on, matching how GetXml
                        ' nested the object's own XML inside the wrapper.
                        .EmailServer.SetXml(xEmailServer.Elements.FirstOrDefault)
                    End If

                    Dim xEmailAddress As XElement = xNotificationSettings.Elements(ns + "emailSender").FirstOrDefault

                    If (xEmailAddress IsNot Nothing) Then
                        .EmailSender.SetXml(xEmailAddress.Elements.FirstOrDefault)
                    End If

                    Dim xEmailRecipients As XElement = xNotificationSettings.Elements(ns + "emailRecipients").FirstOrDefault

                    If xEmailRecipients IsNot Nothing Then
                        .EmailRecipients.SetXml(xEmailRecipients.Elements.FirstOrDefault)
                    End If

                    .MyriadLoggingUrl = XmlFn.ReadXmlValue(xNotificationSettings, ns + "myriadLoggingUrl",
                                                           defaults.Notification.MyriadLoggingUrl)

                End With
            End If


            ' Events are cleared before reading, so a missing events element, event or
            ' launchApplication child leaves that action disabled with an empty path and command
            ' line.
            Me.ApplicationOnSilenceStart.ResetParameters()
            Me.ApplicationOnSilenceEnd.ResetParameters()

            Me.UrlOnSilenceStart = ""
            Me.UrlOnSilenceEnd = ""

            Dim xEvents As XElement = x.Elements(ns + "events").FirstOrDefault

            If (xEvents IsNot Nothing) Then
                ' events 

                Dim xOnSilenceStart As XElement = xEvents.Elements(ns + "onSilenceStart").FirstOrDefault

                If (xOnSilenceStart IsNot Nothing) Then
                    Dim xLaunchAppEvent As XElement = xOnSilenceStart.Elements(ns + "launchApplication").FirstOrDefault

                    If (xLaunchAppEvent IsNot Nothing) Then
                        Me.ApplicationOnSilenceStart.SetXml(xLaunchAppEvent)
                    Else
                        ' SetXml returns False on Nothing and changes nothing, so this branch
                        ' leaves the cleared values from ResetParameters in place.
                        Me.ApplicationOnSilenceStart.SetXml(Nothing)
                    End If

                    Dim xGetUrl As XElement = xOnSilenceStart.Elements(ns + "getUrl").FirstOrDefault

                    If (xGetUrl IsNot Nothing) Then
                        Me.UrlOnSilenceStart = xGetUrl.Value
                    End If
                End If

                Dim xOnSilenceEnd As XElement = xEvents.Elements(ns + "onSilenceEnd").FirstOrDefault

                If (xOnSilenceEnd IsNot Nothing) Then
                    Dim xLaunchAppEvent As XElement = xOnSilenceEnd.Elements(ns + "launchApplication").FirstOrDefault

                    If xLaunchAppEvent IsNot Nothing Then
                        Me.ApplicationOnSilenceEnd.SetXml(xLaunchAppEvent)
                    Else
                        Me.ApplicationOnSilenceEnd.SetXml(Nothing)
                    End If

                    Dim xGetUrl As XElement = xOnSilenceEnd.Elements(ns + "getUrl").FirstOrDefault

                    If (xGetUrl IsNot Nothing) Then
                        Me.UrlOnSilenceEnd = xGetUrl.Value
                    End If
                End If
            End If

            ' Needed because several auto-properties changed above without raising any event of
            ' their own.
            NotifyPropertyChanged(Nothing)

            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' The window is built from the given XML, owned by the parent when the parent is a Window, and
    ''' centred over it. Cancelling returns Nothing; otherwise the edited settings come back as XML.
    ''' </summary>
    Public Shared Function ShowSettings(parentElement As FrameworkElement, settingsXml As XElement, showNotifications As Boolean) As XElement
        EnterMethod2(DebugMode.Normal, "", "ShowSettings", "D:\Developer\Repos\AudioMonitor5\AudioMonitorCore5\Settings\AudioMonitorSettings.vb", 536)

        Dim result As XElement
        Dim dlg As New AudioMonitorSettingsWindow(settingsXml, showNotifications)
        With dlg
            If TypeOf parentElement Is Window Then
                .Owner = DirectCast(parentElement, Window)
            End If
        End With

        HelperWpf.CenterOverElement(dlg, parentElement)

        ' ShowDialog returns a nullable Boolean; only a result equal to False counts as cancel
        ' here.
        If dlg.ShowDialog = False Then
            ExitMethod2(DebugMode.Normal, "User cancelled settings dialog", "ShowSettings", "D:\Developer\Repos\AudioMonitor5\AudioMonitorCore5\Settings\AudioMonitorSettings.vb", 546)
            result = Nothing
        Else
            With dlg
                ' GetXml(True) always includes the notification section, whatever
                ' showNotifications was.
                result = dlg.Settings.GetXml(True)
            End With

        End If

        Return result
    End Function
End Class
