' Backs a play log search screen. Assigning a database fills the station and location filter
' lists, each headed by an "all" entry with id -1, and sets the end media id to the database
' maximum. The date range command and those loaders write directly into one shared search
' parameters object. The search command reads that same object, replaces Results with the fetched
' items and sends a metrics event describing the query.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.MyriadDatabaseBase
Imports GaldeLio.MyriadMediaEngineCore5
Imports Prism.Commands

Public Class PlayLogReportViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Receives one SearchPlayLogs event per search, carrying a string dictionary of filter
    ''' settings and a numeric dictionary of measurements.
    ''' </summary>
    Private _Metrics As New ObjectWatcher(Me)

#Region "Properties"
#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region
#End Region

    Public Property MyriadDatabase As MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            ' Assigning the same database again skips the reload. While the field is Nothing, any
            ' assignment, including Nothing, raises the notification, but the loaders run only for
            ' a non-null value.
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                _MyriadDatabase = value
                NotifyPropertyChanged("MyriadDatabase")
                If _MyriadDatabase IsNot Nothing Then
                    LoadStations()
                    LoadLocations()
                    If SearchParams IsNot Nothing Then
                        ' SearchParams is created in its field initializer, so it already exists
                        ' when the constructor assigns the database; MaxMediaId is narrowed with
                        ' CInt.
                        SearchParams.EndMediaId = CInt(_MyriadDatabase.MaxMediaId)
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept private so the view model can only be built with a database.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(database As MyriadDatabase)
        'pre-populate the min/max media id with the database data
        MyriadDatabase = database 'initializes the MaxMediaId filter parameter
    End Sub
    Dim _MyriadDatabase As MyriadDatabase

    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            If Not _IsBusy.Equals(value) Then
                _IsBusy = value
                NotifyPropertyChanged("IsBusy")
            End If
        End Set
    End Property
    Dim _IsBusy As Boolean

    Public Property SearchParams As IPlayLog.ReadDisplayItemsParams
        Get
            Return _SearchParams
        End Get
        Set(value As IPlayLog.ReadDisplayItemsParams)
            If _SearchParams Is Nothing OrElse Not _SearchParams.Equals(value) Then
                _SearchParams = value
                NotifyPropertyChanged("SearchParams")
            End If
        End Set
    End Property
    Dim _SearchParams As New IPlayLog.ReadDisplayItemsParams

    Public ReadOnly Property SearchPlayLogsCommand As New DelegateCommand(AddressOf SearchPlayLogsAsync)
    ''' <summary>
    ''' IsBusy is set before the await and cleared after the results and metrics, so bound controls
    ''' stay busy for the whole search.
    ''' </summary>
    Public Async Sub SearchPlayLogsAsync()
        IsBusy = True
        Dim items = Await _MyriadDatabase.PlayLog.ReadDisplayItemsAsync(_SearchParams, False)

        ' tev holds text properties and tem holds numbers; itemType is recorded only when the item
        ' type filter is switched on.
        Dim tev As New Dictionary(Of String, String)
        tev("onAirOnly") = CStr(_SearchParams.OnAirOnly)
        tev("includePreviews") = CStr(_SearchParams.IncludePreviews)
        If _SearchParams.UseItemType Then tev("itemType") = _SearchParams.ItemType.ToString
        Dim tem As New Dictionary(Of String, Double)
        ' The span requested, whatever comes back; the Today range gives one day less one second,
        ' about 23.9997 hours.
        tem("requestedHourCount") = (_SearchParams.EndDateTimeUtc - _SearchParams.StartDateTimeUtc).TotalHours

        If items Is Nothing Then
            Results = Nothing
        Else
            ' A new collection on every search, so the Results setter always sees a different
            ' reference and notifies.
            Results = New ObservableCollection(Of PlayLogItemViewModel)(items)

            ' The span from the first item's start to the last item's start. Any failure here is
            ' swallowed, and hourCount is then left out of the event.
            Try
                If items.Count > 0 Then
                    tem("hourCount") = (items.LastOrDefault.StartDateLocal - items.FirstOrDefault.StartDateLocal).TotalHours
                Else
                    tem("hourCount") = 0
                End If
            Catch ex As Exception
                'discard
            End Try
            tem("resultsCount") = items.Count
        End If
        ' Sent even when items is Nothing, in which case only requestedHourCount is measured.
        _Metrics.TrackEvent("SearchPlayLogs", tev, tem)
        IsBusy = False
    End Sub
    Public Property Results As ObservableCollection(Of PlayLogItemViewModel)
        Get
            Return _Results
        End Get
        Set(value As ObservableCollection(Of PlayLogItemViewModel))
            If _Results Is Nothing OrElse Not _Results.Equals(value) Then
                _Results = value
                NotifyPropertyChanged("Results")
            End If
        End Set
    End Property
    Private _Results As ObservableCollection(Of PlayLogItemViewModel)

    Public Enum DateTimeSelectionEnum
        Today
        Yesterday
        ThisWeek
        LastWeek
        LastMonth
        LastQuarter
    End Enum
    ''' <summary>
    ''' The parameter is nullable so a null command argument arrives as an empty value, which
    ''' SelectDateRange ignores.
    ''' </summary>
    Public ReadOnly Property SelectDateRangeCommand As DelegateCommand(Of DateTimeSelectionEnum?) = New DelegateCommand(Of DateTimeSelectionEnum?)(AddressOf SelectDateRange)
    Public Sub SelectDateRange(range As DateTimeSelectionEnum?)
        If range.HasValue Then
            Dim firstDayOfWeek As DayOfWeek = Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            Dim weekStart As Date
            Dim today As Date = DateTime.Today
            ' DayOfWeek.Sunday is 0, so with a Monday-first culture the general formula would give
            ' -(0-1) = +1, tomorrow; stepping back 6 days reaches the Monday that began the week.
            If today.DayOfWeek = DayOfWeek.Sunday Then
                If firstDayOfWeek = DayOfWeek.Monday Then 'every other culture will return sunday when today's a sunday
                    weekStart = today.Date.AddDays(-6)
                Else
                    weekStart = today.Date
                End If
            Else
                ' Example: Wednesday (3) with a Monday (1) first day moves back 2 days to Monday.
                weekStart = today.Date.AddDays(-(today.DayOfWeek - firstDayOfWeek))
            End If

            Select Case range.Value
                Case DateTimeSelectionEnum.Today
                    ' Local midnight to 23:59:59 local, both converted to UTC.
                    _SearchParams.StartDateTimeUtc = DateTime.Now.Date.ToUniversalTime
                    _SearchParams.EndDateTimeUtc = DateTime.Now.Date.AddDays(1).AddSeconds(-1).ToUniversalTime
                Case DateTimeSelectionEnum.Yesterday
                    _SearchParams.StartDateTimeUtc = DateTime.Now.Date.AddDays(-1).ToUniversalTime
                    _SearchParams.EndDateTimeUtc = DateTime.Now.Date.AddSeconds(-1).ToUniversalTime
                Case DateTimeSelectionEnum.ThisWeek
                    _SearchParams.StartDateTimeUtc = weekStart.ToUniversalTime
                    ' The end is added to the already converted start, so the week is exactly
                    ' seven days less one second in UTC.
                    _SearchParams.EndDateTimeUtc = _SearchParams.StartDateTimeUtc.AddDays(7).AddSeconds(-1)
                Case DateTimeSelectionEnum.LastWeek
                    _SearchParams.StartDateTimeUtc = weekStart.AddDays(-7).ToUniversalTime
                    _SearchParams.EndDateTimeUtc = _SearchParams.StartDateTimeUtc.AddDays(7).AddSeconds(-1)
                Case DateTimeSelectionEnum.LastMonth
                    ' From the first of the previous month up to one second before the first of
                    ' this month, e.g. today in month 5 gives all of month 4.
                    _SearchParams.StartDateTimeUtc = New Date(today.Year, today.Month, 1).AddMonths(-1).ToUniversalTime
                    _SearchParams.EndDateTimeUtc = New Date(today.Year, today.Month, 1).AddSeconds(-1).ToUniversalTime
                Case DateTimeSelectionEnum.LastQuarter
                    Dim baseQ As New Date(today.Year, today.Month, 1)
                    ' VB Mod keeps the dividend's sign: for month 5, -(4) Mod 3 = -1, moving back
                    ' to month 4, the start of the current quarter. For month 1 the offset is 0,
                    ' so lastQ falls in month 10 of the previous year.
                    baseQ = baseQ.AddMonths(((-1 * (today.Month - 1)) Mod 3))
                    Dim lastQ = baseQ.AddMonths(-3)
                    _SearchParams.StartDateTimeUtc = lastQ.ToUniversalTime
                    ' Ends one second before the current quarter begins.
                    _SearchParams.EndDateTimeUtc = lastQ.AddMonths(3).AddSeconds(-1).ToUniversalTime
            End Select
        End If
    End Sub


    Public Property StationFilterList As List(Of StationInfoViewModel)
        Get
            Return _StationFilterList
        End Get
        Set(value As List(Of StationInfoViewModel))
            If _StationFilterList Is Nothing OrElse Not _StationFilterList.Equals(value) Then
                _StationFilterList = value
                NotifyPropertyChanged("StationFilterList")
            End If
        End Set
    End Property
    Dim _StationFilterList As List(Of StationInfoViewModel)
    ''' <summary>
    ''' Builds the station list with a placeholder first entry, wraps each station with its on-air
    ''' controller and logo filename, then selects the placeholder. If the read returns Nothing, the
    ''' existing list and StationId stay as they are.
    ''' </summary>
    Private Sub LoadStations()
        Dim l = _MyriadDatabase.ReadStationInfos(, , False)
        If l IsNot Nothing Then
            Dim ll As New List(Of StationInfoViewModel)
            Dim ss As New StationInfo
            ss.StationId = -1
            ss.StationName = "<All Stations>"
            ll.Add(New StationInfoViewModel(ss))
            ll.AddRange((From i In l Select New StationInfoViewModel(i) With {.OnAirInformation = _MyriadDatabase.ReadOnAirController(i.StationId, False), .StationLogoFilename = _MyriadDatabase.GetStationLogoFilename(i.StationId)}))
            For Each bos In ll
                ' A parent is matched by StationId within this same list; when no match is found,
                ' FirstOrDefault leaves ParentStation as Nothing.
                If bos.Model.ParentStationId.HasValue Then
                    bos.ParentStation = (From i In ll Where i.Model.StationId = bos.Model.ParentStationId).FirstOrDefault
                End If
            Next
            StationFilterList = ll
            SearchParams.StationId = -1
        End If
    End Sub

    Public Property LocationFilterList As List(Of LocationInfo)
        Get
            Return _LocationFilterList
        End Get
        Set(value As List(Of LocationInfo))
            If _LocationFilterList Is Nothing OrElse Not _LocationFilterList.Equals(value) Then
                _LocationFilterList = value
                NotifyPropertyChanged("LocationFilterList")
            End If
        End Set
    End Property
    Dim _LocationFilterList As List(Of LocationInfo)
    ''' <summary>
    ''' Sorting by name comes before the placeholder is inserted, so "&lt;All Locations&gt;" stays
    ''' first; its id of -1 is then selected in the search parameters.
    ''' </summary>
    Private Sub LoadLocations()
        Dim ll = _MyriadDatabase.ReadLocationInfos(False)
        If ll IsNot Nothing Then
            ll = (From l In ll Order By l.LocationName).ToList
            Dim rl As New List(Of LocationInfo)
            Dim dl As New LocationInfo
            dl.LocationId = -1
            dl.LocationName = "<All Locations>"
            rl.Add(dl)
            rl.AddRange(ll)
            LocationFilterList = rl
            SearchParams.LocationId = -1
        End If
    End Sub

End Class
