Imports Microsoft.Win32
Imports System.Windows
Imports Itenso.Windows.Controls.ListViewLayout
Imports CsvHelper
Imports System.IO
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports Prism.Commands

Public Class PlayLogsReportWindow
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on _ViewModel_PropertyChanged follows whichever
    ''' instance is assigned here.
    ''' </summary>
    Private WithEvents _ViewModel As PlayLogReportViewModel
    Public Property ViewModel() As PlayLogReportViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As PlayLogReportViewModel)
            ' When the field is still Nothing, any value is stored, including Nothing. After that,
            ' the setter only assigns and notifies when Equals reports a different instance.
            If _ViewModel Is Nothing OrElse Not _ViewModel.Equals(value) Then
                _ViewModel = value
                NotifyPropertyChanged("ViewModel")
            End If
        End Set
    End Property

    Private Sub PlayLogsReportWindow_Initialized(sender As System.Object, e As System.EventArgs) Handles Me.Initialized
        ' Uses the thread's culture for binding conversions, so dates and numbers in the window
        ' follow the user's settings instead of WPF's default en-US.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        Me.ViewModel = New PlayLogReportViewModel(My.Application.MyriadDatabase)
    End Sub

    ''' <summary>
    ''' Field initializers run before Initialized fires, so both commands exist before the view
    ''' model does; their CanExecute checks must tolerate a Nothing view model.
    ''' </summary>
    Private _RunCopyrightReportCommand As DelegateCommand = New DelegateCommand(AddressOf RunCopyrightReport, AddressOf CanRunCopyrightReport)
    Public ReadOnly Property RunCopyrightReportCommand As DelegateCommand
        Get
            Return _RunCopyrightReportCommand
        End Get
    End Property
    Private Sub RunCopyrightReport()
        Dim reportWindow As New CopyrightReportWindow()
        reportWindow.Owner = Me
        reportWindow.PlayLogs = ViewModel.Results.ToList
        reportWindow.MyriadDatabase = Me.ViewModel.MyriadDatabase
        reportWindow.ShowDialog()

    End Sub
    Private Function CanRunCopyrightReport() As Boolean
        ' The null-conditional chain yields a nullable Boolean. Comparing it with True turns a
        ' missing view model or missing results into False.
        Return Equals(Me?.ViewModel?.Results?.Any, True)
    End Function

    Private _ExportToCSVCommand As DelegateCommand = New DelegateCommand(AddressOf ExportToCSVAsync, AddressOf CanExportToCSV)
    Public ReadOnly Property ExportToCSVCommand As DelegateCommand
        Get
            Return _ExportToCSVCommand
        End Get
    End Property
    Private Function CanExportToCSV() As Boolean
        Return If(_ViewModel?.Results Is Nothing, False, _ViewModel.Results.Count > 0)
    End Function
    ''' <summary>
    ''' Without these calls, buttons bound to the commands would keep the enabled state they had
    ''' before the search results arrived.
    ''' </summary>
    Private Sub _ViewModel_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _ViewModel.PropertyChanged
        If e.PropertyName = "Results" Then
            Me.ExportToCSVCommand.RaiseCanExecuteChanged()
            Me.RunCopyrightReportCommand.RaiseCanExecuteChanged()
        End If
    End Sub
    ''' <summary>
    ''' Each public property becomes one CSV column, and its name becomes the header text.
    ''' </summary>
    Private Class ExportItem
        Public Property StartDate As String
        Public Property Duration As Double
        Public Property MediaId As Integer
        Public Property Title As String
        Public Property ArtistName As String
        Public Property StationId As Integer
        Public Property StationName As String
        Public Property Location As String
        Public Property LocationNetworkName As String
        Public Property Login As String
        Public Property OnAir As String
        Public Property PlayMode As String
        Public Property Preview As Boolean
        Public Property Reference As String
        Public Property Player As Integer
        Public Property Hardware As String
        Public Sub New()

        End Sub
        Public Sub New(playlogVm As PlayLogItemViewModel)
            With playlogVm
                ' The "o" format writes the UTC start time as a round-trip ISO 8601 string.
                StartDate = .PlayLog.StartDateTimeUtc.ToString("o")
                ' Stored as total seconds, so a play of 3 minutes 30 seconds is exported as 210.
                Duration = .PlayLog.PlayedDuration.TotalSeconds
                MediaId = .PlayLog.MediaId
                Title = .ItemTitle
                ArtistName = .FirstArtistName
                StationId = .PlayLog.StationId
                StationName = .StationName
                Location = .LocationName
                LocationNetworkName = .LocationNetworkName
                Login = .PlayLog.MyriadLoginName
                OnAir = .OnAirCaption
                PlayMode = .PlayLog.PlayMode.ToString
                Preview = .PlayLog.PreviewMode
                Reference = .PlayLog.ExtSchedulerReference
                Player = .PlayLog.PlayerNumber
                ' Hardware state is copied only when its text begins with an opening brace.
                ' Otherwise Hardware stays Nothing and the column is left blank.
                If .PlayLog.HardwareState.Length > 0 AndAlso .PlayLog.HardwareState.FirstOrDefault = "{" Then
                    Hardware = .PlayLog.HardwareState
                End If
            End With
        End Sub
    End Class
    ''' <summary>
    ''' Runs as Async Sub from the command, so exceptions are caught inside rather than returned to
    ''' the caller.
    ''' </summary>
    Public Async Sub ExportToCSVAsync()
        Dim saveDlg As SaveFileDialog = New SaveFileDialog
        Dim _SaveCSVFileInitialDirectoryIndex As Integer = 1
        Dim _SaveCSVFileInitialDirectory As String = ""
        With saveDlg
            .Filter = "CSV File (*.csv)|*.csv"
            .FilterIndex = IIf(_SaveCSVFileInitialDirectoryIndex = -1, 1, _SaveCSVFileInitialDirectoryIndex)

            If _SaveCSVFileInitialDirectory > "" AndAlso CheckDirectoryIsValid(_SaveCSVFileInitialDirectory, True) = CheckDirectoryResultsEnum.Valid Then
                .InitialDirectory = _SaveCSVFileInitialDirectory
            End If

            .Title = "Which file do you want to export the results to?"
            .OverwritePrompt = True
            .FileName = "*.csv"
            ' With DefaultExt set, a name typed without an extension gets ".csv" added by the
            ' dialog.
            .DefaultExt = "csv"
            Try
                ' A cancelled dialog returns False, which ends the export before any file is
                ' created.
                If Not (saveDlg.ShowDialog(Me)) Then Exit Sub
            Catch ex As Exception
                ___BRDebug.ReportError("displaying the 'Save as' dialog window to determine the location to Export the csv file to ", ex, False)
                Exit Sub
            End Try

            Dim FileName As String = .FileName
            With Me._ViewModel
                .IsBusy = True
                Try
                    Using w As TextWriter = File.CreateText(FileName)
                        Using c As CsvWriter = New CsvWriter(w)
                            c.Configuration.HasHeaderRecord = True
                            ' Writes the column names from ExportItem. NextRecordAsync then ends
                            ' the header row, so the first record starts on its own line.
                            c.WriteHeader(GetType(ExportItem))
                            Await c.NextRecordAsync()
                            For Each PlayLog In .Results
                                Try
                                    ' A failure on one record is reported and the loop carries on
                                    ' with the next record. The file is therefore still completed,
                                    ' and the success message still appears.
                                    c.WriteRecord(Of ExportItem)(New ExportItem(PlayLog))
                                    Await c.NextRecordAsync()

                                Catch ex As Exception
                                    ' IsBusy is cleared while the error is reported, then set
                                    ' again before the loop continues.
                                    .IsBusy = False
                                    ___BRDebug.ReportError(String.Format("writing play log {0} ('{1}') to the file '{2}')", PlayLog.PlayLog.Reference, PlayLog.ItemTitle, FileName), ex, False)
                                    .IsBusy = True
                                End Try
                            Next
                        End Using
                        w.Close()
                    End Using
                Catch ex As Exception
                    ' If the file cannot be created or written, the error is reported and the
                    ' method returns without showing the success message.
                    .IsBusy = False
                    ___BRDebug.ReportError(String.Format("writing play logs to the file '{0}')", FileName), ex, False)
                    Exit Sub
                End Try
                .IsBusy = False
            End With
            System.Windows.MessageBox.Show(String.Format("Your CSV file has been written to {0}", FileName), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End With
    End Sub
End Class
