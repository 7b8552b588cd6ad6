' Imports a media pack zip that the user picks, and manages the station tabs in the main window.
' The menu handler shows a docked progress bar with two steps and passes the file and a
' timestamped temp folder to the shared import routine. It then records metrics, notifies other
' running instances, and removes the temp folder and the bar. Each opened station gets a
' MainWindowActiveStation tab that links back to its window, and every add or close of a tab is
' followed by NotifyStationTabsChanged.
Imports GaldeLio.Common5

Imports System.IO

Imports System.Windows
Imports PIEHid32Net
Imports GaldeLio.Publishing5
Imports GaldeLio.MyriadDatabaseCore5
Imports System.ServiceModel
Imports System.Data.SqlClient

Imports GaldeLio.Directory5.SMX
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.LicensingCore5
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadDatabaseCore5.MyriadMedia
Imports System.Windows.Threading
Imports System.Runtime.CompilerServices

Partial Class MainWindow
    Inherits Window


#Region "Menu options"
    Private Async Sub ImportMediaPackMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles ImportMediaPackMenuItem.Click

        ' Ask the user which file(s) they want to import
        Dim OpenFileDlg As New Microsoft.Win32.OpenFileDialog()

        With OpenFileDlg
            .Filter = "Media Pack Files|*.zip"
            .FilterIndex = 0
            .Title = "Select a Media Pack to import:"

            .CheckFileExists = True
            .Multiselect = False
            .DefaultExt = "zip"
            .FileName = ""
        End With

        ' If the user cancelled, do nothing
        If OpenFileDlg.ShowDialog() <> True Then
            Exit Sub
        End If

        ' Get the selected file(s) - though this is restricted to single files
        Dim ImportFiles = OpenFileDlg.FileNames.Where(Function(f) Not String.IsNullOrWhiteSpace(f)).ToArray

        If ImportFiles.Length > 0 Then ' This should always happen unless we're operating on some shared network drive
            Dim ProgBar = My.Application.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
            ProgBar.MultiLineCaption = $"Installing media pack '{Path.GetFileNameWithoutExtension(ImportFiles.FirstOrDefault)}'"
            My.Application.DisplayDockedProgressBar(Me, ProgBar)

            ' Each import unpacks into its own subfolder of the temp path, named from the UTC time
            ' to the second, with hyphens and a space in place of characters that folder names
            ' cannot hold.
            Dim TempFolder = Path.Combine(Path.GetTempPath(), "MyriadMediaPack", DateTime.UtcNow.ToString("yyyy-MM-dd HH-mm-ss"))

            Dim CheckUnpackStep = New ProgressItem("Check/unpack Media Pack")
            ProgBar.AddAction(CheckUnpackStep)
            Dim ImportFilesStep = New ProgressItem("Import Media Pack")
            ProgBar.AddAction(ImportFilesStep)

            Dim ImportTimer = Stopwatch.StartNew
            ' The two ProgressItems let the import routine report check/unpack and import progress
            ' separately; the result holds per-item outcomes, or Nothing.
            Dim r = Await DesktopAppShared.ImportMediaPackAsync(ImportFiles.FirstOrDefault, TempFolder, 0, CheckUnpackStep, ImportFilesStep)
            ImportTimer.Stop()

            ' The duration is tracked even when the import returns Nothing.
            My.Application.AppMetrics.TrackMetric("ImportMediaPackDuration", ImportTimer.ElapsedMilliseconds, Nothing)
            If r IsNot Nothing Then
                ' Only outcomes with Success set are counted; five outcomes with two failures give
                ' successCount 3.
                Dim successCount = r.Where(Function(f) f.Success).Count
                Dim properties = New Dictionary(Of String, Double)()
                properties("successCount") = successCount
                My.Application.AppMetrics.TrackEvent("ImportMediaPack", Nothing, properties)
                ' Send a notification about the imported items to other running instances
                Dim n = New GaldeLio.MyriadPlayoutCore5.BulkItemsImportedNotificationMessage(r)
                My.Application.EventNotifier.SendNotification(New EventNotificationStructure(EventNotificationStructure.SourceEnum.App, n))
            End If
            If Directory.Exists(TempFolder) Then
                ' Try to delete the temp folder
                Try
                    ' A recursive delete is tried first. If it throws, Directory.Delete only
                    ' removes the folder when it is already empty, and a second failure is ignored
                    ' so the progress bar is still released.
                    My.Computer.FileSystem.DeleteDirectory(TempFolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
                Catch ex As Exception
                    Try
                        Directory.Delete(TempFolder)
                    Catch ex2 As Exception

                    End Try
                End Try
            End If

            My.Application.ReleaseDockedProgressBar(Me, ProgBar)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Adds the opened station's tab at the end of ActiveStations, so it becomes the current one,
    ''' and loads its settings: its OCP and Myriad Network links connect.
    ''' </summary>
    Private Sub InsertStationIntoWindowCascade(station As ActiveStationInfo)
        Dim stationTab As New MainWindowActiveStation With {.ActiveStationInfo = station, .Owner = Me,
                           .EditClockAssignmentsCommand = EditClockAssignmentsCommand, .ReloadStationSettingsCommand = ReloadStationSettingsCommand}
        ActiveStations.Add(stationTab)
        ' Raised before LoadStationSettings, so HasActiveStation and FirstActiveStation already
        ' include the new tab while its settings load.
        NotifyStationTabsChanged()
        LoadStationSettings(stationTab)
    End Sub

    ''' <summary>
    ''' The station tabs open, copied so that one can close while they are walked.
    ''' </summary>
    Private ReadOnly Property ActiveStationViews As List(Of MainWindowActiveStation)
        Get
            Return ActiveStations.ToList
        End Get
    End Property

    ''' <summary>
    ''' Raises change notices for the two station properties; the insert and ForceClose paths call
    ''' it after ActiveStations gains or loses a tab, so bindings re-read them.
    ''' </summary>
    Friend Sub NotifyStationTabsChanged()
        NotifyPropertyChanged(NameOf(HasActiveStation))
        NotifyPropertyChanged(NameOf(FirstActiveStation))
    End Sub

End Class

#Region "Other windows"
''' <summary>
''' One station tab, holding an ActiveStationInfo, the window-level commands handed in by its owner,
''' and a timing command that forwards to the station's Qae.
''' </summary>
Public Class MainWindowActiveStation

    ''' <summary>
    ''' Set when the tab is inserted into a window; while it is Nothing, ForceClose does nothing.
    ''' </summary>
    Friend Owner As MainWindow

    ''' <summary>
    ''' Closes this station's tab: takes it out of its window's ActiveStations.
    ''' </summary>
    Public Sub ForceClose()
        ' Notifies only when Remove found the tab, so closing an already closed tab raises no
        ' change.
        If Owner IsNot Nothing AndAlso Owner.ActiveStations.Remove(Me) Then Owner.NotifyStationTabsChanged()
    End Sub

    Public Sub New()
        ' Built here, unlike the two commands set by the owner; it keeps no state and looks up the
        ' Qae command each time it runs.
        RecalculateTimingCommand = New Prism.Commands.DelegateCommand(AddressOf ExecuteUpdateTiming, AddressOf CanExecuteUpdateTiming)
    End Sub

    Public Property ActiveStationInfo As ActiveStationInfo

    Public Property EditClockAssignmentsCommand As Prism.Commands.DelegateCommand(Of MainWindowActiveStation)
    Public Property ReloadStationSettingsCommand As Prism.Commands.DelegateCommand(Of MainWindowActiveStation)
    Public Property RecalculateTimingCommand As Prism.Commands.DelegateCommand

    Private Sub ExecuteUpdateTiming()
        ' With no station, no Qae or no command, the call does nothing.
        If Me.ActiveStationInfo?.Qae?.RecalculateTimingCommand IsNot Nothing Then
            Me.ActiveStationInfo.Qae.RecalculateTimingCommand.Execute()
        End If
    End Sub

    Private Function CanExecuteUpdateTiming() As Boolean
        ' Not executable while any link is missing; otherwise it mirrors the Qae command's
        ' CanExecute.
        If Me.ActiveStationInfo?.Qae?.RecalculateTimingCommand Is Nothing Then
            Return False
        Else
            Return Me.ActiveStationInfo.Qae.RecalculateTimingCommand.CanExecute
        End If
    End Function

    ''' <summary>
    ''' Falls back to the type name from Object.ToString when no station is attached.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Me.ActiveStationInfo Is Nothing Then
            Return MyBase.ToString
        Else
            Return Me.ActiveStationInfo.ToString
        End If
    End Function

End Class
#End Region
