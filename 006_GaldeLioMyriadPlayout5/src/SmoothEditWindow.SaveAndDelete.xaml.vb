' Validates and saves the media item open in the SmoothEdit window, and exposes the command that
' deletes it. SaveMediaItem runs a fixed sequence: it stops any recording, then checks write
' permission, loops, titling, intro timing and dates. In full-audio mode it then encodes the
' edited audio to the item's file in its stored format, fits the timing points inside the media
' length, and writes the item to the database. Each rejection shows a message or logs the reason
' and returns False, so callers only need the Boolean. The shared _IsSaving flag is set just
' before writing starts and cleared on every exit after that point.
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Text
Imports System.Transactions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Common5.WPF
Imports GaldeLio.Common5.WPF.General
Imports GaldeLio.Directory5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.HardwareServiceCore5.ComPorts
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadAXWrappers5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.MyriadMainShared
Imports GaldeLio.MyriadDatabaseCore5.MyriadMediaClasses
Imports GaldeLio.Directory5.SecurityLogging
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayout5.References
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.Publishing5
Imports GaldeLio.Publishing5.MediaWall
Imports GaldeLio.SmoothStream5
Imports GaldeLio.LicensingCore5
Imports Newtonsoft.Json
Partial Public Class SmoothEditWindow
    Inherits DevComponents.WpfRibbon.RibbonWindow
    Implements INotifyPropertyChanged


#Region "Constants"

#End Region


#Region "Properties"

#Region "Database"

#End Region

#Region "SmoothEdit Editing Properties"

#End Region

#Region "Controls"

#End Region

#Region "Appearance"

#End Region

#Region "Mode"

#End Region

#Region "Loading & Saving"

#End Region

#End Region

#Region "Commands"


#Region "Saving"

    ''' <summary>
    ''' A wrapper around the save function to handle exceptions and return a single boolean value
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SaveMediaItem() As Boolean

        Dim debugLevel As DebugMode = DebugMode.Normal
        EnterMethod2(debugLevel, "")

        ' A missing database, or a database without a Media object, ends the save before any state
        ' is touched, so no telemetry or history is recorded for this case.
        If _MyriadDatabase?.Media Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No db/media object")
            Return False
        End If

        If _MediaItem Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No media item")
            Return False
        End If

#Region "App Insights Logging Initial Setup"

        ' These event properties and the timing metrics below go with the success event at the end
        ' or with any exception tracked along the way, so both paths report the editor mode and
        ' the edit flags.
        Dim busEvents As New Dictionary(Of String, String) From {
           {"openEditorMode", _OpenEditorMode.ToString()},
           {"edited", _IsEdited.ToString()},
           {"audioEdited", _IsAudioEdited.ToString()}
       }

        ' Holds durations in milliseconds under fixed keys; each key is added at most once per
        ' call, so Dictionary.Add cannot meet a duplicate key.
        Dim busMetrics As New Dictionary(Of String, Double)

#End Region

        ' If transport is recording, stop it (changes to status property will handle will housekeeping)
        Select Case TransportStatus
            ' Recording is stopped before validation so that the audio being saved is complete;
            ' this runs outside the Try, so an exception here is not caught by this method.
            Case SmoothEditTransportStatusEnum.Recording
                RecordAction()
        End Select

        Try

            With _MediaItem


                ' A refused permission check writes a Failed entry to the item's history, unlike
                ' the other validation failures, which only show a message.
                If Not DbCoreShared.CanEditMediaItem(.MediaId, _CurrentUser, False) Then
                    _MyriadDatabase.Media.LogActionToHistory(MediaWallEventIdsEnum.UpdateMediaItem, _MediaItem.MediaId, strDetails:="Does Not have write permissions to the media item", eventStatus:=EventItem.DirectoryEventStatusEnum.Failed)
                    ExitMethod2(DebugMode.Normal, "No write permissions")
                    Return False
                End If

                ' if there are loops set, check that atleast one non-optional loop isnt intersecting with others (otherwise auto ingest relay will use the intersecting loop.)
                If Not .Loops Is Nothing Then
                    ' More than one loop is refused outright, so the per-loop checks below only
                    ' ever see a single loop.
                    If .Loops.Count > 1 Then
                        MessageBox.Show("You can only have a single Looping section in this release of Myriad", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        ExitMethod2(DebugMode.Normal, "Loops overlapping")
                        Return False
                    Else
                        For Each [loop] In .Loops
                            ' ensure loop starts at least 1 second into the media
                            If [loop].Start - .MediaLength.Start < TimeSpan.FromSeconds(1) Then
                                MessageBox.Show("The Start of a Loop must be at least 1 second into the audio!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                ExitMethod2(DebugMode.Normal, "Loops start too soon")
                                Return False
                            Else
                                If [loop].Mode <> MediaLoopTiming.ModeEnum.Optional Then
                                    ' Collects every other loop that is not Optional; any such
                                    ' loop alongside this one makes the save fail with a count in
                                    ' the message.
                                    Dim intersectingLoops = .Loops.Where(Function(ByVal l As MediaLoopTiming) l IsNot [loop] AndAlso l.Mode <> MediaLoopTiming.ModeEnum.Optional).Select(Function(l) l).ToList
                                    If intersectingLoops.Count > 0 Then
                                        MessageBox.Show(String.Format("Loop '{0}' is not set to optional and overlaps with {1} other non-optional loop(s)", [loop].Caption, intersectingLoops.Count), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                        ExitMethod2(DebugMode.Normal, "Loops overlapping")
                                        Return False
                                    End If
                                End If
                            End If
                        Next
                    End If

                End If


                ' Refreshes the item's additional artists before the titling check below, which
                ' also reads FirstArtist.
                UpdateMediaItemAdditionalArtists()

                ' make sure media is titled
                If String.IsNullOrWhiteSpace(.ItemTitle) _
                    And String.IsNullOrWhiteSpace(FirstArtist) _
                    And String.IsNullOrWhiteSpace(.ItemDescription) Then

                    MessageBox.Show("You must fill at least one Title/Artist or Description line", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)

                    ItemTitleTextBox.Focus()
                    ExitMethod2(DebugMode.Normal, "No Titling")
                    Return False
                End If


                ' warn users that (edit) info in the title would be published, and offer to change the brackets

                If .ItemTitle.IndexOf("(Radio", StringComparison.InvariantCultureIgnoreCase) > 0 _
                    Or .ItemTitle.IndexOf("edit)", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                    Dim sb As New Text.StringBuilder

                    sb.AppendLine("It looks Like you might be adding an 'edit' of a song - if you replace the brackets in the Title with '<' and '>' then this 'Edit' information will not be published online, and will help SmartInfo locate the best information.")
                    sb.AppendLine(" ")
                    sb.AppendLine("For example, 'I Should Be So Lucky (Radio Edit)' would be better as 'I Should Be So Lucky <Radio Edit>' which will then show on connected devices as just 'I Should Be So Lucky'")
                    sb.AppendLine(" ")
                    sb.AppendLine("Would you like these changes to be made for you?")

                    ' Yes is the default button; if accepted, every round bracket in the title is
                    ' swapped for angle brackets.
                    If MessageBox.Show(sb.ToString(), GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                        .ItemTitle = .ItemTitle.Replace("(", "<").Replace(")", ">")
                        ExitMethod2(DebugMode.Normal, "ItemTitle cleaned up")
                        ' Accepting the change still returns False, so the user sees the new title
                        ' and has to save again; choosing No lets the save continue unchanged.
                        Return False
                    End If

                End If

                ' make sure Intro Mid is not greater than Intro End
                If .Intro.Middle > .Intro.End Then
                    MessageBox.Show("Your Intro Mid cannot be greater than the Intro End", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    ExitMethod2(DebugMode.Normal, "Intro Mid>End")
                    Return False
                End If

                ' Make sure the files ordering checkboxes have been read by the file override panel
                Dispatcher.Invoke(Sub() _FilesOverride?.ReadCheckboxes())

                ' category id no longer used
                .IngestCategoryName = ""

                ' make sure start date is before end date
                If .StartDateTime.HasValue And .EndDateTime.HasValue Then
                    If .EndDateTime.Value < .StartDateTime.Value Then
                        MessageBox.Show("Your End date cannot be before your Start date", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        ExitMethod2(DebugMode.Normal, "EndDate<StartDate")
                        Return False
                    End If
                End If

                ' make sure DeleteDateTime is after start
                If .DeleteDateTime IsNot Nothing Then
                    If .StartDateTime IsNot Nothing Then
                        If .DeleteDateTime < .StartDateTime.Value Then
                            MessageBox.Show("Your delete date cannot be before your Start date", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            ExitMethod2(DebugMode.Normal, "Delete<Start")
                            Return False
                        End If
                    End If
                    ' also check its after end datetime
                    If .DeleteDateTime IsNot Nothing Then
                        ' When EndDateTime has no value, the lifted comparison yields Nothing,
                        ' which If treats as False, so the check is skipped.
                        If .DeleteDateTime < .EndDateTime Then
                            MessageBox.Show("Your delete date cannot be before your End date", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            ExitMethod2(DebugMode.Normal, "Delete<End")
                            Return False
                        End If
                    End If
                End If

                ' make sure we arent already trying to save (this should never happen but just to be sure)
                If _IsSaving Then
                    ExitMethod2(DebugMode.Normal, "Already saving")
                    Return False
                End If

                ' now start the saving process
                _IsSaving = True


                ' Times the whole save from here through the database write; it is only reported
                ' when WriteItem succeeds.
                Dim sw = Stopwatch.StartNew

                Using New WaitCursor()

                    ' A blank title is allowed past validation when artist or description was
                    ' filled; with descriptions hidden, the placeholder title is stored instead.
                    If String.IsNullOrWhiteSpace(.ItemTitle) And Not _ShowDescriptions Then
                        .ItemTitle = NEW_MEDIA_STRING
                    End If

                    ' Get our media file name set up
                    Select Case .ContentType
                        Case MediaItem.ContentTypesEnum.Audio
                            ' tf2995: moved media location checking here to be more global (eg players or server browser)
                            If .MediaLocation = "" Then .MediaLocation = _MyriadDatabase.Media.GetItemFilename(.MediaId, .AudioFormat.FormatType)
                    End Select


                    ' If we have a new or edited file, save it first
                    If _OpenEditorMode = EditMediaTypeEnum.FullAudio Then

                        ' Encoding only happens when the audio was edited and the editor holds at
                        ' least one sample; both sides are always evaluated.
                        If _IsAudioEdited And _AxEditor.Editor.Position.TotalSamples > 0 Then

                            ' edited audio
                            DisplayProgressBar("Saving Item...")

                            Using New WaitCursor()

                                Dim stpw = Stopwatch.StartNew

                                ' Playback is stopped unless the editor has no file loaded, so the
                                ' save does not run while the editor is playing or recording.
                                If _AxEditor.Status <> PSQAudioEditorAx.PSQAudioEditorStatus.ReadyNoFile Then _AxEditor.Stop()

                                ' tidy up markers, removing from the last marker first
                                For i = _AxEditor.Editor.Markers.Count To 1 Step -1
                                    _AxEditor.Editor.Markers.Num = i
                                    _AxEditor.Editor.Markers.Delete()
                                Next

                                ' Disables writing the editor's extra info into the saved file.
                                _AxEditor.Editor.FileInfo.SaveExtraInfoEnabled = False

                                ' set the format type & save
                                Try

                                    ' Picks the encoder from the item's stored format; a format
                                    ' type matching no Case writes no file, but the save still
                                    ' goes on to the markers and the database write.
                                    Select Case .AudioFormat.FormatType

                                        Case AudioFormat.FormatTypeEnum.MP3

                                            ' The LAME settings object carries bitrate, channels
                                            ' and frequency from the item's AudioFormat into the
                                            ' MP3 encoder.
                                            Dim mp3Format As New PSqAUDIOEDITOR2Lib.AudioEditor2LameEncClass
                                            mp3Format.Bitrate = .AudioFormat.BitRate
                                            mp3Format.Channels = .AudioFormat.Channels
                                            mp3Format.Frequency = .AudioFormat.SampleRate

                                            _AxEditor.Editor.FileFormat.SetFormatMP3Ex(mp3Format)
                                            _AxEditor.Editor.Save(.MediaLocation, , PSqAUDIOEDITOR2Lib.FormatTypeConstants.qFormatMP3)

                                        Case AudioFormat.FormatTypeEnum.TWOLAME

                                            ' The MP2 setter takes sample rate, bitrate, channels,
                                            ' while the Ogg setter below takes sample rate,
                                            ' channels, bitrate; the argument order must match
                                            ' each call.
                                            _AxEditor.Editor.FileFormat.SetFormatMP2(.AudioFormat.SampleRate, .AudioFormat.BitRate, .AudioFormat.Channels)
                                            _AxEditor.Editor.Save(.MediaLocation, , PSqAUDIOEDITOR2Lib.FormatTypeConstants.qFormatMP2)

                                        Case AudioFormat.FormatTypeEnum.Ogg

                                            _AxEditor.Editor.FileFormat.SetFormatOggVorbis(.AudioFormat.SampleRate, .AudioFormat.Channels, .AudioFormat.BitRate)
                                            _AxEditor.Editor.Save(.MediaLocation, , PSqAUDIOEDITOR2Lib.FormatTypeConstants.qFormatOggVorbis)

                                        Case AudioFormat.FormatTypeEnum.Wav

                                            If .AudioFormat.WavFormatTag = AudioFormat.WavFormatTagsEnum.PCM Then
                                                _AxEditor.Editor.FileFormat.SetFormatPCM(.AudioFormat.SampleRate, .AudioFormat.Channels)
                                            Else
                                                ' save to temp wav first
                                                Dim wavName As String = GetTempFilename("wav")
                                                CreateAudioFile(wavName, .AudioFormat, False)
                                                _AxEditor.Editor.FileFormat.SetFormatLikeSample(wavName)
                                                Try
                                                    File.Delete(wavName)
                                                Catch ex As Exception

                                                End Try

                                            End If

                                            _AxEditor.Editor.Save(.MediaLocation, , PSqAUDIOEDITOR2Lib.FormatTypeConstants.qFormatWAV)

                                    End Select


                                Catch ex As Exception

                                    ' Encoding or file-write failures clear _IsSaving and end the
                                    ' save here, so the database record is not updated to point at
                                    ' a file that failed to write.
                                    ReportError("saving the Media to the file (this could be if the file is in use somewhere)", ex, False)
                                    AppendException2(ex)
                                    MetricsWatcher.TrackException(ex, "Saving media to file", busEvents, busMetrics)

                                    _IsSaving = False
                                    ExitMethod2(DebugMode.Normal, "Exception during save")
                                    Return False
                                End Try

                                ' Save Intro/Mid/Extro Markers
                                _AxEditor.Editor.Markers.Insert(0, 0, "Intro", ToInvariantString(CInt(MediaItemTimingPointsEnum.Intro)))
                                _AxEditor.Editor.Markers.Insert(0, 0, "IntroMid", ToInvariantString(CInt(MediaItemTimingPointsEnum.IntroMid)))
                                _AxEditor.Editor.Markers.Insert(0, 0, "Extro", ToInvariantString(CInt(MediaItemTimingPointsEnum.Extro)))
                                If .Hook.HasLength Then
                                    _AxEditor.Editor.Markers.Insert(0, 0, "Hook", ToInvariantString(CInt(MediaItemTimingPointsEnum.Hook)))
                                End If

                                ' stpw measures encoding alone; it is restarted so that the
                                ' waveform metric below counts only the time taken by its own
                                ' call.
                                busMetrics.Add("timeToSaveAudio", stpw.ElapsedMilliseconds)
                                stpw.Restart()

                                ' Update waveform
                                If _MyriadDatabase.DatabaseSettings.Media.PeakFilesEnabled Then
                                    ' not updating the waveform will be a big issue
                                    ScanWaveformAsync(True)
                                    busMetrics.Add("timeToScanWaveform", stpw.ElapsedMilliseconds)
                                End If

                                ' if we are trimming audio automatically trim all markers.
                                UpdateMarkers()

                            End Using

                        Else

                            ' With no samples in the editor, an existing file at the media
                            ' location is deleted, and a failed delete is ignored; unedited audio
                            ' that has samples leaves the file alone.
                            If _AxEditor.Editor.Position.TotalSamples = 0 Then
                                If GetFileLength(.MediaLocation) >= 0 Then
                                    Try
                                        File.Delete(.MediaLocation)
                                    Catch
                                    End Try
                                End If
                            End If

                        End If

                    End If

                    ' Keeps TotalLength from being negative; for example, -1s becomes zero before
                    ' it is used as an upper bound.
                    .TotalLength = Max(.TotalLength, TimeSpan.Zero)

                    ' Each ToRange call takes its bounds from values fixed by the lines before it:
                    ' MediaLength from TotalLength, Intro from MediaLength, Intro.Middle from
                    ' Intro.End, and Extro from Intro.End. Reordering these lines would use bounds
                    ' that are not yet fitted.
                    .MediaLength.Start = ToRange(.MediaLength.Start, TimeSpan.Zero, .TotalLength)
                    .MediaLength.End = ToRange(.MediaLength.End, .MediaLength.Start, .TotalLength)

                    .Intro.Start = ToRange(.Intro.Start, .MediaLength.Start, .MediaLength.End)
                    .Intro.End = ToRange(.Intro.End, .Intro.Start, .MediaLength.End)
                    .Intro.Middle = ToRange(.Intro.Middle, TimeSpan.Zero, .Intro.End)

                    ' The Extro start lies between the intro end and the media end, and the Extro
                    ' end is pinned to the media end.
                    .Extro.SetStartAndEnd(ToRange(.Extro.Start, .Intro.End, .MediaLength.End), .MediaLength.End)

                    ' Writes all audio timing and loop data along with the item, so the values
                    ' fitted above are stored.
                    Dim flags As MyriadMedia.WriteMediaItemFlags = MyriadMedia.WriteMediaItemFlags.AllAudioTimingAndLoopData

                    ' A failed database write clears _IsSaving and reports the error; the audio
                    ' file written above is not rolled back.
                    If Not _MyriadDatabase.Media.WriteItem(_MediaItem, , flags) Then
                        _IsSaving = False
                        ReportError("saving the media Item " & _MediaItem.ToString, "", True)
                        ExitMethod2(DebugMode.Normal, "Failed to save")
                        Return False
                    End If

                    sw.Stop()
                    busMetrics.Add("totalSaveTimeDuration", sw.ElapsedMilliseconds)

                End Using

                ' Add on the "SaveMediaItem" custom event name to AI
                MetricsWatcher.TrackEvent("SaveMediaItem", busEvents, busMetrics)
                _MyriadDatabase.Media.LogActionToHistory(MediaWallEventIdsEnum.UpdateMediaItem, _MediaItem.MediaId)

                ' Edits are cleared only after the database write and the history entry have both
                ' completed.
                ClearEdits()
                _IsSaving = False
                ExitMethod2(DebugMode.Normal, "Success")
                Return True

            End With

        Catch ex As Exception
            ' Catches anything from validation or saving; clearing _IsSaving here is harmless even
            ' when the failure came before the flag was set.
            _IsSaving = False
            ReportError("saving the Media Item", ex, False)
            AppendException2(ex)
            MetricsWatcher.TrackException(ex, NameOf(SaveMediaItem), busEvents, busMetrics)
            ExitMethod2(DebugMode.Normal, "Exception during save")
            Return False

        End Try

    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' The command's backing field is assigned through this property; the property itself does not
    ''' raise a change notification.
    ''' </summary>
    Public Property DeleteMediaItemCommand As Prism.Commands.DelegateCommand
        Get
            Return _DeleteMediaItemCommand
        End Get
        Set(value As Prism.Commands.DelegateCommand)
            _DeleteMediaItemCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Deleting is refused only while an item is loading.
    ''' </summary>
    Private Function CanDeleteMediaItem() As Boolean

        Return Not _IsLoading

    End Function

    Private Sub DeleteMediaItem()

        ' Starts the asynchronous delete and returns without waiting for it, so the command
        ' handler finishes before the delete does.
        DeleteMediaItemAsync()

    End Sub



#End Region

#End Region

End Class
