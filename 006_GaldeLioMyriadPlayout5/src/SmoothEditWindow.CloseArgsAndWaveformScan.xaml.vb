' Rescans an audio file's waveform in the background and refreshes an album-title drop-down,
' alongside an event-argument type for close requests. The shared _ScanningWaveform flag is set
' for the length of a scan, and ScanWaveformCommand is told to re-query CanExecute before and
' after. Scan progress is shown in the progress bar. On success the new peak file goes to the
' waveform display; on failure it is discarded.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.WpfExtensions
Imports GaldeLio.MyriadAXWrappers5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.Multimedia5
Imports GaldeLio.Publishing5.ModulePublishing
Imports GaldeLio.Multimedia5.AudioEffects
Imports GaldeLio.Common5
Imports DevComponents.WpfRibbon
Imports Prism.Commands

Partial Public Class SmoothEditWindow
    Inherits RibbonWindow
    Implements INotifyPropertyChanged

#Region "State Variables"


#End Region

#Region "Support Types"
    ''' <summary>
    ''' Event arguments for a close request, letting handlers ask for the window to be hidden;
    ''' HideWindow is False unless set.
    ''' </summary>
    Class CloseDelegateArgs
        Inherits EventArgs
        Public HideWindow As Boolean = False
    End Class
#End Region

#Region "Properties"

#End Region

    Private Async Sub AlbumTitleComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles AlbumTitleComboBox.DropDownOpened
        ' Without a media item or a database media source there is nothing to look up, so the list
        ' is left as it is.
        If (Me._MediaItem Is Nothing) Then Exit Sub
        If (Me._MyriadDatabase Is Nothing OrElse Me._MyriadDatabase.Media Is Nothing) Then Exit Sub

        ' The Tag holds the album title the list was last loaded for. If the title is still "Live"
        ' from the last opening, the database read is skipped.
        If (Me._MediaItem.AlbumTitle IsNot Nothing AndAlso Me._MediaItem.AlbumTitle.Equals(Me.AlbumTitleComboBox.Tag)) Then
            Exit Sub
        End If

        ' Retrieve the last valid list of all available album titles without filtering as it is out of date
        Me.AvailableAlbumTitles = Await Me._MyriadDatabase.Media.ReadAllAlbumTitlesAsync(Me._MediaItem.AlbumTitle)

        ' Store the last edited value as a tag to prevent predicate code from firing between DropDownOpen and SelectionChanged events
        Me.AlbumTitleComboBox.Tag = Me._MediaItem.AlbumTitle
    End Sub

#Region "External Editors & Mixers"

    ''' <summary>
    ''' Starts a scan that reports its result in message boxes, on a thread-pool task.
    ''' </summary>
    Private Async Sub ScanWaveform()
        Await Task.Run(Sub()
                           Me.ScanWaveformAsync(False)
                       End Sub)
    End Sub

    ''' <summary>
    ''' When silentMode is True, both the failure and success message boxes are suppressed, but the
    ''' display and zoom are still updated.
    ''' </summary>
    Private Async Sub ScanWaveformAsync(silentMode As Boolean)
        ' Set before raising CanExecuteChanged so the command sees that a scan is in progress.
        Me._ScanningWaveform = True
        Await Dispatcher.BeginInvoke(
            Sub()
                Me.ScanWaveformCommand.RaiseCanExecuteChanged()
            End Sub
        )

        ' now run the operation asynchronously
        Dim scanned As Boolean = Await Task.Run(
            Function()
                ' Assigned through the PeakFile property, so the first scan creates the object.
                If (Me._PeakFile Is Nothing) Then Me.PeakFile = New PeakFile
                With Me._PeakFile
                    Dim scanProgress As New Progress(Of ProgressReason)(
                        Sub(p As ProgressReason)
                            ' Initialise shows the bar with its caption, Update moves it, and
                            ' Action hides it.
                            Select Case (p.Reason)
                                Case ProgressReason.ReasonEnum.Update
                                    Me.Progress.CurrentActionProgress = p.Progress.CurrentActionProgress
                                Case ProgressReason.ReasonEnum.Action
                                    Me.HideProgressBar()
                                Case ProgressReason.ReasonEnum.Initialise
                                    Me.DisplayProgressBar("Scanning File...")
                                Case Else
                                    ' no action
                            End Select
                        End Sub
                    )
                    ' Any result other than PeakFileErrorEnum.None counts as failure.
                    If (.ScanAudioFile(Me._MediaItem.MediaLocation, "", True, scanProgress) <> PeakFile.PeakFileErrorEnum.None) Then
                        If (Not silentMode) Then
                            Dispatcher.BeginInvoke(
                                Sub()
                                    MessageBox.Show(String.Format("The Waveform could not be re-scanned because {0}", .LastErrorDescription), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                                End Sub
                            )
                        End If
                        ' Clearing the peak file on failure leaves no half-scanned data behind.
                        Me.PeakFile = Nothing
                        Return False
                    Else
                        ' The display and zoom are UI work, so they are posted to the dispatcher
                        ' from this background function.
                        Dispatcher.BeginInvoke(
                            Sub()
                                Me.WaveFormDisplay.PeakFile = Me._PeakFile
                                ' The zoom is reset to the selection only in audio editing mode.
                                If Me._OpenEditorMode = EditMediaTypeEnum.Audio Then
                                    Me.ZoomExecute(SmoothEditZoomModeEnum.Selection)
                                End If
                                If (Not silentMode) Then
                                    MessageBox.Show("The Waveform has been refreshed", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
                                End If
                            End Sub
                        )
                        Return True
                    End If
                End With
            End Function)
        ' Reached whether the scan succeeded or failed, so the command becomes available again
        ' either way.
        Me._ScanningWaveform = False
        Await Dispatcher.InvokeAsync(
            Sub()
                Me.ScanWaveformCommand.RaiseCanExecuteChanged()
            End Sub
        )
    End Sub
#End Region

End Class
