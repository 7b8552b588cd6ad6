''' <summary>
''' The start of the utility: the action, then the profile (008-0, 008-1). No server is needed up to
''' the profile: the profiles point at a port where nothing listens.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' The two-second connect timeout keeps the failed connection attempt short, so each run ends
    ''' quickly.
    ''' </summary>
    Private Const NoServer As String = "Data Source=127.0.0.1,9;User ID=sa;Password=StandIn1;Connect Timeout=2"

    <Fact>
    Public Sub MissingOrUnknownActionListsTheActions()
        ' No profiles at all. The action is checked first, so the run ends before any profile is
        ' loaded.
        Dim programData As String = NewFolder()
        ' No arguments and an unknown action give the same refusal and the list of actions.
        For Each args As String() In New String()() {New String() {}, New String() {"/action=Unheard"}}
            Dim run = RunUtility(programData, args)
            Assert.Equal(255, run.ExitCode)
            Assert.Contains("Exit: You must specify an action", run.Output)
            Assert.Contains("  /action=ExportLog            - Export hours from the Log", run.Output)
            Assert.DoesNotContain("/action=Unknown", run.Output)
            Assert.DoesNotContain("Loading shared settings", run.Output)
        Next
    End Sub

    <Fact>
    Public Sub ProfileIsChosenByNameOrAsTheDefaultOrTheOnlyOne()
        Dim programData As String = NewFolder()
        ' No Profiles.xml is written, so multiple profiles are off. Profile1 is then taken unless
        ' another is named.
        WriteProfile(programData, "Profile1", NoServer)
        WriteProfile(programData, "Studio B", NoServer)
        ' Multiple profiles off: Profile1 unless one is named.
        Dim run = RunUtility(programData, "/action=ExportLog", "/silent")
        Assert.Contains("Loading shared settings for profile Profile1", run.Output)
        ' "Checking for database" shows the profile was loaded and the run went on to the server.
        Assert.Contains("Checking for database", run.Output)
        run = RunUtility(programData, "/action=ExportLog", "/Profile=Studio B", "/silent")
        Assert.Contains("Loading shared settings for profile Studio B", run.Output)
        Assert.Contains("Checking for database", run.Output)

        Dim oneProfile As String = NewFolder()
        ' With multiple profiles on and exactly one profile, that one is used without being named.
        EnableMultiProfiles(oneProfile)
        WriteProfile(oneProfile, "Only", NoServer)
        run = RunUtility(oneProfile, "/action=ExportLog", "/silent")
        Assert.Contains("Loading shared settings for profile Only", run.Output)
        Assert.Contains("Checking for database", run.Output)
    End Sub

    <Fact>
    Public Sub ProfileIsRefusedWhenNoneOrSeveralOrUnknown()
        Dim programData As String = NewFolder()
        EnableMultiProfiles(programData)
        Dim run = RunUtility(programData, "/action=ExportLog", "/silent")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("You must specify the Profile to use", run.Output)
        ' With no profiles there is nothing to list, so the "Available profiles" line is left out.
        Assert.DoesNotContain("Available profiles", run.Output)

        WriteProfile(programData, "A", NoServer)
        WriteProfile(programData, "B", NoServer)
        run = RunUtility(programData, "/action=ExportLog", "/silent")
        Assert.Equal(255, run.ExitCode)
        ' The names are joined by commas with no spaces.
        Assert.Contains("Available profiles: A,B", run.Output)

        run = RunUtility(programData, "/action=ExportLog", "/Profile=C", "/silent")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Exit: The Shared Settings could not be loaded from C", run.Output)
    End Sub

    <Fact>
    Public Sub OptionValuesAreReadByWholeKey()
        ' "/start" is a prefix of "/startMediaId", so the key must match whole to keep the two
        ' values apart. Quoted values with spaces come back without their quotes.
        Dim line As String = "mono a.exe ""/filename=/tmp/a b.txt"" /start=nowday /startMediaId=7 /title=""x y"" /silent"
        Assert.Equal("/tmp/a b.txt", GetStringSection2(line, "/filename"))
        Assert.Equal("nowday", GetStringSection2(line, "/start"))
        Assert.Equal("7", GetStringSection2(line, "/startMediaId"))
        Assert.Equal("x y", GetStringSection2(line, "/title"))
        ' An absent key gives an empty string. So does a flag such as /silent that has no value.
        Assert.Equal("", GetStringSection2(line, "/end"))
        Assert.Equal("", GetStringSection2(line, "/silent"))
    End Sub

    <Fact>
    Public Sub DatesAreReadAsIsoOrRelativeToNow()
        Assert.Equal(New Date(2018, 1, 30, 6, 0, 0, DateTimeKind.Utc), ParseDate("2018-01-30T06:00:00Z"))
        ' Date equality ignores Kind, so the kind "Z" gives is checked on its own.
        Assert.Equal(DateTimeKind.Utc, ParseDate("2018-01-30T06:00:00Z").Kind)
        Assert.Equal(New Date(2018, 1, 30, 6, 0, 0), ParseDate("2018-01-30T06:00:00"))
        ' nowday+1T11:59:59 is today's midnight plus one day, then that clock time.
        Assert.Equal(Date.Today.AddDays(1).AddHours(11).AddMinutes(59).AddSeconds(59), ParseDate("nowday+1T11:59:59"))
        Dim before As Date = Date.Today.AddHours(Date.Now.Hour)
        Dim parsed As Date = ParseDate("NowDay+1NowHour+3")
        Dim after As Date = Date.Today.AddHours(Date.Now.Hour)
        ' NowDay+1NowHour+3 is tomorrow at the current hour plus 3. The hour is read before and
        ' after the parse, so a change of hour during it cannot fail the test.
        Assert.True(parsed = before.AddDays(1).AddHours(3) OrElse parsed = after.AddDays(1).AddHours(3))
        ' Text that is neither ISO nor relative gives Date.MinValue instead of an exception.
        Assert.Equal(Date.MinValue, ParseDate("next tuesday"))
    End Sub

End Class
