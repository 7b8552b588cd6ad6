' Runs a console utility that performs one action per run against a media database: it schedules,
' imports, exports or removes hours of a station's log, or deletes, imports or exports media
' items. Main reads the command line, resolves the profile, loads the shared settings, picks and
' opens the database, then dispatches on ActionMode to one helper function. The helpers share the
' module fields _MyriadDatabase, _SharedSettings and _CMDLineSilent, so they may only run after
' Main has opened the database. Each long operation creates a new ProgressClass, whose events are
' drawn here as a caption and a text progress bar. Main returns 0 on success and -1, or a helper's
' non-zero result, on failure.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5

Module Program

  ''' <summary>
  ''' Metrics sink shared by every method; each exit path records an "Exit" event with a reason, and
  ''' each action records its own event or duration.
  ''' </summary>
  Public AppMetrics As New Metrics
  ''' <summary>
  ''' Set once in Main from the raw command line. When true, WaitForAnyKey never blocks, and the
  ''' value is passed down to the library calls that take a silent argument.
  ''' </summary>
  Private _CMDLineSilent As Boolean
  ''' <summary>
  ''' Loaded by Main before any database work; its FileLocations supply the SQL connection string
  ''' used to find and open the database.
  ''' </summary>
  Private _SharedSettings As SharedSettings
  ''' <summary>
  ''' The open database that every action helper works on. Main closes it on the normal path before
  ''' returning 0.
  ''' </summary>
  Private _MyriadDatabase As MyriadDatabase

  ''' <summary>
  ''' Width in columns of the caption area. Captions are cut or padded to exactly this width so the
  ''' bar always starts in the same column.
  ''' </summary>
  Private Const PROGRESS_CAPTION_COUNT As Integer = 50
  ''' <summary>
  ''' Number of cells in the text progress bar drawn after the caption.
  ''' </summary>
  Private Const PROGRESS_CHAR_COUNT As Integer = 30

#Region "common Progress Code"

  ''' <summary>
  ''' Declared WithEvents so that assigning a new ProgressClass to it hooks up the Handles methods
  ''' below and drops the hooks on the previous instance.
  ''' </summary>
  Private WithEvents _Progress As ProgressClass
  ''' <summary>
  ''' Mirrors the current progress object's Actions collection so that additions to it can be seen
  ''' through CollectionChanged.
  ''' </summary>
  Private WithEvents _ProgressActions As TrulyObservableCollection(Of ProgressItem)

  Public Property Progress As ProgressClass
    Get
      Return _Progress
    End Get
    Set(value As ProgressClass)
      ' The instance is replaced only when it differs, so assigning the same object again leaves
      ' the handlers as they are. Assigning Nothing also clears the actions mirror, which unhooks
      ' both event sources.
      If _Progress Is Nothing OrElse Not _Progress.Equals(value) Then
        _Progress = value
        If _Progress Is Nothing Then
          _ProgressActions = Nothing
        Else
          _ProgressActions = _Progress.Actions
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' Rewrites the caption at the start of the current console line. Blank or whitespace captions
  ''' are ignored, so the previous caption stays on screen.
  ''' </summary>
  Private Sub _Progress_CurrentActionCaptionChangedEvent(sender As ProgressClass, e As String) Handles _Progress.CurrentActionCaptionChangedEvent
    'update the caption
    If Not String.IsNullOrWhiteSpace(e) Then
      Dim caption = e
      Console.CursorLeft = 0
      ' A caption longer than 50 characters keeps its first 47 and gains "...", which makes
      ' exactly 50. A 9-character caption is followed by 41 dots.
      If caption.Length > PROGRESS_CAPTION_COUNT Then
        caption = caption.Substring(0, PROGRESS_CAPTION_COUNT - 3) & "..."
      End If
      Console.Write(caption.PadRight(PROGRESS_CAPTION_COUNT, "."c))
    End If
  End Sub

  Private Sub _Progress_CurrentProgressChangedEvent(sender As ProgressClass, e As ProgressClass.ProgressChangedEventArgs) Handles _Progress.CurrentProgressChangedEvent
    ' The percentage is scaled to the bar width and rounded on conversion to Int16. A value of 50
    ' gives 15 x's and 15 dashes, 33 gives 9.9, which rounds to 10, and 100 gives 30 x's and no
    ' dashes.
    Dim numxs As Int16 = PROGRESS_CHAR_COUNT * (e.NewValue / 100)
    Dim sXs As New String("x"c, numxs)
    Dim sDots = ""
    If numxs < PROGRESS_CHAR_COUNT Then sDots = New String("-"c, PROGRESS_CHAR_COUNT - numxs)
    ' The bar starts one column past the caption area, so the bar never overwrites a caption that
    ' was padded to full width.
    Console.CursorLeft = PROGRESS_CAPTION_COUNT + 1 '1 space then 0 based
    Console.Write("[" & sXs & sDots & "]")
  End Sub

  ''' <summary>
  ''' When the progress object swaps in a new Actions collection, the mirror is pointed at it so
  ''' that collection events keep arriving.
  ''' </summary>
  Private Sub _Progress_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _Progress.PropertyChanged
    Select Case e.PropertyName
      Case "Actions"
        _ProgressActions = _Progress.Actions
    End Select
  End Sub

  ''' <summary>
  ''' Only additions matter. From the second action on, a line break is written first, so each later
  ''' action starts its caption and bar on a fresh console line.
  ''' </summary>
  Private Sub _ProgressActions_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _ProgressActions.CollectionChanged
    Select Case e.Action
      Case Specialized.NotifyCollectionChangedAction.Add
        'add space under the 2 lines of first action text but not if many records - but.. there will only bee 2 items in our action progresses
        If _ProgressActions.Count > 1 Then Console.WriteLine()
    End Select
  End Sub

#End Region


  ''' <summary>
  ''' The actions a user can choose with /action. Each Description attribute is the text shown in
  ''' the usage list; Unknown is the default and is left out of that list.
  ''' </summary>
  Friend Enum ActionModeEnum
    Unknown
    <ComponentModel.Description("Schedule hours into the Log")> ScheduleLog
    <ComponentModel.Description("Import hours into the Log")> ImportLog
    <ComponentModel.Description("Export hours from the Log")> ExportLog
    <ComponentModel.Description("Remove hours from the Log")> RemoveLog
    <ComponentModel.Description("Delete Media item")> DeleteMedia
    <ComponentModel.Description("Import a Media file")> ImportMediaFile
    <ComponentModel.Description("Import a Transport file")> ImportTransportFile
    <ComponentModel.Description("Export a Media file")> ExportMediaFile
    <ComponentModel.Description("Export a Transport file")> ExportTransportFile
    <ComponentModel.Description("Export multiple Transport files")> ExportTransportFiles
  End Enum

  ''' <summary>
  ''' Bit flags combined from the /mode option; All is MainLogs Or AdvertLogs (1 Or 2 = 3).
  ''' </summary>
  <Flags>
  Private Enum ImportLogsModeFlags
    Unknown = 0
    MainLogs = 1
    AdvertLogs = 2
    All = 3
  End Enum

  ''' <summary>
  ''' Set by Main from /action before any dispatch and read again by the switch statements.
  ''' </summary>
  Friend Property ActionMode As ActionModeEnum = ActionModeEnum.Unknown

  ''' <summary>
  ''' Entry point whose return value is the process exit code. Each validation failure prints a
  ''' coloured message, tracks an exit reason, calls ExitMethod and WaitForAnyKey, then returns -1.
  ''' </summary>
  Function Main() As Integer

    ' Started before anything else, so every duration metric also includes the setup, settings
    ' load and database open time.
    Dim sw = Stopwatch.StartNew
    Dim asCMDLine = Environment.GetCommandLineArgs.ToList
    InitDebug(asCMDLine)
    EnterMethod()

    ' The debug mode from InitDebug is copied into each library before any library call is made.
    Const comp As String = "Setting library debug modes"
    Append(comp)
    Common5.CommonShared.SetDebugMode("", ___BRDebug.DebugMode)
    MyriadMediaEngineCore5.MediaEngCoreShared.SetDebugMode("", ___BRDebug.DebugMode)
    DbCoreShared.SetDebugMode("", ___BRDebug.DebugMode)

    ' A case-insensitive substring match anywhere in the raw command line, not a parsed argument.
    _CMDLineSilent = (Environment.CommandLine.IndexOf("/silent", StringComparison.InvariantCultureIgnoreCase) >= 0)

    AppMetrics.InitialiseApplicationAsync("YOUR-METRICS-KEY", "YOUR-METRICS-APP-ID", "CmdLineUtility")

    Console.WriteLine(My.Application.Info.Title)
    Dim myMode As ActionModeEnum = ActionModeEnum.Unknown
    ' The /action value is parsed case-insensitively into ActionModeEnum. On failure the usage
    ' text is built from the enum itself, so a new member with a Description shows up here without
    ' further changes.
    If Not [Enum].TryParse(GetStringSection2(Environment.CommandLine, "/action").ToLower, True, myMode) Then
      Console.WriteLine()
      Console.ForegroundColor = ConsoleColor.Red
      Console.WriteLine("Exit: You must specify an action from one of the following options:")
      Console.ForegroundColor = ConsoleColor.Yellow
      Console.WriteLine()
      ' Lists every member except Unknown as "/action=" followed by its name padded to 20
      ' characters and its Description text.
      Console.WriteLine(String.Join(vbCrLf, [Enum].GetValues(GetType(ActionModeEnum)).Cast(Of Object).Select(Function(e) CType(e, ActionModeEnum)).Where(Function(e) Not e = ActionModeEnum.Unknown).Select(Function(e) $"  /action={e.ToString.PadRight(20)} - {EnumDescription(e)}").ToList))
      Console.WriteLine()
      Console.WriteLine("Optional Command Line options: ")
      Console.WriteLine("        : /Profile=<ProfileName>")
      Console.WriteLine("        : /Database=<DatabaseName>")
      Console.WriteLine("        : /StationId=<StationId>")
      Console.WriteLine("        : /silent")
      Console.WriteLine()
      AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "missingAction"))
      ExitMethod("No action specified")
      Console.ResetColor()
      WaitForAnyKey()
      Return -1
    End If
    ActionMode = myMode

    ' Profile resolution: an explicit /Profile wins. Without it, "Profile1" is used when multiple
    ' profiles are disabled, and the single profile found is used when exactly one exists. Zero or
    ' several profiles end the run with the available names listed.
    Dim sProfileName = GetStringSection2(Environment.CommandLine, "/Profile")
    If sProfileName = "" Then
      If Not Profiles.IsMultiProfilesEnabled Then
        sProfileName = "Profile1"
      Else
        Dim tag = Profiles.ReadAllProfiles(ProfileDescription.LocationTypeFlags.WorldAppData)
        If tag.Count = 1 Then
          sProfileName = tag.First.ProfileName
        Else
          Dim asProfileNames = tag.Select(Function(p) p.ProfileName).ToArray
          Console.WriteLine()
          Console.ForegroundColor = ConsoleColor.Red
          Console.WriteLine("You must specify the Profile to use with the option /Profile=<ProfileName>")
          Console.ResetColor()
          Console.WriteLine()
          If asProfileNames.Count > 0 Then
            Console.Write("Available profiles: ")
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine(String.Join(",", asProfileNames))
            Console.ResetColor()
            Console.WriteLine()
          End If
          AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "noProfileSelected"))
          ExitMethod("No profile selected")
          WaitForAnyKey()
          Return -1
        End If
      End If
    End If

    'load the settings
    _SharedSettings = New SharedSettings
    Console.WriteLine($"Loading shared settings for profile {sProfileName}")
    ' Both Success and SuccessButNeedsSaving let the run continue; every other result ends it. The
    ' last argument differs between silent and interactive runs.
    Dim loadResult = _SharedSettings.LoadProfile(sProfileName, True, If(_CMDLineSilent, 0, 65535))
    Select Case loadResult
      Case SharedSettings.LoadSettingsResultEnum.Success, SharedSettings.LoadSettingsResultEnum.SuccessButNeedsSaving
      Case Else
        Console.WriteLine()
        Console.ForegroundColor = ConsoleColor.Red
        Console.WriteLine($"Exit: The Shared Settings could not be loaded from {sProfileName}")
        Console.ResetColor()
        Console.WriteLine()
        AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "profileLoadFailed"))
        ExitMethod("failed to SharedSettings.LoadProfile")
        WaitForAnyKey()
        Return -1
    End Select
    ' Kept in memory only until My.Settings.Save near the end of Main, so any early exit leaves
    ' the stored value unchanged.
    My.Settings.LastProfile = sProfileName

    'find the database in CMD line
    Console.WriteLine("Checking for database")

    Dim sDatabaseName = ""
    ' The With block makes the FileLocations members available to the database checks below. A
    ' database named with /Database must exist on the configured SQL connection, or the run ends.
    With _SharedSettings.FileLocations
      If sDatabaseName = "" Then
        'did they specify on the command line?
        Dim tag = GetStringSection2(Environment.CommandLine, "/Database")
        ' In VB a string compares greater than "" only when it is non-empty, and Nothing counts as
        ' "", so this reads as "was a value given".
        If tag > "" Then
          Console.WriteLine($"Checking command line database '{tag}' exists...")
          If CheckDatabaseExists(.SqlConnectionSettings.ConnectionString, tag, _CMDLineSilent) Then
            sDatabaseName = tag
          Else
            Console.WriteLine()
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("Exit: The database you specified '{0}' could not be found", tag)
            Console.ResetColor()
            Console.WriteLine()
            Console.WriteLine()
            Console.WriteLine()
            AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "databaseNotFound"))
            ExitMethod("Database not found")
            WaitForAnyKey()
            Return -1
          End If
        End If
      End If

      ' With no /Database given, the Media and Radio databases are listed. Exactly one match is
      ' chosen automatically; with none or several, the run ends and prints the quoted names.
      If sDatabaseName = "" Then
        'get available databases - we are looking for 1 database only.
        Dim sAvailableDatabases As String = ""
        Dim databaseTypeMask As DatabaseDescription.DatabaseTypeEnum = DatabaseDescription.DatabaseTypeEnum.Media Or DatabaseDescription.DatabaseTypeEnum.Radio
        Dim databaseList = Databases.ReadAllDatabaseDescriptions(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, databaseTypeMask, -1, True)
        If Not databaseList Is Nothing AndAlso databaseList.Count > 0 Then
          sAvailableDatabases = New String(String.Join(", ", databaseList.Select(Function(d) $"""{d.DBName}""").ToArray))
          If databaseList.Count = 1 Then sDatabaseName = databaseList.First.DBName
        End If
        If sDatabaseName = "" Then
          Console.WriteLine()
          Console.ForegroundColor = ConsoleColor.Red
          Console.WriteLine("Exit: You need to specify which database to open using the command line /Database=<databasename>")
          Console.ResetColor()
          Console.WriteLine()
          If sAvailableDatabases > "" Then
            Console.Write("Available databases: ")
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine(sAvailableDatabases)
            Console.ResetColor()
            Console.WriteLine()
          End If
          AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "noDatabases"))
          ExitMethod("No databases found")
          WaitForAnyKey()
          Return -1
        End If
      End If

      My.Settings.LastDatabase = sDatabaseName

      Console.WriteLine($"Connecting to database '{sDatabaseName}'...")
      ' The database object is built from the shared file locations; opening it is a separate step
      ' that can fail on its own.
      _MyriadDatabase = New MyriadDatabase(Nothing, _SharedSettings.FileLocations)
      With _MyriadDatabase
        Console.Write("Opening database: ")
        Console.ForegroundColor = ConsoleColor.Green
        Console.WriteLine("'{0}'", sDatabaseName)
        Console.ResetColor()
        If Not .OpenDatabase(sDatabaseName, _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, True, _CMDLineSilent) Then
          Console.WriteLine()
          Console.ForegroundColor = ConsoleColor.Red
          Console.WriteLine("Exit: The Database could not be opened")
          Console.ResetColor()
          Console.WriteLine()
          AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "openDatabaseFailed"))
          ExitMethod("Failed to Open the Myriad Database")
          WaitForAnyKey()
          Return -1
        End If
        Console.Write("Action: ")
        Console.ForegroundColor = ConsoleColor.Green
        Console.WriteLine("{0}", ActionMode.ToString)
        Console.WriteLine()
        Console.ResetColor()
        ' Dispatch on the action. Each branch validates its own command-line options and then
        ' calls one helper. A non-zero helper result is returned at once, which skips the close
        ' and settings save at the end of Main.
        Select Case ActionMode

          Case ActionModeEnum.ScheduleLog, ActionModeEnum.ImportLog, ActionModeEnum.ExportLog, ActionModeEnum.RemoveLog

            ' All four log actions need both /start and /end. The usage text includes /Mode only
            ' for ImportLog, because only that helper reads it.
            Dim sStartDateLocal = GetStringSection2(Environment.CommandLine, "/start")
            Dim sEndDateLocal = GetStringSection2(Environment.CommandLine, "/end")
            If String.IsNullOrWhiteSpace(sStartDateLocal) Or String.IsNullOrWhiteSpace(sEndDateLocal) Then
              Console.WriteLine()
              Console.ForegroundColor = ConsoleColor.Red
              Console.WriteLine("Exit: You must specify a start and end date on the command line using /start=<startdate> /end=<enddate>")
              Console.WriteLine()
              Console.WriteLine()
              Console.ForegroundColor = ConsoleColor.Yellow
              If ActionMode = ActionModeEnum.ImportLog Then
                Console.WriteLine("Optional Command Line options: ")
                Console.WriteLine("        : /Mode=Main or /Mode=Adverts or /Mode=Main,Adverts or /Mode=All")
                Console.WriteLine()
              End If
              Console.WriteLine("Examples: ")
              Console.WriteLine("        : /Action={0} /Start={1}T00:00:00 /End={2}T23:59:59", ActionMode.ToString, Now.Date.ToString("yyyy-MM-dd"), Now.Date.ToString("yyyy-MM-dd"))
              Console.WriteLine("        : /Action={0} /Start=nowdayTnowhour+1 /End=nowday+1T11:59:59", ActionMode.ToString)
              Console.WriteLine()
              Console.ResetColor()
              AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "missingStartDateOrEndDate"))
              ExitMethod("No start/end Date")
              WaitForAnyKey()
              Return -1
            End If

            Append($"StartDateString={sStartDateLocal}, EndDateString={sEndDateLocal}")
            Dim dStartDateLocal = ParseDate(sStartDateLocal)
            ' A date parsed without a kind is treated as local time, so the later ToUniversalTime
            ' calls convert it from local time instead of guessing.
            If dStartDateLocal.Kind = DateTimeKind.Unspecified Then dStartDateLocal = DateTime.SpecifyKind(dStartDateLocal, DateTimeKind.Local)

            Dim dEndDateLocal = ParseDate(sEndDateLocal)
            If dEndDateLocal.Kind = DateTimeKind.Unspecified Then dEndDateLocal = DateTime.SpecifyKind(dEndDateLocal, DateTimeKind.Local)

            'set the start and end hours...
            dStartDateLocal = dStartDateLocal.Date.AddHours(dStartDateLocal.Hour)
            dEndDateLocal = dEndDateLocal.Date.AddHours(dEndDateLocal.Hour + 1).AddSeconds(-1)

            ' Checked after snapping, so a start and end in the same hour still give a valid
            ' one-hour range, for example 09:00:00 to 09:59:59.
            If dStartDateLocal > dEndDateLocal Then
              Console.ForegroundColor = ConsoleColor.Red
              Console.WriteLine()
              Console.WriteLine("Exit: You must specify a start date that is before the end date!")
              Console.WriteLine()
              Console.ResetColor()
              AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "startDateAfterEndDate"))
              ExitMethod("Start date after end date")
              WaitForAnyKey()
              Return -1
            End If

            Select Case ActionMode
              Case ActionModeEnum.ScheduleLog
                ' Main is not async, so each async helper is waited on synchronously with
                ' GetAwaiter.GetResult. This surfaces the original exception rather than an
                ' AggregateException.
                Dim tag = ScheduleLogAsync(dStartDateLocal, dEndDateLocal).GetAwaiter.GetResult
                If tag <> 0 Then Return tag
                sw.Stop()
                AppMetrics.TrackMetric("ScheduleLogDuration", sw.ElapsedMilliseconds)

              Case ActionModeEnum.ImportLog
                Dim tag = ImportLogAsync(dStartDateLocal, dEndDateLocal).GetAwaiter.GetResult
                If tag <> 0 Then Return tag
                sw.Stop()
                AppMetrics.TrackMetric("ImportLogDuration", sw.ElapsedMilliseconds)

              Case ActionModeEnum.ExportLog
                Dim tag = ExportLog(dStartDateLocal, dEndDateLocal)
                If tag <> 0 Then Return tag
                sw.Stop()
                AppMetrics.TrackMetric("ExportLogDuration", sw.ElapsedMilliseconds)

              Case ActionModeEnum.RemoveLog
                Dim tag = RemoveLogAsync(dStartDateLocal, dEndDateLocal).GetAwaiter.GetResult
                If tag <> 0 Then Return tag
                sw.Stop()
                AppMetrics.TrackMetric("RemoveLogDuration", sw.ElapsedMilliseconds)

            End Select

          Case ActionModeEnum.DeleteMedia, ActionModeEnum.ImportMediaFile, ActionModeEnum.ImportTransportFile, ActionModeEnum.ExportMediaFile, ActionModeEnum.ExportTransportFile

            ' Val turns a missing or non-numeric /mediaId into 0, which the check below rejects as
            ' not greater than zero.
            Dim sFileName = GetStringSection2(Environment.CommandLine, "/filename")
            Dim nMediaId = Val(GetStringSection2(Environment.CommandLine, "/mediaId"))
            If String.IsNullOrWhiteSpace(sFileName) Or nMediaId <= 0 Then
              Console.WriteLine()
              Console.ForegroundColor = ConsoleColor.Red
              Console.WriteLine("Exit: You must specify a filename and a Media Id using /filename=""<filename>"" /mediaId=<mediaId>")
              Console.ResetColor()
              Console.WriteLine()
              AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "missingFileOrMediaId"))
              ExitMethod("No filename/MediaId")
              WaitForAnyKey()
              Return -1
            End If

            ' The id must pass the database's own check; the message gives the accepted range as 1
            ' to MaxMediaId. This branch closes the database before returning, unlike the earlier
            ' exits.
            If Not .Media.IsMediaIdValid(nMediaId) Then
              Append($"mediaId {nMediaId} is invalid, MaxMediaId is {.DatabaseSettings.Media.MaxMediaId.ToString}")
              Console.WriteLine()
              Console.ForegroundColor = ConsoleColor.Red
              Console.WriteLine($"Exit: You must enter a Media Id from 1 to {.DatabaseSettings.Media.MaxMediaId.ToString}")
              Console.ResetColor()
              Console.WriteLine()
              AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "invalidMediaId"))
              .CloseDatabase()
              ExitMethod("invalid Media Id ")
              WaitForAnyKey()
              Return -1
            End If

            Select Case ActionMode
              Case ActionModeEnum.DeleteMedia
                Dim tag = DeleteMediaItemAsync(nMediaId).GetAwaiter.GetResult
                ' DeleteMediaItemAsync returns a Boolean rather than an exit code, so a failed
                ' delete is mapped to -1 here.
                If Not tag Then Return -1
                sw.Stop()
                AppMetrics.TrackMetric("DeleteMediaDuration", sw.ElapsedMilliseconds)

              ' Media and transport imports share one helper, and so do the two exports; the
              ' helper picks the transport path when the file name ends in .zip.
              Case ActionModeEnum.ImportMediaFile, ActionModeEnum.ImportTransportFile
                Dim tag = ImportMediaFileAsync(sFileName, nMediaId).GetAwaiter.GetResult
                If tag <> 0 Then Return tag
                sw.Stop()
                AppMetrics.TrackMetric("ImportMediaDuration", sw.ElapsedMilliseconds)

              Case ActionModeEnum.ExportMediaFile, ActionModeEnum.ExportTransportFile
                Dim tag = ExportMediaFile(sFileName, nMediaId)
                If tag <> 0 Then Return tag
                sw.Stop()
                AppMetrics.TrackMetric("ExportMediaFileDuration", sw.ElapsedMilliseconds)
            End Select

          ' Batch export of every in-use media id between /startMediaId and /endMediaId into
          ' /exportPath. Each id is written as a .zip transport file.
          Case ActionModeEnum.ExportTransportFiles

            Dim sPath = GetStringSection2(Environment.CommandLine, "/exportPath")
            Dim nStartMediaId = Val(GetStringSection2(Environment.CommandLine, "/startMediaId"))
            Dim nEndMediaId = Val(GetStringSection2(Environment.CommandLine, "/endMediaId"))
            If String.IsNullOrWhiteSpace(sPath) Or nStartMediaId <= 0 Or nEndMediaId <= 0 Then
              Console.WriteLine()
              Console.ForegroundColor = ConsoleColor.Red
              Console.WriteLine("Exit: You must specify a path and a Media Id range using /exportPath=""<exportPath>"" /startMediaId=<startMediaId> /endMediaId=<endMediaId>")
              Console.ResetColor()
              Console.WriteLine()
              AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "missingPathOrMediaIds"))
              ExitMethod("No path/MediaIds")
              WaitForAnyKey()
              Return -1
            Else 'check path exists
              ' Only Valid passes directly. ValidButMissing leads to an attempt to create the
              ' folder, and any other result ends the run, with the result name shown in the
              ' message.
              Dim tag = CheckDirectoryIsValid(sPath, True)
              If tag <> CheckDirectoryResultsEnum.Valid Then
                If tag = CheckDirectoryResultsEnum.ValidButMissing Then
                  If CreateDirectory(sPath, _CMDLineSilent) Then
                    'all good
                  Else
                    Append($"exportPath '{sPath}' does not exist and couldn't be created")
                    Console.WriteLine()
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine($"Exit: exportPath '{sPath}' does not exist and couldn't be created")
                    Console.ResetColor()
                    Console.WriteLine()
                    AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "exportPath cannot be created"))
                    .CloseDatabase()
                    ExitMethod("exportPath cannot be created")
                    WaitForAnyKey()
                    Return -1
                  End If
                Else
                  Append($"exportPath '{sPath}' is not valid ({tag.ToString})")
                  Console.WriteLine()
                  Console.ForegroundColor = ConsoleColor.Red
                  Console.WriteLine($"Exit: exportPath '{sPath}' is not valid ({tag.ToString})")
                  Console.ResetColor()
                  Console.WriteLine()
                  AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "invalidExportPath"))
                  .CloseDatabase()
                  ExitMethod("invalid exportPath")
                  WaitForAnyKey()
                  Return -1
                End If
              End If
            End If

            If Not .Media.IsMediaIdValid(nStartMediaId) Then
              Append($"startMediaId {nStartMediaId} is invalid, MaxMediaId is {.DatabaseSettings.Media.MaxMediaId.ToString}")
              Console.WriteLine()
              Console.ForegroundColor = ConsoleColor.Red
              Console.WriteLine($"Exit: You must enter a startMediaId from 1 to {.DatabaseSettings.Media.MaxMediaId.ToString}")
              Console.ResetColor()
              Console.WriteLine()
              AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "invalidStartMediaId"))
              .CloseDatabase()
              ExitMethod("invalid startMediaId ")
              WaitForAnyKey()
              Return -1
            End If
            If Not .Media.IsMediaIdValid(nEndMediaId) Then
              Append($"endMediaId {nEndMediaId} is invalid, MaxMediaId is {.DatabaseSettings.Media.MaxMediaId.ToString}")
              Console.WriteLine()
              Console.ForegroundColor = ConsoleColor.Red
              Console.WriteLine($"Exit: You must enter an endMediaId from 1 to {.DatabaseSettings.Media.MaxMediaId.ToString}")
              Console.ResetColor()
              Console.WriteLine()
              AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "invalidEndMediaId"))
              .CloseDatabase()
              ExitMethod("invalid endMediaId ")
              WaitForAnyKey()
              Return -1
            End If

            ' Taken before the export starts, so an item changed while the export runs is newer
            ' than the saved stamp and is picked up by the next run of the same group.
            Dim tdateLastModified = DateTime.UtcNow 'save the current modified date for when next export
            'check if we only want items modified after a certain global datetime?
            Dim tagGroup As String = GetStringSection2(Environment.CommandLine, "/lastModifiedAfterGroup")
            Dim updateStampGroup As String = Nothing
            Dim doExport = True
            Dim lastModifiedTime As Date
            If tagGroup > "" Then
              'get the last updated time for the group - we allow multiple groups so we can export different types at different times.
              updateStampGroup = $"AutoExportTransportFile.LastModifiedAfter.{tagGroup.Replace(" ", "-")}"
              Console.ResetColor()
              Console.WriteLine($"Exportings items that have modified since '{tagGroup}' was last checked")
              Dim beenUpdated = _MyriadDatabase.DatabaseSettings.Setting(updateStampGroup, "")
              ' A group with no stored date exports nothing on its first run but still stores the
              ' stamp below, so the next run exports only items changed after this moment.
              If Not IsDate(beenUpdated) Then
                'never been exported before so don't export anything this time, but next time will export any modified after cutoff time.
                doExport = False
                Console.ForegroundColor = ConsoleColor.Yellow
                Console.WriteLine("First time this group has been used, so nothing will be exported this time, but all items modified after now will be.")
              ElseIf DateTime.TryParse(beenUpdated, lastModifiedTime) Then
                ' The stamp is written in round-trip "o" format further down. Here it is parsed
                ' back and normalised to UTC to match the LastModifiedDateUtc column.
                lastModifiedTime = lastModifiedTime.ToUniversalTime
                Console.WriteLine($"Exporting any items modified since {lastModifiedTime.ToLocalTime.ToString("g")}")
              Else
                doExport = False 'just being sure
              End If
            Else
              'check if they specified a last modified time.
              Dim tdate = GetStringSection2(Environment.CommandLine, "/lastModifiedAfter")
              ' A one-off cutoff is read only when no group is given; it is not stored anywhere,
              ' so every run has to pass it again.
              If tdate > "" Then
                Dim dateCutOff = ParseDate(tdate)
                lastModifiedTime = dateCutOff.ToUniversalTime
              End If
            End If

            If doExport Then
              'prepare sql filter
              Dim filter As String = Nothing
              Dim param As List(Of Data.SqlClient.SqlParameter) = Nothing
              ' lastModifiedTime stays Date.MinValue when neither option gave a date, in which
              ' case no filter is added and every id in use in the range is exported. The cutoff
              ' is passed as a SQL parameter rather than as text in the filter.
              If lastModifiedTime > Date.MinValue Then
                filter &= " AND [LastModifiedDateUtc]>@LastModifiedDateUtc"
                If param Is Nothing Then param = New List(Of Data.SqlClient.SqlParameter)
                param.Add(New Data.SqlClient.SqlParameter("@LastModifiedDateUtc", Data.SqlDbType.DateTime) With {.Value = lastModifiedTime})
              End If

              'get all items in the range of interest.
              Dim tag = _MyriadDatabase.Media.ReadIdsInUse(nStartMediaId, nEndMediaId, False, filter, param, _CMDLineSilent)
              If tag Is Nothing OrElse tag.Count = 0 Then
                Console.ResetColor()
                Console.WriteLine("No items have been modified, so nothing to export.")
              Else
                For Each nMediaId In tag
                  Dim exported As Boolean
                  ' The destination is the export path joined with the item's file title plus
                  ' ".zip", which makes ExportMediaFile take its transport-file branch.
                  Dim tag2 = ExportMediaFile($"{System.IO.Path.Combine(sPath, $"{MyriadMedia.GetMediaItemFileTitle(nMediaId)}.zip")}", nMediaId, exported)
                  ' The first non-zero result, or an item that is not exported, stops the batch and
                  ' skips the close, save and stamp below.
                  If tag2 <> 0 Then Return tag2
                  If Not exported Then Return -1
                Next
              End If
            End If

            'save the last updated time
            If updateStampGroup > "" Then _MyriadDatabase.DatabaseSettings.Setting(updateStampGroup, "") = tdateLastModified.ToString("o")
            sw.Stop()
            AppMetrics.TrackMetric("ExportTransportFilesDuration", sw.ElapsedMilliseconds)

        End Select
        Console.WriteLine($"Closing database '{sDatabaseName}'")
        ' The database is closed here for every action branch that reaches the end without an
        ' early return.
        .CloseDatabase()

      End With
    End With

    ' Persists LastProfile and LastDatabase only on the success path.
    My.Settings.Save()
    Console.WriteLine()
    ' Setting the property to Nothing also clears the actions mirror and so unhooks all progress
    ' event handlers before exit.
    Progress = Nothing
    WaitForAnyKey()
    AppMetrics.TrackEvent("Finished")
    ExitMethod("Success")
    Return 0
  End Function

  ''' <summary>
  ''' Keeps the console window open for interactive runs; silent runs never wait for a key.
  ''' </summary>
  Private Sub WaitForAnyKey()
    If Not _CMDLineSilent Then
      Console.WriteLine("Press any key to finish.")
      Console.ReadKey()
    End If
  End Sub

  ''' <summary>
  ''' Writes the station's log items between the two local times to the file named by /filename.
  ''' Returns -1 on missing options or a failed save, and 0 otherwise, including when the range
  ''' holds no items.
  ''' </summary>
  Private Function ExportLog(startDateLocal As Date, endDateLocal As Date) As Integer

    Console.WriteLine($"Exporting from {startDateLocal.ToString("g")} to {endDateLocal.ToString("g")}")

    With _MyriadDatabase

      Dim filename = GetStringSection2(Environment.CommandLine, "/filename")
      If String.IsNullOrWhiteSpace(filename) Then
        Console.WriteLine()
        Console.ForegroundColor = ConsoleColor.Red
        Console.WriteLine("Exit: You must specify a filename using /filename=""<filename>""")
        Console.ResetColor()
        Console.WriteLine()
        AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "missingFilename"))
        ExitMethod("No filename")
        WaitForAnyKey()
        Return -1
      End If

      ' Station resolution, repeated in each log helper: a /StationId that is a key of Stations
      ' wins. Otherwise a single local or network station is used, and with none or several the
      ' run ends and lists "id ('name')" for each.
      Dim stationId As Integer = -1
      If stationId < 0 Then
        Dim tagstation = GetStringSection2(Environment.CommandLine, "/StationId")
        If tagstation > "" Then
          Console.WriteLine($"Checking command line station '{tagstation}' exists...")
          If .Stations.ContainsKey(Val(tagstation)) Then
            stationId = Val(tagstation)
          Else
            tagstation = ""
          End If
        End If
      End If

      If stationId < 0 Then
        Dim sAvailableStations As String = ""
        Dim stations = .ReadStationInfos(StationInfo.StationTypeEnum.LocalOrNetwork, True, True)
        If Not stations Is Nothing AndAlso stations.Count > 0 Then
          sAvailableStations = New String(String.Join(", ", stations.Select(Function(d) $"{d.StationId} ('{d.StationName}')").ToArray))
          If stations.Count = 1 Then stationId = stations.First.StationId
        End If
        If stationId < 0 Then
          Console.ForegroundColor = ConsoleColor.Red
          Console.WriteLine()
          Console.WriteLine("Exit: You need to specify which station to open using the command line /StationId=<StationId>")
          Console.WriteLine()
          Console.ResetColor()
          If sAvailableStations > "" Then
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("Available stations are : " & sAvailableStations)
            Console.WriteLine()
            Console.ResetColor()
          End If
          AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "noStationId"))
          ExitMethod("No stations found")
          WaitForAnyKey()
          Return -1
        End If
      End If

      Console.WriteLine($"Connecting to station '{stationId}'...")
      Progress = New ProgressClass
      ' Progress is created first so the log file writer below can report through the same console
      ' bar.
      Dim log = DirectCast(.GetSharedPlayoutLog(stationId, _CMDLineSilent), MyriadLog)

      Console.WriteLine("Reading Log Items...")
      ' The read spans from the start hour's first sequence to the end time's last sequence, both
      ' worked out in UTC.
      Dim tag = log.ReadItems(MyriadLog.GetSequenceWithHourStartIndex(startDateLocal.ToUniversalTime),
                              MyriadLog.GetSequenceWithLastIndex(endDateLocal.ToUniversalTime),
                              LogItem.AdditionalInfoEnum.AdditionalInfoMask, "", _CMDLineSilent)
      Dim success As Boolean
      If Not tag Is Nothing AndAlso tag.Count > 0 Then

        ' Every item read is added to the file object before one save call writes them all; the
        ' start time passed to the save is converted to UTC.
        Dim logFile As New ScheduledLogFile(_MyriadDatabase, stationId, Progress)
        For Each l In tag
          logFile.AddLogItem(l)
        Next
        Console.WriteLine("Writing Log Items to '{0}'...", filename)
        success = logFile.SaveLogItemsToFile(filename, startDateLocal.ToUniversalTime)
        If success Then
          Console.ForegroundColor = ConsoleColor.Green
        Else
          Console.ForegroundColor = ConsoleColor.Red
        End If
        Console.WriteLine()
        Console.WriteLine("Result: " & If(success, "Success", "Failed!"))
        Console.ResetColor()
        ' CInt(True) is -1 in VB, so this metric records -1 for success and 0 for failure.
        Dim properties = New Dictionary(Of String, Double) From {{"result", CInt(success)}}
        Dim additionalProperites = New Dictionary(Of String, String) From {{"fileType", System.IO.Path.GetExtension(filename)}}
        AppMetrics.TrackEvent("LogExported", additionalProperites, properties)
        logFile = Nothing
        If Not success Then Return -1

      End If

      Return 0

    End With

  End Function

  ''' <summary>
  ''' Returns -1 only when an existing destination file cannot be removed. The export outcome is
  ''' reported on the console, in metrics and in exported, and 0 is returned either way.
  ''' </summary>
  Private Function ExportMediaFile(destFileName As String, mediaId As Integer, Optional ByRef exported As Boolean = False) As Integer

    'delete the existing media file
    With _MyriadDatabase

      Append($"filename='{destFileName}', mediaId={mediaId}")

      ' An existing file at the destination is deleted first, and failing to delete it is the only
      ' case that returns -1.
      If CheckFileExists(destFileName) Then
        Try
          DFSDelete(destFileName)
        Catch ex As Exception
          Dim sErr = ReportError("deleting the existing file", ex)
          Console.WriteLine()
          Console.ForegroundColor = ConsoleColor.Red
          Console.WriteLine($"Exit: {sErr}")
          Console.ForegroundColor = ConsoleColor.Gray
          Console.WriteLine()
          AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "existingFileDeleteFail"))
          ExitMethod("couldn't delete file")
          WaitForAnyKey()
          Return -1
        End Try
      End If

      Console.WriteLine()
      Progress = New ProgressClass
      Progress.AddAction($"Exporting Media item  {mediaId.ToString} to file '{destFileName}' ")
      Dim doSuccess As Boolean

      ' A .zip destination, compared case-insensitively, is written as a transport file. Any other
      ' extension is written as audio in the format the extension implies.
      If System.IO.Path.GetExtension(destFileName).Equals(".zip", StringComparison.InvariantCultureIgnoreCase) Then
        Dim param As New MyriadMedia.ExportTransportFileParams With {.Progress = _Progress}
        doSuccess = .Media.ExportTransportFile(mediaId, destFileName, param, _CMDLineSilent)
      Else
        Dim param As New MyriadMedia.ExportFileParams With {.Progress = _Progress}
        With param
          .AudioFormat = New Multimedia5.AudioFormat
          .AudioFormat.FormatType = Multimedia5.AudioFormat.GetAudioFormatTypeFromFileExtension(destFileName)
          ' MP3, WAV and TWOLAME formats are given a bit rate of 256; other formats keep the
          ' AudioFormat default.
          Select Case .AudioFormat.FormatType
            Case Multimedia5.AudioFormat.FormatTypeEnum.MP3,
               Multimedia5.AudioFormat.FormatTypeEnum.WAV,
               Multimedia5.AudioFormat.FormatTypeEnum.TWOLAME
              .AudioFormat.BitRate = 256
          End Select
        End With
        doSuccess = .Media.ExportMediaFile(mediaId, destFileName, param, _CMDLineSilent)
      End If

      If doSuccess Then
        Console.ForegroundColor = ConsoleColor.Green
      Else
        Console.ForegroundColor = ConsoleColor.Red
      End If
      Console.WriteLine()
      Console.WriteLine("Result: " & If(doSuccess, "Success", "Failed!"))
      Console.ResetColor()
      Dim properties = New Dictionary(Of String, Double) From {{"result", CInt(doSuccess)}}
      Dim additionalPropeties = New Dictionary(Of String, String) From {{"fileType", System.IO.Path.GetExtension(destFileName)}}
      AppMetrics.TrackEvent("MediaFileExported", additionalPropeties, properties)
      ' The batch export loop reads this flag to stop on the first item that failed to export.
      exported = doSuccess

      Return 0

    End With

  End Function


  ''' <summary>
  ''' Runs the station's auto scheduler over the UTC form of the local range and returns 0 when it
  ''' reports success, or -1 otherwise.
  ''' </summary>
  Private Async Function ScheduleLogAsync(startDateLocal As Date, endDateLocal As Date) As Task(Of Integer)

    With _MyriadDatabase

      Console.WriteLine($"Scheduling from {startDateLocal.ToString("g")} to {endDateLocal.ToString("g")}")

      Dim stationId As Integer = -1
      If stationId < 0 Then
        Dim tagstation = GetStringSection2(Environment.CommandLine, "/StationId")
        If tagstation > "" Then
          Console.WriteLine($"Checking command line station '{tagstation}' exists...")
          If .Stations.ContainsKey(Val(tagstation)) Then
            stationId = Val(tagstation)
          Else
            tagstation = ""
          End If
        End If
      End If

      If stationId < 0 Then
        Dim sAvailableStations As String = ""
        Dim stations = .ReadStationInfos(StationInfo.StationTypeEnum.LocalOrNetwork, True, True)
        If Not stations Is Nothing AndAlso stations.Count > 0 Then
          sAvailableStations = New String(String.Join(", ", stations.Select(Function(d) $"{d.StationId} ('{d.StationName}')").ToArray))
          If stations.Count = 1 Then stationId = stations.First.StationId
        End If
        If stationId < 0 Then
          Console.ForegroundColor = ConsoleColor.Red
          Console.WriteLine()
          Console.WriteLine("Exit: You need to specify which station to open using the command line /StationId=<StationId>")
          Console.WriteLine()
          Console.ResetColor()
          If sAvailableStations > "" Then
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("Available stations are : " & sAvailableStations)
            Console.WriteLine()
            Console.ResetColor()
          End If
          AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "noStationId"))
          ExitMethod("No stations found")
          WaitForAnyKey()
          Return -1
        End If
      End If

      Console.WriteLine($"Connecting to station '{stationId}'...")
      Progress = New ProgressClass
      Dim autoScheduler As New AutoSchedule(_MyriadDatabase, stationId)

      ' The callback carries the current Progress so the scheduler's progress reaches the console
      ' bar.
      Dim callback As New AppCallbackHandler With {.Progress = Progress}
      Dim params As New AutoSchedule.AutoScheduleParams(Nothing, startDateLocal.ToUniversalTime, endDateLocal.ToUniversalTime, AutoSchedule.AutoScheduleParams.ReasonEnum.manualSchedule) With {
            .AppCallback = callback
          }

      Dim tag = Await autoScheduler.AutoScheduleAsync(params)
      Console.WriteLine()
      ' The hour count is rounded by CInt. A range of 09:00:00 to 11:59:59 is 2.9997 hours, which
      ' is recorded as 3.
      Dim additionalProperties = New Dictionary(Of String, Double) From {{"numberHoursToImport", CInt((endDateLocal - startDateLocal).TotalHours)}, {"result", CInt(tag)}}
      AppMetrics.TrackEvent("LogsScheduled", , additionalProperties)
      Return If(tag, 0, -1)
    End With

  End Function

  ''' <summary>
  ''' Imports the main log, the advert log or both for the station over the UTC range. Past the
  ''' setup checks it returns 0 whatever the import results are; those results only reach the
  ''' metrics.
  ''' </summary>
  Private Async Function ImportLogAsync(startDateLocal As Date, endDateLocal As Date) As Task(Of Integer)

    ' /overwrite is a substring match anywhere in the command line and is passed to both imports.
    Dim overWriteExisting As Boolean = (Environment.CommandLine.IndexOf("/overwrite", StringComparison.InvariantCultureIgnoreCase) >= 0)

    With _MyriadDatabase

      Console.WriteLine($"Importing from {startDateLocal.ToString("g")} to {endDateLocal.ToString("g")}")

      'check the requested import mode
      Dim importModes As ImportLogsModeFlags = ImportLogsModeFlags.Unknown
      ' Mode words are matched as substrings and OR-ed together: "Main,Adverts" gives 1 Or 2 = 3,
      ' "music" counts as main and "ads" as adverts. A /mode that matches no word leaves the flags
      ' at 0, so neither import runs and 0 is returned. Without /mode, both are imported.
      Dim sMode = GetStringSection2(Environment.CommandLine, "/mode")
      If sMode > "" Then
        If sMode.IndexOf("main", StringComparison.InvariantCultureIgnoreCase) >= 0 Then importModes = importModes Or ImportLogsModeFlags.MainLogs
        If sMode.IndexOf("music", StringComparison.InvariantCultureIgnoreCase) >= 0 Then importModes = importModes Or ImportLogsModeFlags.MainLogs
        If sMode.IndexOf("advert", StringComparison.InvariantCultureIgnoreCase) >= 0 Then importModes = importModes Or ImportLogsModeFlags.AdvertLogs
        If sMode.IndexOf("ads", StringComparison.InvariantCultureIgnoreCase) >= 0 Then importModes = importModes Or ImportLogsModeFlags.AdvertLogs
        If sMode.IndexOf("all", StringComparison.InvariantCultureIgnoreCase) >= 0 Then importModes = importModes Or ImportLogsModeFlags.All
      Else
        importModes = ImportLogsModeFlags.All
      End If

      Dim stationId As Integer = -1
      If stationId < 0 Then
        Dim tagstation = GetStringSection2(Environment.CommandLine, "/StationId")
        If tagstation > "" Then
          Console.WriteLine($"Checking command line station '{tagstation}' exists...")
          If .Stations.ContainsKey(Val(tagstation)) Then
            stationId = Val(tagstation)
          Else
            tagstation = ""
          End If
        End If
      End If

      If stationId < 0 Then
        Dim sAvailableStations As String = ""
        Dim stations = .ReadStationInfos(StationInfo.StationTypeEnum.LocalOrNetwork, True, True)
        If Not stations Is Nothing AndAlso stations.Count > 0 Then
          sAvailableStations = New String(String.Join(", ", stations.Select(Function(d) $"{d.StationId} ('{d.StationName}')").ToArray))
          If stations.Count = 1 Then stationId = stations.First.StationId
        End If
        If stationId < 0 Then
          Console.ForegroundColor = ConsoleColor.Red
          Console.WriteLine()
          Console.WriteLine("Exit: You need to specify which station to open using the command line /StationId=<StationId>")
          Console.WriteLine()
          Console.ResetColor()
          If sAvailableStations > "" Then
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("Available stations are : " & sAvailableStations)
            Console.WriteLine()
            Console.ResetColor()
          End If
          AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "noStationId"))
          ExitMethod("No stations found")
          WaitForAnyKey()
          Return -1
        End If
      End If

      Console.WriteLine($"Connecting to station '{stationId}'...")
      Progress = New ProgressClass
      Dim log = DirectCast(.GetSharedPlayoutLog(stationId, _CMDLineSilent), MyriadLog)
      ' A log is imported only when its settings have import enabled and a file path. When that
      ' log was the only one requested, the run ends; when the other log was also requested, a
      ' message is printed and processing goes on.
      If (importModes And ImportLogsModeFlags.MainLogs) <> 0 Then
        If Not (log.StationSettings.MainLogs.IsImportEnabled And log.StationSettings.MainLogs.HasFilePath) Then
          If importModes = ImportLogsModeFlags.MainLogs Then
            'only log file specified, and not valid...
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine()
            Console.WriteLine("Exit: There are no file locations setup for main log import in the database settings")
            Console.WriteLine()
            Console.ResetColor()
            AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "noMainLogImportFilename"))
            .CloseDatabase()
            ExitMethod("no import filename")
            WaitForAnyKey()
            Return -1
          Else
            'doesn't matter
            Console.WriteLine("Main Log disabled - No file locations setup for main log import in the database settings")
          End If
        Else

          Console.WriteLine()
          Console.WriteLine("Importing Main log...")
          Dim importParams As New MyriadLog.ImportLogParams
          With importParams
            .StartDateUtc = startDateLocal.ToUniversalTime
            .EndDateUtc = endDateLocal.ToUniversalTime
            .OverwriteExisting = overWriteExisting
            .Reporting = MyriadLog.ImportLogReportingEnum.None
            .Progress = _Progress
          End With

          Dim tag = Await log.ImportLogAsync(importParams)
          Console.WriteLine()
          Dim additionalProperties = New Dictionary(Of String, Double) From {
          {"numberHoursToImport", CInt((endDateLocal - startDateLocal).TotalHours)},
          {"overWriteExisting", CInt(overWriteExisting)},
          {"result", CInt(tag)}}
          AppMetrics.TrackEvent("MainLogsImported", , additionalProperties)
        End If
      End If

      If (importModes And ImportLogsModeFlags.AdvertLogs) <> 0 Then
        If Not (log.StationSettings.AdvertLogs.IsImportEnabled And log.StationSettings.AdvertLogs.HasFilePath) Then
          If importModes = ImportLogsModeFlags.AdvertLogs Then
            'only log file specified, and not valid...
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine()
            Console.WriteLine("Exit: There are no file locations setup for advert log import in the database settings")
            Console.WriteLine()
            Console.ResetColor()
            AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "noAdLogImportFilename"))
            .CloseDatabase()
            ExitMethod("no import filename")
            WaitForAnyKey()
            Return -1
          Else
            'doesn't matter
            Console.WriteLine("Advert Log disabled - No file locations setup for advert log import in the database settings")
          End If
        Else

          Console.WriteLine()
          Console.WriteLine("Importing Advert log...")
          ' The advert merge takes its range, flags, reporting and progress through the
          ' constructor. Overwriting existing breaks follows the /overwrite switch.
          Dim importParams As New MyriadLog.MergeAdvertLogsParams(startDateLocal.ToUniversalTime, endDateLocal.ToUniversalTime, True, MyriadLog.ImportLogReportingEnum.None, _Progress) With {
            .OverWriteExistingBreaks = overWriteExisting
          }
          Dim tag = Await log.MergeAdvertLogAsync(importParams)
          Console.WriteLine()

          ' The merge result supplies its success flag and its break and advert counts to the
          ' metrics event.
          Dim additionalProperties = New Dictionary(Of String, Double) From {{"numberHoursToImport", CInt((endDateLocal - startDateLocal).TotalHours)},
                                                                             {"result", CInt(tag.Success)},
                                                                             {"totalBreaksFound", tag.TotalBreaksFound},
                                                                             {"totalAdvertsMerged", tag.TotalAdvertsMerged}}

          AppMetrics.TrackEvent("AdLogsImported", , additionalProperties)
        End If
      End If
      Return 0
    End With

  End Function

  ''' <summary>
  ''' Deletes the station's log hours over the UTC form of the local range and returns 0 when the
  ''' deletion reports success, or -1 otherwise.
  ''' </summary>
  Private Async Function RemoveLogAsync(startDateLocal As Date, endDateLocal As Date) As Task(Of Integer)

    With _MyriadDatabase

      Console.WriteLine($"Removing from {startDateLocal.ToString("g")} to {endDateLocal.ToString("g")}")

      Dim stationId As Integer = -1
      If stationId < 0 Then
        Dim tagstation = GetStringSection2(Environment.CommandLine, "/StationId")
        If tagstation > "" Then
          Console.WriteLine($"Checking command line station '{tagstation}' exists...")
          If .Stations.ContainsKey(Val(tagstation)) Then
            stationId = Val(tagstation)
          Else
            tagstation = ""
          End If
        End If
      End If

      If stationId < 0 Then
        Dim sAvailableStations As String = ""
        Dim stations = .ReadStationInfos(StationInfo.StationTypeEnum.LocalOrNetwork, True, True)
        If Not stations Is Nothing AndAlso stations.Count > 0 Then
          sAvailableStations = New String(String.Join(", ", stations.Select(Function(d) $"{d.StationId} ('{d.StationName}')").ToArray))
          If stations.Count = 1 Then stationId = stations.First.StationId
        End If
        If stationId < 0 Then
          Console.ForegroundColor = ConsoleColor.Red
          Console.WriteLine()
          Console.WriteLine("Exit: You need to specify which station to open using the command line /StationId=<StationId>")
          Console.WriteLine()
          Console.ResetColor()
          If sAvailableStations > "" Then
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("Available stations are : " & sAvailableStations)
            Console.WriteLine()
            Console.ResetColor()
          End If
          AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "noStationId"))
          ExitMethod("No stations found")
          WaitForAnyKey()
          Return -1
        End If
      End If

      Console.WriteLine($"Connecting to station '{stationId}'...")
      Dim log = DirectCast(.GetSharedPlayoutLog(stationId, _CMDLineSilent), MyriadLog)
      Progress = New ProgressClass
      Dim params As New MyriadLog.DeleteHoursParams With {
        .StartDateUtc = startDateLocal.ToUniversalTime,
        .EndDateUtc = endDateLocal.ToUniversalTime,
        .Progress = Progress,
        .Reporting = MyriadLog.ImportLogReportingEnum.None
        }

      Dim tag = Await log.DeleteHoursAsync(params)
      Console.WriteLine()
      Dim additionalProperties = New Dictionary(Of String, Double) From {
      {"numberHoursRemoved", CInt((endDateLocal - startDateLocal).TotalHours)},
      {"result", CInt(tag)}}
      AppMetrics.TrackEvent("RemoveLogImported", , additionalProperties)
      Return If(tag, 0, -1)
    End With

  End Function

  ''' <summary>
  ''' Replaces the media item at mediaId with the contents of the source file. The source must
  ''' exist, and any item already at that id is deleted first. Returns -1 only for those two checks;
  ''' the import outcome itself is printed and tracked, and 0 is returned either way.
  ''' </summary>
  Private Async Function ImportMediaFileAsync(sourceFileName As String, mediaId As Integer) As Task(Of Integer)

    With _MyriadDatabase

      Append($"filename='{sourceFileName}', mediaId={mediaId}")

      'check the file exists
      If Not CheckFileExists(sourceFileName) Then
        Console.WriteLine()
        Console.WriteLine($"The file '{sourceFileName}' could not be found")
        Console.WriteLine()
        AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "fileNotFound"))
        ExitMethod("File not found")
        WaitForAnyKey()
        Return -1
      End If

      'try deleting the existing media
      Dim existingMedia = Await .Media.ReadItemStatusAsync(mediaId, _CMDLineSilent)
      If Not existingMedia Is Nothing Then
        Console.WriteLine($"Deleting existing Media Item '{existingMedia.ItemTitle} in Media id {mediaId.ToString}...")
        If Not Await .Media.DeleteItemAsync(mediaId, Nothing, _CMDLineSilent) Then
          Append($"couldn't delete existing  {mediaId}")
          Console.WriteLine()
          Console.ForegroundColor = ConsoleColor.Red
          Console.WriteLine($"Exit: You will need to manually delete the existing media item in {mediaId.ToString}")
          Console.ResetColor()
          Console.WriteLine()
          AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "failedToDeleteExisting"))
          .CloseDatabase()
          ExitMethod("failed to delete existing item")
          WaitForAnyKey()
          Return -1
        End If
      End If

      'import the file
      Console.WriteLine()
      Progress = New ProgressClass
      Progress.AddAction($"Importing file '{sourceFileName}' into {mediaId.ToString}")

      Dim tag As MyriadMedia.ImportMediaFileResult
      ' Chosen as in the export, a .zip source is read as a transport file, and any other
      ' extension as a media file.
      If System.IO.Path.GetExtension(sourceFileName).Equals(".zip", StringComparison.InvariantCultureIgnoreCase) Then
        Dim params As New MyriadMedia.ImportTransportFileParams With {.Progress = _Progress}
        tag = Await .Media.ImportTransportFileAsync(mediaId, sourceFileName, params, _CMDLineSilent)
      Else
        Dim params As New MyriadMedia.ImportMediaFileParams With {.Progress = _Progress}
        tag = Await .Media.ImportMediaFileAsync(mediaId, sourceFileName, params, _CMDLineSilent)
      End If

      If tag.Success Then
        Console.ForegroundColor = ConsoleColor.Green
      Else
        Console.ForegroundColor = ConsoleColor.Red
      End If
      Console.WriteLine()
      Console.WriteLine("Result: " & tag.ToString)
      Console.ResetColor()
      Dim properties = New Dictionary(Of String, Double) From {{"result", CInt(tag.Success)}}
      Dim additionalPropeties = New Dictionary(Of String, String) From {{"fileType", System.IO.Path.GetExtension(sourceFileName)}}
      AppMetrics.TrackEvent("MediaFileImported", additionalPropeties, properties)

    End With

    Return 0

  End Function

  ''' <summary>
  ''' Deletes one media item with its progress shown on the console bar. The Boolean result is
  ''' printed, recorded in metrics (-1 for success under CInt) and returned to Main.
  ''' </summary>
  Private Async Function DeleteMediaItemAsync(mediaId As Integer) As Task(Of Boolean)

    With _MyriadDatabase

      Append($"mediaId={mediaId}")

      'try deleting the existing media
      Progress = New ProgressClass
      Progress.AddAction($"Deleting Media id {mediaId.ToString}")

      Dim tag = Await .Media.DeleteItemAsync(mediaId, _Progress, _CMDLineSilent)
      If tag Then
        Console.ForegroundColor = ConsoleColor.Green
      Else
        Console.ForegroundColor = ConsoleColor.Red
      End If
      Console.WriteLine()
      Console.WriteLine("Result: " & If(tag, "Success", "Failed!"))
      Console.ResetColor()
      Dim properties = New Dictionary(Of String, Double) From {{"result", CInt(tag)}}
      AppMetrics.TrackEvent("MediaItemDeleted", , properties)
      Return tag

    End With

  End Function

End Module
