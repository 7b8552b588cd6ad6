Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.Common5.Email
Imports <xmlns:ams="http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings">

''' <summary>
''' Tests of AudioMonitorSettings covering the XML round trip, clamping of levels and silence
''' lengths, the connection caption, loading from incomplete XML, and the launch action.
''' </summary>
Public Class AudioMonitorSettingsTests

    <Fact>
    Public Sub GetXmlThenSetXmlKeepsEverySetting()
        ' Several text values contain XML special characters such as <, >, & and quotes, and a URL
        ' has a query string. The round trip therefore also checks that these are escaped on write
        ' and restored on read.
        Dim original As New AudioMonitorSettings With {
            .DefaultCaption = "Studio <1> & 2", .AlwaysShowDefaultCaption = True,
            .MinimumDisplayLevel = 20, .MaximumDisplayLevel = 80, .WarningThreshold = 50.5, .DangerThreshold = 70,
            .LevelUpdateInterval = TimeSpan.FromMilliseconds(250), .SilenceThreshold = 7.25,
            .SilenceLengthStart = TimeSpan.FromSeconds(12), .SilenceLengthEnd = TimeSpan.FromSeconds(3),
            .UseShareTcpPort = False, .ShareTcpPort = 7001, .UseBlinkDevice = True,
            .UrlOnSilenceStart = "http://127.0.0.1/start?a=1&b=2", .UrlOnSilenceEnd = "http://127.0.0.1/end"}
        With original.Source
            .SourceType = AudioMonitorSource.SourceTypeEnum.RemoteTcp
            .LineInDeviceId = 3
            .RemoteTcpAddress = "127.0.0.1"
            .RemoteTcpPort = 7002
            .ExternalMixerSourceReference = "Mixer 1"
        End With
        With original.Notification
            .EmailEnabled = True
            .EmailServer.Host = "127.0.0.1"
            .EmailServer.Port = 2525
            .EmailServer.UseSsl = True
            .EmailServer.UserName = "monitor"
            .EmailServer.Password = "secret"
            .EmailSender.DisplayName = "Audio Monitor"
            .EmailSender.Address = "monitor@example.com"
            .EmailRecipients.Add(New EmailAddress With {.DisplayName = "Engineer", .Address = "engineer@example.com"})
            .EmailRecipients.Add(New EmailAddress With {.Address = "studio@example.com"})
            .MyriadLoggingUrl = "http://127.0.0.1/log"
        End With
        With original.ApplicationOnSilenceStart
            .IsEnabled = True
            .LaunchPath = "/usr/bin/logger"
            .CommandLine = "-t ""silence"" <start> & more"
        End With
        original.ApplicationOnSilenceEnd.LaunchPath = "/bin/true"

        Dim copy As New AudioMonitorSettings
        ' The XML is turned into a string and parsed back, so nothing held only in the live
        ' element tree can carry over. SetXml returns True when it accepts the settings element.
        Assert.True(copy.SetXml(XElement.Parse(original.GetXml(True).ToString())))

        ' Comparing the whole serialised text checks every setting at once. The asserts after it
        ' spot-check values whose types are converted on the way: TimeSpan, Double, enum and list.
        Assert.Equal(original.GetXml(True).ToString(), copy.GetXml(True).ToString())
        Assert.Equal("Studio <1> & 2", copy.ConnectionCaption)
        Assert.Equal(AudioMonitorSource.SourceTypeEnum.RemoteTcp, copy.Source.SourceType)
        Assert.Equal(7002, copy.Source.RemoteTcpPort)
        Assert.Equal(TimeSpan.FromMilliseconds(250), copy.LevelUpdateInterval)
        Assert.Equal(7.25, copy.SilenceThreshold)
        Assert.Equal("secret", copy.Notification.EmailServer.Password)
        Assert.Equal(2525, copy.Notification.EmailServer.Port)
        Assert.Equal("monitor@example.com", copy.Notification.EmailSender.Address)
        Assert.Equal({"engineer@example.com", "studio@example.com"}, copy.Notification.EmailRecipients.Select(Function(a) a.Address))
        Assert.Equal("-t ""silence"" <start> & more", copy.ApplicationOnSilenceStart.CommandLine)
        Assert.True(copy.ApplicationOnSilenceStart.IsEnabled)
        Assert.False(copy.ApplicationOnSilenceEnd.IsEnabled)
        Assert.Equal("http://127.0.0.1/start?a=1&b=2", copy.UrlOnSilenceStart)
    End Sub

    <Fact>
    Public Sub DisplayLevelsAndSilenceLengthsAreClamped()
        ' Worked example: with the maximum at 90, a minimum of 120 is capped at 95, and the
        ' maximum moves to 96 so it stays above the minimum.
        Dim settings As New AudioMonitorSettings With {.MaximumDisplayLevel = 90}
        settings.MinimumDisplayLevel = 120
        Assert.Equal(95, settings.MinimumDisplayLevel)
        Assert.Equal(96, settings.MaximumDisplayLevel)

        ' A maximum of 3 is raised to 5, and the minimum drops to 4 so it stays one below the
        ' maximum.
        settings.MaximumDisplayLevel = 3
        Assert.Equal(5, settings.MaximumDisplayLevel)
        Assert.Equal(4, settings.MinimumDisplayLevel)

        settings.MinimumDisplayLevel = -10
        Assert.Equal(0, settings.MinimumDisplayLevel)

        ' Silence lengths under one second, zero included, are raised to one second.
        settings.SilenceLengthStart = TimeSpan.FromMilliseconds(200)
        settings.SilenceLengthEnd = TimeSpan.Zero
        Assert.Equal(TimeSpan.FromSeconds(1), settings.SilenceLengthStart)
        Assert.Equal(TimeSpan.FromSeconds(1), settings.SilenceLengthEnd)
    End Sub

    <Fact>
    Public Sub CaptionFollowsSourceAndShowsUnknownWhenEmpty()
        Dim settings As New AudioMonitorSettings
        Dim changed As New List(Of String)
        ' Records every raised property name, so the test can check that ConnectionCaption is
        ' announced when a caption input changes.
        AddHandler settings.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)

        settings.DefaultCaption = "Studio A"
        Assert.Equal("Studio A", settings.ConnectionCaption)
        Assert.Contains("ConnectionCaption", changed)

        ' With a remote TCP source, a blank default caption does not replace the caption already
        ' shown. Only AlwaysShowDefaultCaption forces the blank default through, and it then shows
        ' as "<Unknown>".
        settings.Source.SourceType = AudioMonitorSource.SourceTypeEnum.RemoteTcp
        settings.DefaultCaption = "  "
        Assert.Equal("Studio A", settings.ConnectionCaption)
        settings.AlwaysShowDefaultCaption = True
        Assert.Equal("<Unknown>", settings.ConnectionCaption)
    End Sub

    <Fact>
    Public Sub MissingOrBadElementsLoadDefaultsAndNotificationIsKept()
        ' Non-default values are set first so the test can tell which of them a later load resets.
        Dim settings As New AudioMonitorSettings With {.SilenceThreshold = 9, .UseShareTcpPort = False, .UrlOnSilenceEnd = "x"}
        settings.Notification.EmailServer.Host = "127.0.0.1"
        settings.ApplicationOnSilenceEnd.IsEnabled = True

        ' A root element with no children is refused: SetXml returns False, and the settings keep
        ' their values, as the threshold of 9 shows.
        Assert.False(settings.SetXml(<ams:audioMonitorSettings/>))
        Assert.Equal(9, settings.SilenceThreshold)

        ' A root with unreadable content is accepted. A bad number and an unknown source type fall
        ' back to their defaults, and so does every element that is absent.
        Assert.True(settings.SetXml(
            <ams:audioMonitorSettings>
                <ams:silenceThreshold>not a number</ams:silenceThreshold>
                <ams:source type="NoSuchType"/>
            </ams:audioMonitorSettings>))

        ' The defaults expected after such a load are a threshold of 5, the sharing port on and
        ' 100 ms level updates. They also include an 8 s silence start, a local device with id -1,
        ' remote port 6991, the end action disabled and an empty end URL.
        Assert.Equal(5, settings.SilenceThreshold)
        Assert.True(settings.UseShareTcpPort)
        Assert.Equal(TimeSpan.FromMilliseconds(100), settings.LevelUpdateInterval)
        Assert.Equal(TimeSpan.FromSeconds(8), settings.SilenceLengthStart)
        Assert.Equal(AudioMonitorSource.SourceTypeEnum.LocalAudioDevice, settings.Source.SourceType)
        Assert.Equal(-1, settings.Source.LineInDeviceId)
        Assert.Equal(6991, settings.Source.RemoteTcpPort)
        ' The notification settings are left as they were, because the loaded XML has no
        ' notification element.
        Assert.Equal("127.0.0.1", settings.Notification.EmailServer.Host)
        Assert.False(settings.ApplicationOnSilenceEnd.IsEnabled)
        Assert.Equal("", settings.UrlOnSilenceEnd)
        Assert.Null(settings.GetXml(False).Element(GetXmlNamespace(ams) + "notification"))
    End Sub

    <Fact>
    Public Sub LaunchApplicationStartsTheProgramOnlyWhenEnabled()
        ' Each run uses a fresh temporary folder, so files left by an earlier run cannot make the
        ' launch look successful.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Dim launched As String = IO.Path.Combine(folder, "launched")
        Dim skipped As String = IO.Path.Combine(folder, "skipped")

        ' touch creates the file named by the command line, so each file's existence shows whether
        ' its action ran. This needs a system that has /usr/bin/touch.
        Dim disabled As New AudioMonitorSettings.LaunchApplication With {.LaunchPath = "/usr/bin/touch", .CommandLine = skipped}
        disabled.ExecuteAsync(True)
        Dim action As New AudioMonitorSettings.LaunchApplication With {.IsEnabled = True, .LaunchPath = "/usr/bin/touch", .CommandLine = launched}
        action.ExecuteAsync(True)

        ' ExecuteAsync returns before the program has finished, so the test polls for up to ten
        ' seconds instead of checking at once.
        Dim deadline As Date = Date.Now.AddSeconds(10)
        While Not IO.File.Exists(launched) AndAlso Date.Now < deadline
            Threading.Thread.Sleep(50)
        End While
        Assert.True(IO.File.Exists(launched))
        ' By the time the enabled action's file exists, the disabled action has had the same
        ' chance to run.
        Assert.False(IO.File.Exists(skipped))
        IO.Directory.Delete(folder, True)
    End Sub

End Class
