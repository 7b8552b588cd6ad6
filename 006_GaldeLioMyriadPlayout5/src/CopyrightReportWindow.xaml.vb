Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Xml.XPath
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayout5.CopyrightReports
Imports GaldeLio.Common5
Imports CsvHelper
Imports Prism.Commands
Imports System.Windows

Public Class CopyrightReportWindow
    Implements INotifyPropertyChanged

#Region "Private Member Variables"

    ''' <summary>
    ''' Used here only to record the ExportToCSV event with its values and metrics.
    ''' </summary>
    Private _Metrics As New WindowWatcher(Me)
    ''' <summary>
    ''' Cache of media items keyed by media ID, kept for the window's lifetime so that an item used
    ''' by many rows or columns is read from the database at most once; an item that is not found is
    ''' never cached.
    ''' </summary>
    Private _ReadMediaItems As New Dictionary(Of Integer, MediaItem)

#End Region

#Region "Constructors, destructors, etc"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

#End Region

#Region "INotifyPropertyChanged Interface"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every property setter calls this with its own name as a string literal, so renaming a
    ''' property means updating that literal or bindings stop refreshing.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region "CommandExportToCsv Property"


    '''<summary>
    ''' Holds the ExportToCsvCommand Command object
    ''' This property defines the command.
    '''</summary>
    Private _ExportToCsvCommand As New DelegateCommand(AddressOf ExportToCsvAsync, AddressOf CanExportToCsv)


    Public ReadOnly Property ExportToCsvCommand As DelegateCommand
        Get
            Return _ExportToCsvCommand
        End Get
    End Property


    '''<summary>
    ''' Is CanExportToCsv true?
    ''' This property defines whether the CommandExportToCsv Command is allowed to run.
    '''</summary>
    Private Function CanExportToCsv() As Boolean

        ' The null-conditional chain yields an empty nullable when there are no results, and
        ' Equals(True) turns that into False, so export is enabled only when the result list
        ' exists and has at least one row.
        Return (Me?.CopyrightReportItems?.Any).Equals(True)

    End Function

    ''' <summary>
    ''' Exports the Copyright Report results to a file in "comma separated values" (CSV) format.
    ''' </summary>
    Private Async Sub ExportToCsvAsync()

        '# Get the filename to save to from the user.
        '  Use the SaveFileDialog prepared with the correct filter for CSV files
        EnterMethod2(DebugMode.Normal)
        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog
        Dim defaultFilterIndex As Integer = 1
        Dim defaultInitialDirectory As String = ""
        saveFileDialog.Filter = "CSV File (*.csv)|*.csv"
        ' IIf maps a -1 index to the first filter; with the value set just above, index 1 is used,
        ' and only the CSV filter exists.
        saveFileDialog.FilterIndex = CInt(IIf(defaultFilterIndex = -1, 1, defaultFilterIndex))
        If defaultInitialDirectory > "" Then
            Dim checkResult = CheckDirectoryIsValid(defaultInitialDirectory, True)
            If checkResult = 0 Then saveFileDialog.InitialDirectory = defaultInitialDirectory
        End If
        saveFileDialog.Title = "Which file do you want to export the results to?"
        ' The dialog asks before overwriting, because CreateText below truncates an existing file
        ' without asking.
        saveFileDialog.OverwritePrompt = True
        saveFileDialog.FileName = "*.csv"
        saveFileDialog.DefaultExt = "csv"
        Try
            Dim userResult = saveFileDialog.ShowDialog(Me)
            ' A cancelled dialog returns False and ends the export before IsBusy is set or
            ' anything is written.
            If Not userResult Then Exit Sub
        Catch ex As Exception
            ReportError("displaying the 'Save as' dialog window to determine the location to Export the csv file to ", ex, False)
            Exit Sub
        End Try
        Dim filename = saveFileDialog.FileName
        saveFileDialog = Nothing

        ' IsBusy is set here and cleared in the Finally, so every outcome after this point,
        ' failures included, resets it.
        Me.IsBusy = True
        Try

            Using waitCursor As New WaitCursor

                ' CreateText replaces any existing file. The writers are disposed before the
                ' metrics and the message below, so the file is complete and closed by the time
                ' the user is offered its folder.
                Using sw As IO.TextWriter = File.CreateText(filename)
                    Using csv As New CsvWriter(sw)
                        With csv.Configuration
                            ' The header line is written by hand from the column titles below, so
                            ' CsvHelper's own header record is turned off.
                            .HasHeaderRecord = False
                            ' The separator comes from the template's csvExportSeparator setting,
                            ' which defaults to a comma, and is passed through
                            ' RestoreTypographics2 before use.
                            .Delimiter = RestoreTypographics2(Me.CopyrightReport.CsvExportSeparator)
                            If .Delimiter = "," Then
                                ' With a comma separator, only fields that contain a comma, a
                                ' double quote or a line break are quoted, and blank fields never
                                ' are. Other separators keep CsvHelper's own quoting rules.
                                .ShouldQuote = Function(str, context) Not String.IsNullOrWhiteSpace(str) AndAlso (str.Contains(",") OrElse str.Contains("""") OrElse str.Contains(vbCr) OrElse str.Contains(vbLf))
                            End If
                            .CultureInfo = CultureInfo.CurrentCulture

                        End With

                        '## Write the column headers
                        For i = 0 To Me.CopyrightReport.Columns.Count - 1
                            ' Titles are written in Columns order, which is the same index used
                            ' for each row's Values, so headers line up with the data beneath
                            ' them.
                            csv.WriteField(Me.CopyrightReport.Columns(i).Title)
                        Next
                        ' Closes the header line; each NextRecordAsync ends one record.
                        Await csv.NextRecordAsync

                        '## Write the results, one per line
                        For i = 0 To Me.CopyrightReportItems.Count - 1
                            ' Each row holds exactly one value per column, added in column order
                            ' when the report was run, so every line has as many fields as the
                            ' header.
                            For j = 0 To Me.CopyrightReportItems(i).Values.Count - 1
                                csv.WriteField(Me.CopyrightReportItems(i).Values(j))
                            Next
                            Await csv.NextRecordAsync
                        Next
                    End Using
                End Using

                ' Metrics are gathered on a best-effort basis: any error while collecting them is
                ' swallowed so it cannot fail an export whose file is already written.
                Dim optionalValues As New Dictionary(Of String, String)
                Dim optionalMetrics As New Dictionary(Of String, Double)
                Try
                    ' With no rows, only the format name is sent, without hour or result counts.
                    If Me.CopyrightReportItems.Any Then
                        Dim cris = Me.CopyrightReportItems
                        ' Hours between the play start of the first row and that of the last row,
                        ' which is a true span only when rows are in start-time order. For
                        ' example, rows starting at 09:00 and 17:30 give 8.5.
                        optionalMetrics("hourCount") = (cris.LastOrDefault.PlayLog.StartDateLocal - cris.FirstOrDefault.PlayLog.StartDateLocal).TotalHours
                        optionalMetrics("resultsCount") = cris.Count
                    End If
                    ' The null-conditional keeps a missing report from throwing here.
                    optionalValues("format") = Me.CopyrightReport?.Name

                Catch ex As Exception
                End Try
                _Metrics.TrackEvent("ExportToCSV", optionalValues, optionalMetrics)

            End Using

            Dim openLocationResult = MessageBox.Show($"Your Copyright Report has been saved to {filename}.{Environment.NewLine}{Environment.NewLine}Do you want to open this location in Explorer ?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question)
            If openLocationResult = MessageBoxResult.Yes Then
                Try
                    ' The /select switch opens the folder with the file highlighted, and the path
                    ' is quoted so spaces survive. A failure to launch Explorer is ignored,
                    ' because the export itself has already succeeded.
                    Process.Start("explorer.exe", "/select,""" & filename & """")
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
            ' A failure while writing is reported, and the possibly partial file is deleted so no
            ' truncated CSV is left behind; a failed delete is ignored.
            ReportError($"writing the Copyright Report to the file '{filename})", ex, False)
            Try
                File.Delete(filename)
            Catch exIgnore As Exception
            End Try
            Exit Sub
        Finally
            ' Runs after success, after failure and after the early Exit Sub in the Catch alike.
            Me.IsBusy = False
            ExitMethod2(DebugMode.Normal)
        End Try

    End Sub

#End Region

#Region "CopyrightReport Property"

    ''' <summary>
    ''' Contains the list of Copyright Report File definitions that can be run.
    ''' </summary>
    Private _AvailableCopyrightReports As List(Of CopyrightReportFile)
    ''' <summary>
    ''' Gets or sets the list of Copyright Report File definitions that can be run.
    ''' </summary>
    ''' <value>
    ''' The Available Copyright Report Files 
    ''' </value>
    Public Property AvailableCopyrightReports() As List(Of CopyrightReportFile)
        Get
            Return _AvailableCopyrightReports
        End Get
        Set(ByVal value As List(Of CopyrightReportFile))
            ' A Nothing field counts as changed, so assigning while unset always notifies, even
            ' when the value assigned is Nothing.
            If _AvailableCopyrightReports Is Nothing OrElse Not _AvailableCopyrightReports.Equals(value) Then
                _AvailableCopyrightReports = value
                NotifyPropertyChanged("AvailableCopyrightReports")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contains the Copyright Report File definition that is being displayed/exported on screen
    ''' </summary>
    Private WithEvents _CopyrightReport As CopyrightReportFile
    ''' <summary>
    ''' Gets or sets CopyrightReport
    ''' This property changes NotifyPropertyChanged.
    ''' </summary>
    ''' <value>
    ''' The Copyright Report -on Screen -being displayed and/or exported
    ''' </value>
    Public Property CopyrightReport() As CopyrightReportFile
        Get
            Return _CopyrightReport
        End Get
        Set(ByVal value As CopyrightReportFile)
            ' Changing the report re-evaluates RunReportCommand, which is enabled only while a
            ' report is selected.
            If _CopyrightReport Is Nothing OrElse Not _CopyrightReport.Equals(value) Then
                _CopyrightReport = value
                NotifyPropertyChanged("CopyrightReport")
                RunReportCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contains the results of the Copoyright Report as defined in the Copyright Report File
    ''' </summary>
    Private _CopyrightReportItems As List(Of CopyrightReportResult)
    ''' <summary>
    ''' Gets or sets the results of the Copoyright Report as defined in the Copyright Report File
    ''' </summary>
    ''' <value>
    ''' The Copyright Report results
    ''' </value>
    Public Property CopyrightReportItems() As List(Of CopyrightReportResult)
        Get
            Return _CopyrightReportItems
        End Get
        Set(ByVal value As List(Of CopyrightReportResult))
            ' Assigning results, or Nothing on a cleared or failed run, re-evaluates the export
            ' command.
            If _CopyrightReportItems Is Nothing OrElse Not _CopyrightReportItems.Equals(value) Then
                _CopyrightReportItems = value
                NotifyPropertyChanged("CopyrightReportItems")
                ExportToCsvCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contains the list of Pay Log Items that will be used in the Copyright Report.
    ''' </summary>
    Private _PlayLogs As List(Of PlayLogItemViewModel)
    ''' <summary>
    ''' Gets or sets the list of Pay Log Items that will be used in the Copyright Report.
    ''' </summary>
    ''' <value>
    ''' The Pay Log Items
    ''' </value>
    Public Property PlayLogs() As List(Of PlayLogItemViewModel)
        Get
            Return _PlayLogs
        End Get
        Set(ByVal value As List(Of PlayLogItemViewModel))
            If _PlayLogs Is Nothing OrElse Not _PlayLogs.Equals(value) Then
                _PlayLogs = value
                NotifyPropertyChanged("PlayLogs")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contains the Myriad Database object that holds this report's data.
    ''' </summary>
    Private _MyriadDatabase As MyriadDatabase
    ''' <summary>
    ''' Gets or sets the Myriad Database object that holds this report's data.
    ''' </summary>
    ''' <value>
    ''' The Myriad Database that holds this reports data
    ''' </value>
    Public Property MyriadDatabase() As MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(ByVal value As MyriadDatabase)
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                _MyriadDatabase = value
                NotifyPropertyChanged("MyriadDatabase")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contains a flag indicating that the report is busy running
    ''' </summary>
    Private _IsBusy As Boolean
    ''' <summary>
    ''' Gets or sets a flag indicating that the report is busy running
    ''' </summary>
    ''' <value>
    ''' Whether this report's results are busy being produced
    ''' </value>
    Public Property IsBusy() As Boolean
        Get
            Return _IsBusy
        End Get
        Set(ByVal value As Boolean)
            ' Boolean Equals compares values, so notifications fire only on a real change.
            If Not _IsBusy.Equals(value) Then
                _IsBusy = value
                NotifyPropertyChanged("IsBusy")
            End If
        End Set
    End Property


#End Region

#Region "CommandRunReport Property"


    '''<summary>
    ''' Holds the RunReport Command object
    ''' This property defines the command.
    '''</summary>
    Private _RunReportCommand As New DelegateCommand(AddressOf ExecuteRunReportAsync, AddressOf CanExecuteRunReport)


    Public ReadOnly Property RunReportCommand As DelegateCommand
        Get
            Return _RunReportCommand
        End Get
    End Property


    '''<summary>
    ''' Is CanExecuteRunReport true?
    ''' This property defines whether the CommandRunReport Command is allowed to run.
    '''</summary>
    Private Function CanExecuteRunReport() As Boolean
        ' Only a selected template is checked; PlayLogs and MyriadDatabase are expected to be set
        ' by the time a run starts.
        Return (CopyrightReport IsNot Nothing)
    End Function


    ''' <summary>
    ''' Reads a public property by name from the object's runtime type through InvokeMember. A
    ''' Nothing input returns Nothing at once, and any error is logged at maximum debug level and
    ''' swallowed. In both cases the caller gets Nothing, and the cell is left blank rather than the
    ''' run failing.
    ''' </summary>
    Private Function GetOutputValueFromProperty(propertyInfo As PropertyInfo,
                                              inputObject As Object) As Object

        If inputObject Is Nothing Then Return Nothing

        Dim returnValue As Object
        EnterMethod2(DebugMode.Maximum)
        returnValue = Nothing
        Try
            returnValue = inputObject.GetType().InvokeMember(propertyInfo.Name, Reflection.BindingFlags.GetProperty, Nothing, inputObject, Nothing)
        Catch ex As Exception
            AppendException(DebugMode.Maximum, ex)
        Finally
            ExitMethod2(DebugMode.Maximum)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Removes the grid columns and the results; the results becoming Nothing also disables export
    ''' until the next run.
    ''' </summary>
    Public Sub ClearReport()
        Me.ReportsGridView.Columns.Clear()
        Me.CopyrightReportItems = Nothing
    End Sub

    ''' <summary>
    ''' Executes the RunReport Command
    ''' </summary>
    Private Async Sub ExecuteRunReportAsync()

        EnterMethod2(DebugMode.Normal)
        ' IsBusy and the progress window are cleaned up in the Finally below, whether the run
        ' succeeds or fails.
        Me.IsBusy = True
        Using waitCursor As New WaitCursor
            ' Owned by this window so it stays above it, and shown modelessly so the run can keep
            ' updating its progress.
            Dim progressWindow As New ProgressBarWindow
            progressWindow.Owner = Me
            progressWindow.Progress.CurrentActionCaption = "Reading Copyright Report results"
            progressWindow.Show()

            Try

                '## Set up the columns for the resulting display

                Me.ClearReport()
                For i = 0 To Me.CopyrightReport.Columns.Count - 1

                    Dim thisCprtReportColumn = Me.CopyrightReport.Columns(i)

                    Dim gridViewColumn As New GridViewColumn
                    ' Column i binds to index i of each result's Values, which is why every row
                    ' gets exactly one value per column, in the same order.
                    gridViewColumn.DisplayMemberBinding = New Binding($"Values[{i}]")
                    gridViewColumn.Header = thisCprtReportColumn.Title
                    ' The template width is applied both through the FixedColumn attached property
                    ' and directly on the column.
                    Itenso.Windows.Controls.ListViewLayout.FixedColumn.SetWidth(gridViewColumn, thisCprtReportColumn.Width)
                    gridViewColumn.Width = thisCprtReportColumn.Width
                    Me.ReportsGridView.Columns.Add(gridViewColumn)

                Next

                '## "Reflect" for relevant properties
                Dim mediaItemType = GetType(MediaItem)
                Dim mediaCopyrightType = GetType(MediaCopyright)
                Dim playLogType = GetType(PlayLogItem)

                '## Run the report
                Dim reportItems As New List(Of CopyrightReportResult)
                Dim playLogReportItems As New List(Of PlayLogReportItem)
                ' With collateResults set, all plays of one media item share a single row;
                ' otherwise each play gets its own row.
                If Me.CopyrightReport.CollateResults Then

                    '## Build a list of PayLogs that are aggregated together (by Media Item ID), in order
                    Dim listOfItems As New Dictionary(Of Integer, List(Of PlayLogItemViewModel))
                    For Each playlog In Me.PlayLogs
                        ' Plays in preview mode are left out unless the template sets
                        ' includePreview.
                        If playlog.PlayLog.PreviewMode = False OrElse Me.CopyrightReport.IncludePreview = True Then
                            ' Groups every included play by MediaId, so one report row is later
                            ' produced per distinct media item, holding all of its plays.
                            If listOfItems.ContainsKey(playlog.PlayLog.MediaId) = False Then listOfItems.Add(playlog.PlayLog.MediaId, New List(Of PlayLogItemViewModel))
                            listOfItems(playlog.PlayLog.MediaId).Add(playlog)
                        End If
                    Next

                    '## Run the report results to screen
                    ' ***
                    ' NOTE: to display aggregated/"collated" results,
                    ' each result line contains a review of the FIRST play log object
                    ' ***
                    For Each mediaId In listOfItems.Keys
                        Dim thisPlayLogItem As New PlayLogReportItem
                        thisPlayLogItem.PlayLogs = listOfItems.Item(mediaId)
                        playLogReportItems.Add(thisPlayLogItem)
                    Next

                Else
                    ' Without collation, each included play becomes a row of its own containing
                    ' just that play.
                    For Each playlog In Me.PlayLogs
                        If playlog.PlayLog.PreviewMode = False OrElse Me.CopyrightReport.IncludePreview = True Then
                            Dim thisPlayLogItem As New PlayLogReportItem
                            thisPlayLogItem.PlayLogs.Add(playlog)
                            playLogReportItems.Add(thisPlayLogItem)
                        End If
                    Next

                End If

                '## Report on the items
                For iRow = 0 To playLogReportItems.Count - 1

                    ' Percentage of rows finished before this one; with 4 rows it reports 0, 25,
                    ' 50 and 75.
                    progressWindow.Progress.CurrentActionProgress = 100 * (iRow / playLogReportItems.Count)

                    Dim pl = playLogReportItems(iRow)
                    Dim reportItem As New CopyrightReportResult
                    ' The first play of the group stands for the row, and the export metrics read
                    ' its start date.
                    reportItem.PlayLog = If(pl Is Nothing, Nothing, pl.PlayLogs.FirstOrDefault)

                    For iColumn = 0 To Me.CopyrightReport.Columns.Count - 1

                        Dim thisCprtReportColumn = Me.CopyrightReport.Columns(iColumn)
                        Dim RawFieldValue As Object = Nothing
                        Dim UseFirstRecordOnly As Boolean = False

                        ' A blank placeholder keeps Values(iColumn) addressable, so any column
                        ' that yields no value, unknown sources included, stays an empty cell.
                        reportItem.Values.Add("") 'placeholder
                        ' FieldSource is matched case-insensitively and with surrounding spaces
                        ' ignored.
                        Select Case thisCprtReportColumn.FieldSource.ToLower.Trim
                            Case "playlog"

                                ' Field names here are lower-cased but not trimmed, unlike under
                                ' the other sources.
                                Select Case thisCprtReportColumn.FieldName.ToLower
                                    Case "playdate"
                                        ' Under collation a row stands for many plays, so this
                                        ' per-play value is not read, and the formatting step
                                        ' below skips the column, leaving it blank.
                                        UseFirstRecordOnly = CopyrightReport.CollateResults
                                        If Not UseFirstRecordOnly Then RawFieldValue = pl.PlayLogs(0).PlayLog.StartDateTimeUtc.ToLocalTime
                                    Case "playdatehour"
                                        UseFirstRecordOnly = CopyrightReport.CollateResults
                                        ' Builds an hour band from the local start time: a start
                                        ' at 14:30 gives the date followed by 14-15, and a start
                                        ' at 23:10 gives the date followed by 23-00, because only
                                        ' the hour of the next hour is shown.
                                        If Not UseFirstRecordOnly Then RawFieldValue = pl.PlayLogs(0).PlayLog.StartDateTimeUtc.ToLocalTime.ToString("dd-MM-yyyy HH") & "-" & pl.PlayLogs(0).PlayLog.StartDateTimeUtc.ToLocalTime.AddHours(1).ToString("HH")
                                    Case "playtime"
                                        UseFirstRecordOnly = CopyrightReport.CollateResults
                                        If Not UseFirstRecordOnly Then RawFieldValue = pl.PlayLogs(0).PlayLog.StartDateTimeUtc.ToLocalTime.TimeOfDay
                                    Case "duration"
                                        UseFirstRecordOnly = CopyrightReport.CollateResults
                                        If Not UseFirstRecordOnly Then RawFieldValue = RoundUpToSecond(pl.PlayLogs(0).PlayLog.PlayedDuration)
                                    Case "computerid"
                                        UseFirstRecordOnly = CopyrightReport.CollateResults
                                        If Not UseFirstRecordOnly Then RawFieldValue = pl.PlayLogs(0).PlayLog.PlayedLocationId
                                    Case "computername"
                                        UseFirstRecordOnly = CopyrightReport.CollateResults
                                        If Not UseFirstRecordOnly Then RawFieldValue = pl.PlayLogs(0).LocationName
                                    Case "musictitle", "producttitle"
                                        ' Title, artist and station name are read from the first
                                        ' play even under collation, unlike the per-play fields
                                        ' above.
                                        RawFieldValue = pl.PlayLogs(0).ItemTitle
                                    Case "artistname"
                                        RawFieldValue = pl.PlayLogs(0).FirstArtistName
                                    Case "stationname"
                                        RawFieldValue = pl.PlayLogs(0).StationName
                                    Case "playcount"
                                        ' Number of plays in the row: always 1 without collation,
                                        ' and the size of the group with it.
                                        RawFieldValue = pl.PlayLogs.Count
                                    Case Else
                                        ' Any other name is looked up as a property of
                                        ' PlayLogItem. GetProperty is case-sensitive here, so the
                                        ' name must match the property's exact casing, even though
                                        ' the special names above are matched in any case.
                                        Dim fieldInfo = playLogType.GetProperty(thisCprtReportColumn.FieldName)
                                        ' An unknown field name throws, and the outer Catch then
                                        ' discards the whole run rather than just this column.
                                        If fieldInfo Is Nothing Then Throw New FormatException($"Column {iColumn + 1}: could not find the <fieldName> '{thisCprtReportColumn.FieldName}' on PlayLog, or it is inaccessible.")
                                        RawFieldValue = GetOutputValueFromProperty(fieldInfo, pl.PlayLogs(0).PlayLog)
                                End Select

                            Case "other"
                                Select Case thisCprtReportColumn.FieldName.ToLower.Trim

                                    Case "literal"
                                        ' A literal column outputs its fieldFormat text unchanged.
                                        ' With no fieldFormat element, the value stays Nothing and
                                        ' the cell is blank.
                                        RawFieldValue = thisCprtReportColumn.FieldFormat
                                    Case "stationname"
                                        UseFirstRecordOnly = CopyrightReport.CollateResults
                                        If Not UseFirstRecordOnly Then
                                            ' A play whose station ID is not in the database's
                                            ' station list gets an empty name instead of failing.
                                            If MyriadDatabase.Stations.ContainsKey(pl.PlayLogs(0).PlayLog.StationId) Then
                                                RawFieldValue = MyriadDatabase.Stations(pl.PlayLogs(0).PlayLog.StationId).StationName
                                            Else
                                                RawFieldValue = ""
                                            End If
                                        End If
                                    Case "stationcallletters"
                                        UseFirstRecordOnly = CopyrightReport.CollateResults
                                        ' Call letters and location come from database settings
                                        ' with an empty default and do not depend on the play.
                                        If Not UseFirstRecordOnly Then RawFieldValue = MyriadDatabase.DatabaseSettings.Setting("StationCallLetters", "")
                                    Case "stationlocation"
                                        UseFirstRecordOnly = CopyrightReport.CollateResults
                                        If Not UseFirstRecordOnly Then RawFieldValue = MyriadDatabase.DatabaseSettings.Setting("StationLocation", "")
                                    Case Else
                                        'NOOP leave default
                                End Select

                            Case "mediaitem"

                                ' The property is checked before the media item is read, so a bad
                                ' field name fails the run even for rows whose item cannot be
                                ' found.
                                Dim fieldInfo = mediaItemType.GetProperty(thisCprtReportColumn.FieldName)
                                If fieldInfo Is Nothing Then Throw New FormatException($"Column {iColumn + 1}: could not find the <fieldName> '{thisCprtReportColumn.FieldName}' on MediaItem, or it is inaccessible.")
                                ' The item is read through the cache, so several media columns on
                                ' one row cost at most one database read.
                                Dim thisMediaItem = Await ReadMediaItemFromPlayLogAsync(pl.PlayLogs(0))
                                If thisMediaItem Is Nothing Then
                                    ' A missing media item becomes an error message in the cell,
                                    ' so the rest of the report still runs.
                                    RawFieldValue = $"Error: Media Item {pl.PlayLogs(0).PlayLog.MediaId} not found."
                                Else
                                    RawFieldValue = GetOutputValueFromProperty(fieldInfo, thisMediaItem)
                                End If


                            Case "mediaitem.copyright"

                                Dim thisMediaItem = Await ReadMediaItemFromPlayLogAsync(pl.PlayLogs(0))
                                Dim success As Boolean = False
                                If thisMediaItem IsNot Nothing Then
                                    Select Case thisCprtReportColumn.FieldName.ToLower
                                        ' Both sides are lower-cased, so the template's casing of
                                        ' these two names does not matter.
                                        Case "MusicDuration".ToLower
                                            If thisMediaItem.Copyright.HasMusicDurationOverride Then
                                                RawFieldValue = RoundUpToSecond(thisMediaItem.Copyright.MusicDuration)
                                            Else
                                                RawFieldValue = RoundUpToSecond(thisMediaItem.MediaLength.Length)
                                            End If
                                            success = True
                                        Case "TotalDuration".ToLower
                                            If thisMediaItem.Copyright.HasTotalDurationOverride Then
                                                RawFieldValue = RoundUpToSecond(thisMediaItem.Copyright.TotalDuration)
                                            Else
                                                RawFieldValue = RoundUpToSecond(thisMediaItem.MediaLength.Length)
                                            End If
                                            success = True
                                    End Select
                                End If
                                ' Fields other than the two durations fall back to reflection over
                                ' MediaCopyright, and so do the durations when the media item is
                                ' missing.
                                If success = False Then
                                    Dim fieldInfo = mediaCopyrightType.GetProperty(thisCprtReportColumn.FieldName)
                                    If fieldInfo Is Nothing Then
                                        Throw New FormatException($"Column {iColumn + 1}: could not find the <fieldName> '{thisCprtReportColumn.FieldName}' on MediaItem.Copyright, or it is inaccessible.")
                                    Else
                                        If thisMediaItem Is Nothing Then
                                            RawFieldValue = $"Error: Media Item {pl.PlayLogs(0).PlayLog.MediaId} not found."
                                        Else
                                            RawFieldValue = GetOutputValueFromProperty(fieldInfo, thisMediaItem.Copyright)
                                        End If
                                    End If
                                End If

                            Case "mediaitem.customfields"
                                Dim thisMediaItem = Await ReadMediaItemFromPlayLogAsync(pl.PlayLogs(0))
                                If thisMediaItem IsNot Nothing Then
                                    ' Val reads the leading number of the field name, so a
                                    ' non-numeric name gives 0. That is outside the accepted range
                                    ' of 1 to the custom field count, so the cell is left blank.
                                    Dim customFieldId = Val(thisCprtReportColumn.FieldName)
                                    If customFieldId >= 1 AndAlso customFieldId <= thisMediaItem.CustomFields.Count Then
                                        RawFieldValue = thisMediaItem.CustomFields(CInt(customFieldId))
                                    End If
                                End If

                            Case "mediaitem.artists"

                                Dim thisMediaItem = Await ReadMediaItemFromPlayLogAsync(pl.PlayLogs(0))
                                If thisMediaItem IsNot Nothing Then

                                    ' Artist indexes are zero-based here, so 0 is the first
                                    ' artist. Val turns a non-numeric name into 0, which also
                                    ' selects the first artist, and an index past the end leaves
                                    ' the cell blank.
                                    Dim artistIndex = Val(thisCprtReportColumn.FieldName)
                                    If artistIndex >= 0 AndAlso artistIndex <= thisMediaItem.Artists.Count - 1 Then
                                        RawFieldValue = thisMediaItem.Artists(CInt(artistIndex)).ArtistName
                                    End If

                                End If


                        End Select

                        '## Format Value and add to report
                        If UseFirstRecordOnly = False AndAlso Not RawFieldValue Is Nothing Then
                            ' Reached only for a column that produced a value not suppressed by
                            ' collation; without a fieldFormat the value is simply converted with
                            ' ToString.
                            If Not String.IsNullOrWhiteSpace(thisCprtReportColumn.FieldFormat) Then

                                If TypeOf RawFieldValue Is TimeSpan Then
                                    Dim timeSpanValue = CType(RawFieldValue, TimeSpan)
                                    ' A format of 0 gives the total seconds, so 3 minutes 5
                                    ' seconds becomes 185.
                                    Select Case thisCprtReportColumn.FieldFormat
                                        Case "0"
                                            reportItem.Values(iColumn) = CStr(timeSpanValue.TotalSeconds)
                                        Case Else
                                            ' Custom TimeSpan formats need escaped colons, so
                                            ' h:mm:ss is turned into h\:mm\:ss before use; 1 hour
                                            ' 2 minutes 3 seconds then prints as 1:02:03.
                                            reportItem.Values(iColumn) = timeSpanValue.ToString(thisCprtReportColumn.FieldFormat.Replace(":", "\:"))
                                    End Select
                                ElseIf TypeOf RawFieldValue Is DateTime Then
                                    Dim dateValue = CType(RawFieldValue, DateTime)
                                    Select Case thisCprtReportColumn.FieldFormat
                                        Case "yyyyq"
                                            ' yyyyq is handled here rather than by ToString: the
                                            ' four-digit year is followed by whatever ToQuarter
                                            ' returns for that date.
                                            reportItem.Values(iColumn) = dateValue.ToString("yyyy") & ToQuarter(dateValue)
                                        Case Else
                                            ' Other date formats go straight to DateTime.ToString,
                                            ' so both standard and custom .NET date format strings
                                            ' work.
                                            reportItem.Values(iColumn) = dateValue.ToString(thisCprtReportColumn.FieldFormat)
                                    End Select
                                Else
                                    ' Values of any other type ignore fieldFormat and use
                                    ' ToString.
                                    reportItem.Values(iColumn) = RawFieldValue.ToString
                                End If

                            Else

                                reportItem.Values(iColumn) = RawFieldValue.ToString

                            End If
                        End If

                    Next

                    '## Add it to the report
                    reportItems.Add(reportItem)

                Next

                '## Show the report
                Me.CopyrightReportItems = reportItems

            Catch ex As Exception
                ' Any error, including an unknown field name, leaves no partial results and
                ' disables export.
                Me.CopyrightReportItems = Nothing
                ReportError($"displaying the Copyright Report '{Me.CopyrightReport.Name}'", ex, False)
                Exit Try

            Finally

                ' Closes the progress window and clears IsBusy whatever the outcome.
                progressWindow.Close()
                progressWindow = Nothing
                Me.IsBusy = False
                ExitMethod2(DebugMode.Normal)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads the Media Item that a play log refers to, using the cache of Media Items already read where possible.
    ''' </summary>
    Private Async Function ReadMediaItemFromPlayLogAsync(pl As PlayLogItemViewModel) As Task(Of MediaItem)

        EnterMethod2(DebugMode.Maximum)
        Dim foundMediaItem As MediaItem
        Try
            ' A media item already attached to the play log wins, and it also refreshes the cache
            ' entry for its ID.
            If pl.PlayLog.MediaItem IsNot Nothing Then
                foundMediaItem = pl.PlayLog.MediaItem
                If Not _ReadMediaItems.ContainsKey(pl.PlayLog.MediaId) Then
                    _ReadMediaItems.Add(pl.PlayLog.MediaId, foundMediaItem)
                Else
                    _ReadMediaItems(pl.PlayLog.MediaId) = foundMediaItem
                End If
            ElseIf _ReadMediaItems.ContainsKey(pl.PlayLog.MediaId) Then
                ' Otherwise, an item cached earlier for the same ID is reused.
                foundMediaItem = _ReadMediaItems(pl.PlayLog.MediaId)
            Else
                ' Only on a cache miss is the database read, on a thread-pool thread so the window
                ' stays responsive.
                foundMediaItem = Await Task.Run(Function() MyriadDatabase.Media.ReadItem(pl.PlayLog.MediaId, CType(4032, MediaItem.AdditionalInfoEnum), False, True))
                ' A Nothing result is not cached, so a missing item is looked up again for every
                ' later row and column that needs it.
                If foundMediaItem IsNot Nothing Then
                    _ReadMediaItems.Add(pl.PlayLog.MediaId, foundMediaItem)
                End If
            End If
        Catch ex As Exception
            ' Errors are rethrown, so a failed read ends the whole run in the caller's Catch.
            Throw
        Finally
            ExitMethod2(DebugMode.Maximum)
        End Try

        Return foundMediaItem

    End Function

#End Region

#Region "Event Handers"


    Private Sub CopyrightReportWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' WPF bindings format values with the element's Language rather than the thread culture,
        ' so this makes dates and numbers in the grid follow the user's regional settings.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        Call RemoveWindowControlBoxes(Me)

        '## Read the report templates
        Me.AvailableCopyrightReports = ReadReports()
        ' ReadReports never returns Nothing, so this test only catches an empty list. With no
        ' reports, the window stays open with no report selected, and Run stays disabled.
        If Me?.AvailableCopyrightReports?.Any = False Then
            MessageBox.Show("There are no available Copyright Reports to be run.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        '## Default to the first report definition
        Me.CopyrightReport = Me.AvailableCopyrightReports.FirstOrDefault

    End Sub

    ''' <summary>
    ''' Reads the raw XML report files from disk and takes note of every valid Copyright Report file found (and displays them to the User).
    ''' </summary>
    ''' <returns> The Copyright Report File specifications.</returns>
    Private Function ReadReports() As List(Of CopyrightReportFile)

        EnterMethod2(DebugMode.Normal)
        Me.IsBusy = True
        Dim reports As New List(Of CopyrightReportFile)

        Try

            '## Read the report definition files
            Dim reportDirectory = Path.Combine(MyriadDatabase.FileLocations.Reports, "Copyright", "Templates")
            For Each cprtReportTemplateFile In My.Computer.FileSystem.GetFiles(reportDirectory, FileIO.SearchOption.SearchAllSubDirectories, "*.xml")

                Dim reportXDoc As Xml.Linq.XDocument = Nothing
                Try
                    ' Malformed XML is logged here and then reported below as not loaded.
                    reportXDoc = Xml.Linq.XDocument.Load(cprtReportTemplateFile)
                Catch exL As Exception
                    AppendException2(exL)
                End Try
                If reportXDoc Is Nothing Then
                    Append($"The report file {cprtReportTemplateFile} could not be loaded.", DebugMode.Normal, DebugIndent.None)
                Else

                    Dim reportRoot = reportXDoc.XPathSelectElement("copyrightReport")
                    If reportRoot Is Nothing Then
                        Append($"The report file {cprtReportTemplateFile} has no <copyrightReport> element.", DebugMode.Normal, DebugIndent.None)
                    Else
                        Dim settingsRoot = reportRoot.XPathSelectElement("settings")
                        If settingsRoot Is Nothing Then
                            Append($"The report file {cprtReportTemplateFile} has no <settings> element.", DebugMode.Normal, DebugIndent.None)
                        Else

                            Dim cprtReportFile As New CopyrightReportFile
                            ' Missing settings fall back to defaults: no collation, a comma
                            ' separator and previews excluded.
                            cprtReportFile.CollateResults = ReadSettingFromXml(Of Boolean)(reportRoot, "./settings/collateResults", False)
                            cprtReportFile.CsvExportSeparator = RestoreTypographics2(ReadSettingFromXml(reportRoot, "./settings/csvExportSeparator", ","))
                            cprtReportFile.IncludePreview = ReadSettingFromXml(Of Boolean)(reportRoot, "./settings/includePreview", False)
                            Dim thisVersion As Version = Nothing
                            ' The optional appVersion attribute is stored only when it parses as a
                            ' Version; otherwise Version is left unset.
                            Dim xa = reportRoot.Attribute("appVersion")
                            If xa IsNot Nothing Then
                                If Version.TryParse(xa.Value, thisVersion) Then cprtReportFile.Version = thisVersion
                            End If
                            ' settingsRoot is reused from here on as a scratch variable for each
                            ' element read.
                            settingsRoot = reportRoot.Element("name")
                            If settingsRoot Is Nothing Then
                                Dim fileInfo As New FileInfo(cprtReportTemplateFile)
                                ' Without a name element, the file name minus its extension is
                                ' used, so Reports.xml is listed as Reports.
                                cprtReportFile.Name = fileInfo.Name.Replace(fileInfo.Extension, "")
                            Else
                                cprtReportFile.Name = settingsRoot.Value
                            End If
                            cprtReportFile.Filename = cprtReportTemplateFile

                            '## Read the columns
                            Dim xeColumns = reportRoot.Element("settings").Elements("column")
                            Dim columns As New List(Of CopyrightReportColumn)
                            ' Each column needs key, title, position, width, fieldSource and
                            ' fieldName, with position and width parsed as integers; fieldFormat
                            ' is optional. A bad column is logged and skipped, but the report is
                            ' still added with its remaining columns, possibly none.
                            For iColumn = 0 To xeColumns.Count - 1
                                Try
                                    Dim xeColumn = xeColumns.ElementAtOrDefault(iColumn)
                                    settingsRoot = xeColumn.Element("key")
                                    If String.IsNullOrWhiteSpace(settingsRoot?.Value) Then
                                        Throw New FormatException($"The <key> for column definition {iColumn + 1} is undefined.")
                                    End If
                                    Dim column As New CopyrightReportColumn
                                    column.Key = settingsRoot.Value
                                    settingsRoot = xeColumn.Element("title")
                                    If String.IsNullOrWhiteSpace(settingsRoot?.Value) Then
                                        Throw New FormatException($"The <title> for column definition {iColumn + 1} is undefined.")
                                    End If
                                    column.Title = settingsRoot.Value
                                    settingsRoot = xeColumn.Element("position")
                                    If Not Integer.TryParse(settingsRoot?.Value, column.Position) Then
                                        Throw New FormatException($"The <position> for column definition {iColumn + 1} could not be parsed.")
                                    End If
                                    settingsRoot = xeColumn.Element("width")
                                    If Not Integer.TryParse(settingsRoot?.Value, column.Width) Then
                                        Throw New FormatException($"The <width> for column definition {iColumn + 1} could not be parsed.")
                                    End If
                                    settingsRoot = xeColumn.Element("fieldSource")
                                    If String.IsNullOrWhiteSpace(settingsRoot?.Value) Then
                                        Throw New FormatException($"The <fieldSource> for column definition {iColumn + 1} is undefined.")
                                    End If
                                    column.FieldSource = settingsRoot.Value
                                    settingsRoot = xeColumn.Element("fieldName")
                                    If String.IsNullOrWhiteSpace(settingsRoot?.Value) Then
                                        Throw New FormatException($"The <fieldName> for column definition {iColumn + 1} is undefined.")
                                    End If
                                    column.FieldName = settingsRoot.Value
                                    settingsRoot = xeColumn.Element("fieldFormat")
                                    If settingsRoot IsNot Nothing Then
                                        column.FieldFormat = settingsRoot.Value
                                    End If
                                    columns.Add(column)
                                Catch exC As Exception
                                    Append($"Error parsing copyright report file {cprtReportTemplateFile} : {exC.Message}", DebugMode.Normal, DebugIndent.None)
                                End Try
                            Next
                            ' Columns are ordered by position, not by their order in the file.
                            ' List.Sort is not stable, so columns sharing a position may come out
                            ' in any order.
                            columns.Sort(Function(a, b) a.Position.CompareTo(b.Position))
                            cprtReportFile.Columns.AddRange(columns)


                            reports.Add(cprtReportFile)
                        End If
                    End If

                End If
            Next

        Catch ex As Exception
            ' An error outside a column and outside loading a file's XML ends the scan. Reports
            ' read before it are still returned.
            AppendException2(ex)
            'NOOP reports may be empty
        Finally
            ExitMethod2(DebugMode.Normal)
        End Try

        ' Cleared after the Finally on both the normal and the error path, because the Catch
        ' swallows the error.
        Me.IsBusy = False
        Return reports

    End Function

    ''' <summary>
    ''' Declared through WithEvents, so this handler follows whichever report is assigned to
    ''' _CopyrightReport; it takes no action on the events.
    ''' </summary>
    Private Sub _CopyrightReport_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _CopyrightReport.PropertyChanged
        'NOOP'
    End Sub

#End Region


End Class
