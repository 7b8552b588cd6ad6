' Decides which radio stations to open, and with which media engine each, and then opens them.
' Candidates are gathered as station/engine pairs from these sources, in this order: a forced id,
' the multi-station startup list, a command-line id, the auto-open settings, and finally the
' Select Station window. Each pair goes to OpenStation. While this runs,
' IsSelectingStationProcessActive stays True, and every return after it is set clears it again.
' AddEventToDirectoryAsync fills in a missing contact reference from the current user before it
' stores an event in the directory database.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.MultiStation

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Returns True when at least one station opens. It returns False when the user declines to
    ''' close the current station, cancels the window, or no station can be read. silentMode skips
    ''' the confirmation prompt and is passed on to error reporting and station reading.
    ''' </summary>
    Friend Async Function PromptOpenStationAsync(reason As LoginReasonEnum, forceStationId As Integer, silentMode As Boolean) As Task(Of Boolean)
        EnterMethod2(DebugMode.Normal, "")

        With My.Application
            If .PlayoutSettings.MultiStationEnabled = False Then
                ' In single-station mode the open station must be closed first. Only the first
                ' entry of ActiveStations is closed.
                If .ActiveStations.Count > 0 Then
                    If silentMode = False Then
                        If MessageBox.Show("Are you sure you want to close the current Station to open a new one?" & vbNewLine & vbNewLine & "(This will not stop the audio playing, but the log will NOT continue to play if it is running)",
                                           GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                            ExitMethod2(DebugMode.Normal, "User refused closing of existing station")
                            Return False
                        End If
                    End If
                    CloseStation(My.Application.ActiveStations.Values.FirstOrDefault, CloseStationReasonEnum.ChangingStation, False)
                End If
            End If

            Dim result As New List(Of Tuple(Of StationInfo, MediaEngine))

            Dim db = .MyriadDatabase

            ' Any return after this point must reset this flag. Each branch below does so before
            ' returning.
            .IsSelectingStationProcessActive = True

            .AppMetrics.TrackEvent("PromptOpenStation", Metrics.GetPropertiesFromPairsArray("reason", reason.ToString()), Nothing)

            'First option: connect directly to a specific StationId - used for Multi-Station startups
            If forceStationId >= 0 AndAlso .PlayoutSettings.MultiStationEnabled = False Then
                Try
                    Dim buildingStationInfo As StationInfo
                    buildingStationInfo = db.Stations(forceStationId)
                    If buildingStationInfo IsNot Nothing Then
                        result.Add(New Tuple(Of StationInfo, MediaEngine)(buildingStationInfo, MediaEngine))
                    End If
                Catch ex As Exception

                End Try
            End If

            ' Every automatic source below applies only at startup. Any other reason falls through
            ' to the Select Station window unless a forced id was found.
            If reason = LoginReasonEnum.Startup Then
                If .PlayoutSettings.MultiStationEnabled = True AndAlso .PlayoutSettings.MultiStation.Stations.Count > 0 Then
                    'connect to each station as required
                    For Each oStationSetting In .PlayoutSettings.MultiStation.Stations
                        ' Duplicate StationIds in the multi-station settings are skipped, so each
                        ' station is opened at most once.
                        If result.Any(Function(f) f.Item1.StationId = oStationSetting.StationId) = False Then
                            ' The station count is capped at AllowedFeatures.MaximumNumberQae. For
                            ' example, with a limit of 2 and three configured stations, the first
                            ' two are kept, the third is reported as an error, and the loop stops.
                            ' The first two still open.
                            If result.Count < AllowedFeatures.MaximumNumberQae Then

                                Try
                                    Dim addingStationInfo As StationInfo
                                    addingStationInfo = db.Stations(oStationSetting.StationId)
                                    If addingStationInfo IsNot Nothing Then

                                        ' Shared mode reuses the application MediaEngine, and the
                                        ' first shared station claims it if its StationId is still
                                        ' -1. Dedicated mode builds a separate engine named with a
                                        ' per-station filename suffix and binds it to that
                                        ' station.
                                        Dim stationMediaEngine = My.Application.MediaEngine
                                        Select Case oStationSetting.MediaEngineMode
                                            Case MediaEngineModeEnum.Shared
                                                If My.Application.MediaEngine.StationId = -1 Then
                                                    My.Application.MediaEngine.StationId = oStationSetting.StationId
                                                End If
                                            Case MediaEngineModeEnum.Dedicated
                                                Dim filenameSuffix = My.Application.GetPerStationFilenameSuffix(addingStationInfo)
                                                stationMediaEngine = CreateDedicatedMediaEngine(filenameSuffix)
                                                stationMediaEngine.StationId = oStationSetting.StationId
                                        End Select


                                        result.Add(New Tuple(Of StationInfo, MediaEngine)(addingStationInfo, stationMediaEngine))
                                    End If
                                Catch ex As Exception
                                    'not a valid station id
                                End Try
                            Else
                                ReportError(String.Format("opening station ID {0} because the license only allows up to {1} stations", oStationSetting.StationId, AllowedFeatures.MaximumNumberQae), "", silentMode)
                                Exit For
                            End If
                        End If
                    Next
                Else
                    ' A /StationId value from the command line selects a station. If the value is
                    ' non-numeric or unknown, CInt or the lookup throws, the exception is
                    ' swallowed, and result stays empty.
                    Dim stationId = GetStringSection2(Environment.CommandLine, "/StationId", "=", False, " ", True)
                    If stationId > "" Then
                        Try
                            Dim buildingStationInfo As StationInfo
                            buildingStationInfo = db.Stations(CInt(stationId))
                            If buildingStationInfo IsNot Nothing Then
                                result.Add(New Tuple(Of StationInfo, MediaEngine)(buildingStationInfo, MediaEngine))
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                    ' The auto-open settings are consulted only if neither the forced id nor the
                    ' command line produced a station.
                    If result.Count = 0 Then

                        '2. search for autostart settings
                        '3. auto-start the specified station
                        Select Case .PlayoutSettings.Startup.AutoOpenStation
                            Case PlayoutSettingsCore.OpenOnStartupEnum.DoNotOpen
                                ' DoNotOpen returns without showing the Select Station window, so
                                ' no station is opened at startup.
                                My.Application.IsSelectingStationProcessActive = False
                                Return False

                            Case PlayoutSettingsCore.OpenOnStartupEnum.OnlyOpenThisStation
                                Dim buildingStationInfo As StationInfo = Nothing
                                ' TryGetValue is used here, so a missing InitialStationId leaves
                                ' result empty instead of throwing. The user is then asked through
                                ' the window.
                                db.Stations.TryGetValue(.PlayoutSettings.Startup.InitialStationId, buildingStationInfo)
                                If buildingStationInfo IsNot Nothing Then
                                    result.Add(New Tuple(Of StationInfo, MediaEngine)(buildingStationInfo, MediaEngine))
                                End If

                            Case Else

                                ' The default choice opens a station automatically only if exactly
                                ' one enabled radio station exists. With zero or several
                                ' candidates, the user picks from the window.
                                Dim q = From s In db.Stations.Values Where s.StationType = StationInfo.StationTypeEnum.StationTypeRadio And s.IsEnabled
                                If q.Count = 1 Then
                                    Dim buildingStationInfo As StationInfo
                                    buildingStationInfo = q.FirstOrDefault
                                    If buildingStationInfo IsNot Nothing Then
                                        result.Add(New Tuple(Of StationInfo, MediaEngine)(buildingStationInfo, MediaEngine))
                                    End If
                                End If
                        End Select

                    End If

                End If

            End If


            ' This is the last resort. The window preselects LastStationId and shows on-air
            ' information only in DtmfVocon3200 control mode.
            If result.Count = 0 Then
                Try
                    'show Select Station window
                    Dim ssp As New SelectStationWindow.SelectStationParams With {
                        .ShowOnAirInformation = My.Application.PlayoutSettings.OnAirControl.ControlMode = OnAirControl.ControlModeEnum.DtmfVocon3200,
                        .SelectedStationId = My.Application.PlayoutSettings.LastStationId
                    }
                    Dim selectedStationId = SelectStationWindow.Show(My.Application.MainWindow, db, StationInfo.StationTypeEnum.StationTypeRadio, ssp)
                    ' A negative id means the user cancelled or login failed.
                    If selectedStationId < 0 Then
                        'login cancelled or failed
                        My.Application.IsSelectingStationProcessActive = False
                        Return False
                    End If

                    'add the station to list
                    Dim station = Await db.ReadStationInfoAsync(selectedStationId, silentMode)
                    If station Is Nothing Then
                        My.Application.IsSelectingStationProcessActive = False
                        ExitMethod2(DebugMode.Normal, String.Format("Failed to read StationId {0}", selectedStationId))
                        Return False
                    End If

                    result.Add(New Tuple(Of StationInfo, MediaEngine)(station, MediaEngine))

                Catch ex As Exception
                    .IsSelectingStationProcessActive = False
                    ExitMethod2(DebugMode.Normal, "Failed")
                    Return False
                End Try
            End If

            If result.Count > 0 Then
                Dim actualResult = False
                ' Every collected pair is attempted even if an earlier one fails. The result is
                ' True if any OpenStation call succeeded.
                For Each pair In result
                    If My.Application.OpenStation(pair.Item1, pair.Item2) = True Then
                        actualResult = True
                    End If
                Next
                .IsSelectingStationProcessActive = False
                ExitMethod2(DebugMode.Normal, "result:" & actualResult.ToString)
                Return actualResult

            End If


            .IsSelectingStationProcessActive = False
            ExitMethod2(DebugMode.Normal, "result: failed")
            Return False
        End With

    End Function

    ''' <summary>
    ''' This is an Async Sub, so callers cannot await it or observe its completion. Nothing happens
    ''' if no DirectoryDatabase is available.
    ''' </summary>
    Public Async Sub AddEventToDirectoryAsync(eventItem As EventItem)
        If DirectoryDatabase IsNot Nothing Then
            With eventItem
                ' A ContactReference of 0 is treated as unset and filled from the current user's
                ' Reference. The DirectCast requires _CurrentUser to be a Contact.
                If .ContactReference = 0 And _CurrentUser IsNot Nothing Then
                    .ContactReference = DirectCast(_CurrentUser, Contact).Reference
                End If
            End With
            Await DirectoryDatabase.AddEventAsync(eventItem)
        End If
    End Sub

End Class
