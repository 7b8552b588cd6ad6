' Carries out text commands against a station's shared playout log. It takes the station from the
' first parameter, loads that station's shared log and reads the verb as a LogCommandTypeEnum,
' then runs copy-hour, delete-hour, remove-adverts, merge-adverts or auto-schedule work. Each
' branch checks its own parameter count and dates. The hour-based branches cut times to the top of
' the hour and convert them to UTC, and the async log operations are waited on synchronously.
' Exceptions raised inside a branch come back as an Err result carrying the exception message.
Imports System.Collections.Generic
Imports System.Linq
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands

Namespace Commands

	Partial Public Class Processor
		Inherits ProcessorBase

		''' <summary>
		''' Checks run in a fixed order: verb present, station id parsed, shared log loaded, then
		''' parameters. The first failure returns its own PerformResult code, so callers can tell
		''' which check failed.
		''' </summary>
		Friend Function HandleLogCommand(ByVal objectVerb As String, ByVal parametersArray As String(), ByVal commandCaption As String, ByVal reason As String) As PerformResult

			If (String.IsNullOrWhiteSpace(objectVerb)) Then Return New PerformResult(PerformResult.ResultEnum.NoVerb, "No Verb")

			' With no parameters an empty string is passed, and a negative id from GetStationId is
			' treated as invalid.
			Dim stationId As Integer = GetStationId(If(parametersArray.Length = 0, "", parametersArray(0)))
			If (stationId < 0) Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "Invalid or missing stationId parameter")

			Dim log As ILog = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)

			If (log Is Nothing) Then Return New PerformResult(PerformResult.ResultEnum.Err, "No Log available")

			Dim command As LogCommandTypeEnum = LogCommandTypeEnum.Unknown
			' The verb is matched without regard to case. The Boolean result is ignored, so the
			' Select Case below decides what happens with whatever value results.
			[Enum].TryParse(objectVerb, True, command)
			' This cast sits outside every Try block, so a log of another ILog type would throw to
			' the caller instead of giving an Err result.
			Dim playoutLog As MyriadLog = DirectCast(log, MyriadLog)

			If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
				Return New PerformResult(PerformResult.ResultEnum.NoParameters, "No parameters")
			End If
			Select Case command
				Case LogCommandTypeEnum.CopyHour
					' CopyHour layout: 0 source station, 1 source hour, 2 destination station, 3
					' destination hour, 4 optional resetAdvertBreaks flag.
					If parametersArray Is Nothing OrElse parametersArray.Count < 4 Then
						Return New PerformResult(PerformResult.ResultEnum.NoParameters, "No parameters, sourceStationId,sourceLogHour,destinationStationId,destinationLogHour,resetAdvertBreaks")
					End If
					Try
						Dim sourceHour As Date = ParseDate(parametersArray(1))
						' Val reads only a leading number, so "12x" gives 12 and non-numeric text
						' gives 0.
						Dim destStationId As Integer = CInt(Val(parametersArray(2)))
						Dim destHour As Date = ParseDate(parametersArray(3))
						Dim resetAdvertBreaks As Boolean = False
						If parametersArray.Count >= 5 Then
							' Only text that Boolean.TryParse accepts, such as "true", turns the
							' reset on. Anything else leaves it False.
							Boolean.TryParse(parametersArray(4), resetAdvertBreaks)
						End If

						' A date equal to Nothing (DateTime.MinValue) is rejected as an unreadable
						' hour.
						If sourceHour = Nothing Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "Invalid parameter, sourceLogHour is not a valid Log Hour " & parametersArray(1))

						' Cuts to the start of the hour, so 14:37:12 on a given day becomes
						' 14:00:00 on that day.
						sourceHour = sourceHour.Date.AddHours(sourceHour.Hour)
						Dim destLog As ILog = My.Application.MyriadDatabase.GetSharedPlayoutLog(destStationId, True)
						If destLog Is Nothing Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "Invalid parameter, destStationId is not a valid Station " & parametersArray(2))

						If destHour = Nothing Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "Invalid parameter, destLogHour is not a valid Log Hour " & parametersArray(3))

						destHour = destHour.Date.AddHours(destHour.Hour)

						' Copying an hour onto itself is blocked only for the same station. The
						' same hour may be copied to a different station.
						If stationId = destStationId AndAlso IsSameHour(sourceHour, destHour) Then
							Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "Cannot copy the same hour on top itself " & sourceHour.ToString)
						End If

						' The copy never overwrites. If the destination already has an hour-start
						' item for that UTC hour, it fails.
						Dim existingHour As ILog.HourStartItem = destLog.ReadHourStartItem(destHour.ToUniversalTime, True)
						If existingHour IsNot Nothing Then Return New PerformResult(PerformResult.ResultEnum.Err, String.Format("Hour already exist in the destination station  '{0}'", existingHour.ToString))

						' Reads the whole source hour, from its hour-start sequence index to its
						' last index, with all additional info.
						Dim items As LogItems = playoutLog.ReadItems(MyriadLog.GetSequenceWithHourStartIndex(sourceHour.ToUniversalTime), MyriadLog.GetSequenceWithLastIndex(sourceHour.ToUniversalTime), LogItem.AdditionalInfoEnum.All, "", True)

						If items Is Nothing OrElse items.Count = 0 Then Return New PerformResult(PerformResult.ResultEnum.Err, String.Format("Source Hour is empty for {0}", sourceHour.ToString))

						Dim newUtcHour As Date = destHour.ToUniversalTime
						' Holds the source reference time of the advert break being processed. It
						' starts as Nothing and is cleared whenever a break ends.
						Dim lastFlexiDate As Date
						' The loop runs over a ToList snapshot so that items.Remove inside the
						' loop does not break the enumeration.
						For Each item In items.ToList
							'clear out 
							With item
								' Gives the copy a fresh sequence and clears all played and
								' playing state, so it shows as an unplayed item.
								.ItemSequence = New LogItemSequence
								.PlayedDateTime = Nothing
								.PlayedLength = TimeSpan.Zero
								.PlayedLocation = 0
								.PlayingState = LogItemPlayingStateEnum.Empty
								.PlayingLocation = 0
								.AutoTrimMode = LogItem.AutoTrimModeEnum.None
								.AutoTrim = TimeSpan.Zero
								' Clears only the isPlaying bit and keeps the other status flags.
								.ItemStatus = .ItemStatus And Not LogItemStatusEnum.isPlaying

								.CreatedDateTime = Date.Now
								.LastEditLocationId = Nothing
								.LastMajorEditAction = Nothing

								Select Case .ItemType
									Case MyriadItemTypes.Advert
										If resetAdvertBreaks Then
											If .ItemStatus = LogItemStatusEnum.Ok Then
												' Example: three Ok adverts with reference 14:15.
												' The first is emptied into a NoMedia placeholder
												' and the next two are removed. The next Ok advert
												' at 14:30 starts a new break. The check uses source
												' times, because the shift to the new hour happens
												' later.
												If lastFlexiDate = Nothing OrElse .ReferenceDateTimeUtc <> lastFlexiDate Then
													'first hit of this flexi slot 
													lastFlexiDate = .ReferenceDateTimeUtc
													'reset the Flexi to Null
													.ItemStatus = LogItemStatusEnum.NoMedia
													.MediaId = 0
													.ItemTitle = ""
													.ItemTitleId = 0
													.Artists.Clear()
													For cnt As Integer = 1 To 6
														.Information(cnt) = 0
														.InformationString(cnt) = ""
													Next
													.StartOffset = Nothing
													.ExtroOffset = TimeSpan.Zero
													.VolumePoints = New List(Of MediaVolumePoint)
													.ActualLength = TimeSpan.Zero
												ElseIf .ReferenceDateTimeUtc = lastFlexiDate Then
													'we are the end of the block, so delete 
													items.Remove(item)
												End If
											Else
												' An advert that is not Ok ends the current break,
												' so the next Ok advert is treated as a first hit
												' again.
												lastFlexiDate = Nothing
											End If
										End If
									Case Else
										' Any other item type also ends the break. An advert after
										' it starts a new placeholder even if its reference time
										' matches.
										lastFlexiDate = Nothing
								End Select


								Select Case .ItemType
									' Keeps minutes, seconds and milliseconds and moves only the
									' hour. For example, 14:15:30.250 copied to 09:00 UTC becomes
									' 09:15:30.250. Other item types keep their reference time.
									Case MyriadItemTypes.Advert, MyriadItemTypes.SegueIn, MyriadItemTypes.SegueOut, MyriadItemTypes.TimeMarker
										'set to new hour and keep old minutes,seconds ,ms
										.ReferenceDateTimeUtc = newUtcHour.Add(New TimeSpan(0, 0, .ReferenceDateTimeUtc.Minute, .ReferenceDateTimeUtc.Second, .ReferenceDateTimeUtc.Millisecond))
									Case MyriadItemTypes.Variamax
										If resetAdvertBreaks Then
											' Only when resetAdvertBreaks is set is the
											' has-been-run flag cleared, so Variamax can run again
											' on the copied hour.
											.ItemFlags = .ItemFlags And Not LogItemFlagsEnum.VariamaxHasBeenRun
										End If
								End Select



							End With
						Next

						' Writes the modified list to the destination log at the new UTC hour,
						' with a note naming the source station and hour.
						Dim result As Boolean = destLog.AddHour(newUtcHour, items, True, String.Format("Copied from {0} {1}", playoutLog.StationInfo.ToString, sourceHour.ToString), True, True)

						Return New PerformResult(If(result, PerformResult.ResultEnum.Ok, PerformResult.ResultEnum.Err))


					Catch ex As Exception
						' Any exception in CopyHour, including one from ParseDate, becomes an Err
						' result with the exception message.
						Return New PerformResult(PerformResult.ResultEnum.Err, "Exception: " & ex.Message)
					End Try
				Case LogCommandTypeEnum.DeleteHour
					' DeleteHour needs the station and the hour to delete.
					If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
						Return New PerformResult(PerformResult.ResultEnum.NoParameters, "No parameters, stationId,logHour")
					End If
					Try
						Dim logHour As Date = ParseDate(parametersArray(1))
						If logHour = Nothing Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "Invalid parameter, logHour is not a valid Log Hour " & parametersArray(1))
						' The parsed time is converted to UTC as given, without being cut to the
						' hour. The async delete is waited on synchronously.
						Dim result As Boolean = playoutLog.DeleteHourAsync(logHour.ToUniversalTime, True).GetAwaiter.GetResult()
						Return New PerformResult(If(result, PerformResult.ResultEnum.Ok, PerformResult.ResultEnum.Err))
					Catch ex As Exception
						Return New PerformResult(PerformResult.ResultEnum.Err, "Exception: " & ex.Message)
					End Try
				Case LogCommandTypeEnum.RemoveAdverts
					' RemoveAdverts takes a station, a start hour and an end hour.
					If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
						Return New PerformResult(PerformResult.ResultEnum.NoParameters, "No parameters, stationId,startLogHour,endLogHour")
					End If
					Try
						Dim logStartHour As Date = ParseDate(parametersArray(1))
						Dim logEndHour As Date = ParseDate(parametersArray(2))
						If logStartHour = Nothing Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "Invalid parameter, startLogHour is not a valid Log Hour " & parametersArray(1))

						logStartHour = logStartHour.Date.AddHours(logStartHour.Hour)
						If logEndHour = Nothing Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "Invalid parameter, endLogHour is not a valid Log Hour " & parametersArray(2))
						logEndHour = logEndHour.Date.AddHours(logEndHour.Hour)

						' The check runs after both values are cut, so a start of 10:50 and an end
						' of 10:10 both become 10:00 and are accepted.
						If logStartHour > logEndHour Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, String.Format("Cannot use a startLogHour after the endLogHour {0} {1}", logStartHour.ToString, logEndHour.ToString))
						' Blocks until the async advert removal finishes over the UTC range.
						Dim result As Boolean = playoutLog.RemoveAdvertsAsync(logStartHour.ToUniversalTime, logEndHour.ToUniversalTime, True, Nothing, True).GetAwaiter.GetResult
						Return New PerformResult(If(result, PerformResult.ResultEnum.Ok, PerformResult.ResultEnum.Err))
					Catch ex As Exception
						Return New PerformResult(PerformResult.ResultEnum.Err, "Exception: " & ex.Message)
					End Try
				Case LogCommandTypeEnum.MergeAdverts
					If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
						Return New PerformResult(PerformResult.ResultEnum.NoParameters, "No parameters, stationId,startLogHour,endLogHour")
					End If
					Try
						Dim logStartHour As Date = ParseDate(parametersArray(1))
						Dim logEndHour As Date = ParseDate(parametersArray(2))
						If logStartHour = Nothing Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "Invalid parameter, startLogHour is not a valid Log Hour " & parametersArray(1))

						logStartHour = logStartHour.Date.AddHours(logStartHour.Hour)
						If logEndHour = Nothing Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "Invalid parameter, endLogHour is not a valid Log Hour " & parametersArray(2))
						logEndHour = logEndHour.Date.AddHours(logEndHour.Hour)

						If logStartHour > logEndHour Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, String.Format("Cannot use a startLogHour after the endLogHour {0} {1}", logStartHour.ToString, logEndHour.ToString))
						' Merges adverts over the range with errors-only reporting, and blocks for
						' the result.
						Dim result As MyriadLog.MergeAdvertLogResults = playoutLog.MergeAdvertLogAsync(New MyriadLog.MergeAdvertLogsParams(logStartHour.ToUniversalTime, logEndHour.ToUniversalTime,
						                                                                                                                   True, MyriadLog.ImportLogReportingEnum.ErrorsOnly, Nothing)).GetAwaiter.GetResult
						' The merge result text is returned as the message, whether the merge
						' succeeded or failed.
						Return New PerformResult(If(result.Success, PerformResult.ResultEnum.Ok, PerformResult.ResultEnum.Err), result.GetResultsString)
					Catch ex As Exception
						Return New PerformResult(PerformResult.ResultEnum.Err, "Exception: " & ex.Message)
					End Try
				Case LogCommandTypeEnum.AutoSchedule
					If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
						Return New PerformResult(PerformResult.ResultEnum.NoParameters, "No parameters, stationId,startLogHour,endLogHour")
					End If
					Try
						Dim logStartHour As Date = ParseDate(parametersArray(1))
						Dim logEndHour As Date = ParseDate(parametersArray(2))
						' AutoSchedule uses the same range checks as the two advert commands.
						If logStartHour = Nothing Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "Invalid parameter, startLogHour is not a valid Log Hour " & parametersArray(1))

						logStartHour = logStartHour.Date.AddHours(logStartHour.Hour)
						If logEndHour = Nothing Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "Invalid parameter, endLogHour is not a valid Log Hour " & parametersArray(2))
						logEndHour = logEndHour.Date.AddHours(logEndHour.Hour)

						If logStartHour > logEndHour Then Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, String.Format("Cannot use a startLogHour after the endLogHour {0} {1}", logStartHour.ToString, logEndHour.ToString))
						' A new scheduler is built for each call, bound to the database and the
						' requested station.
						Dim autoScheduler As New AutoSchedule(My.Application.MyriadDatabase, stationId)
						' Passes this processor and marks the run as Manual. SilentMode is
						' switched on for the call.
						Dim params As New AutoSchedule.AutoScheduleParams(Me, logStartHour.ToUniversalTime, logEndHour.ToUniversalTime, AutoSchedule.AutoScheduleParams.ReasonEnum.Manual, Nothing) With {.SilentMode = True}

						Dim result As Boolean = autoScheduler.AutoSchedule(params)
						Return New PerformResult(If(result, PerformResult.ResultEnum.Ok, PerformResult.ResultEnum.Err))
					Catch ex As Exception
						Return New PerformResult(PerformResult.ResultEnum.Err, "Exception: " & ex.Message)
					End Try

				Case Else

					' The rejected verb is echoed back in the message.
					Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, "invalid verb:" & objectVerb)
			End Select

		End Function

	End Class

End Namespace
