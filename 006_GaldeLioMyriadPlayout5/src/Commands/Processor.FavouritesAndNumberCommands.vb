' Handles verb-plus-parameters commands for three areas: favourites, the media item info view and
' simple arithmetic on numbers. Each handler turns the verb into its own enum without regard to
' case, checks the parameter strings, acts, and reports the outcome as a PerformResult with a
' result code and message, plus a numeric value for arithmetic. Favourite commands call into the
' application's FavouritesModel, and media item info view commands are passed to the dispatcher's
' thread and run there. Each area's matching shared list function returns descriptor records whose
' Verb strings are exactly the enum member names, so any listed verb parses back to its enum
' value.
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.Common5.ModGeneral
Imports Debug = GaldeLio.Common5.___BRDebug

Namespace Commands
Partial Public Class Processor
	Inherits ProcessorBase
	
#Region "Favourite Commands"
	''' <summary>
	''' Unknown is the first member, so it is the default value; a verb that fails to parse leaves
	''' the variable at Unknown and ends in the invalid-verb branch.
	''' </summary>
	Friend Enum FavouriteCommandTypeEnum
		Unknown
		PlayItem
		CueItem
	End Enum
	
	''' <summary>
	''' Parameters are (stationId, favouriteIndex); checks run in a fixed order (verb, parameter
	''' count, current set, index range), so the first failing check decides the result code
	''' returned.
	''' </summary>
	Friend Function HandleFavouritesCommand( _
		    objectVerb As String, _
		    parametersArray() As String, _
		    commandCaption As String, _
		    reason As String _
		    ) As PerformResult
		
		Debug.EnterMethod()
		
		If String.IsNullOrWhiteSpace(objectVerb) Then
			Debug.ExitMethod("failed, no Verb")
			Return New PerformResult(PerformResult.ResultEnum.Command_does_not_have_a_valid_verb, _
				"No Verb")
		End If
		
		Dim FavouriteCommandType As FavouriteCommandTypeEnum = FavouriteCommandTypeEnum.Unknown
		' The return value is ignored because a failed parse leaves Unknown. Enum.TryParse also
		' accepts numeric strings, so "1" parses as PlayItem.
		[Enum].TryParse(objectVerb, True, FavouriteCommandType)

		Dim favourites As FavouritesModel = My.Application.Favourites
		
		' This check runs before the verb is tested, so an unknown verb with no parameters is
		' reported as missing parameters rather than as an invalid verb.
		If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
			Debug.ExitMethod("failed, no parameters")
			Return New PerformResult(PerformResult.ResultEnum.Command_must_have_parameters, _
				"No parameters")
		End If
		
		' Without a current set there is no list to check the index against.
		If favourites.CurrentSet Is Nothing Then
			Debug.ExitMethod("failed, no current Set")
			Return New PerformResult(PerformResult.ResultEnum.Command_must_have_parameters, _
				"No current favourites set")
		End If
		
		' Val reads only the leading number of the string and gives 0 for text such as "abc";
		' stationId is not read again in this method.
		Dim stationId As Integer = CInt(Val(parametersArray(0)))
		
		Dim favouriteIndex As Integer = 0
		Select Case FavouriteCommandType
			
			Case FavouriteCommandTypeEnum.PlayItem, FavouriteCommandTypeEnum.CueItem
				' At least two entries are needed, because index 1 holds the favourite position.
				If parametersArray.Count <= 1 Then
					Debug.ExitMethod("failed, missing parameters")
					Return New PerformResult(PerformResult.ResultEnum.Command_must_have_parameters, _
						"parameters required: (stationId,favouriteIndex)")
				End If
				
				' The position is 1-based: "3" selects the third favourite in the current set, and
				' "2.5" becomes 2 because CInt rounds halves to the even number.
				favouriteIndex = CInt(Val(parametersArray(1)))
				
				' The upper bound is the live count of the current set's list, so the accepted
				' range follows whichever set is current.
				If Not Common5.ModGeneral.IsInRange(favouriteIndex, 1, favourites.CurrentSet.FavouritesList.Count) Then 
					Debug.ExitMethod("failed, invalid favouriteIndex:" & favouriteIndex.ToString)
					Return New PerformResult(PerformResult.ResultEnum.specified_playerIndex_not_in_range, _
					"invalid playerIndex:" & favouriteIndex.ToString)
				End If
				
				If FavouriteCommandType = FavouriteCommandTypeEnum.PlayItem Then
					' Success is judged only by whether FireFavouriteByIndex returns an object
					' rather than Nothing.
					If favourites.FireFavouriteByIndex(favouriteIndex) IsNot Nothing Then
						Debug.ExitMethod("success")
						Return New PerformResult(PerformResult.ResultEnum.success)
					Else
						Debug.ExitMethod("failed")
						Return New PerformResult(PerformResult.ResultEnum.failed, _
						"failed to Play")
					End If
				Else
					' The second argument True is passed through unchanged; success again means a
					' non-Nothing return.
					If favourites.CueFavouriteByIndex(favouriteIndex, True) IsNot Nothing Then
						Debug.ExitMethod("success")
						Return New PerformResult(PerformResult.ResultEnum.success)
					Else
						Debug.ExitMethod("failed")
						Return New PerformResult(PerformResult.ResultEnum.failed, _
						"failed to Play")
					End If
				End If
			Case Else
				Debug.ExitMethod("failed, unknown command")
				Return New PerformResult(PerformResult.ResultEnum.invalid_verb_string_for_command_area_1, _
					"invalid verb:" & objectVerb)
			
		End Select
	End Function
	
	''' <summary>
	''' Builds the catalogue entries for the two favourite verbs; both list the same two parameters
	''' in the order the handler reads them.
	''' </summary>
	Private Shared Function GetAllFavouritesCommands() As List(Of CommandDetailsStructure)
		Dim returnValue As New List(Of CommandDetailsStructure) From { _
			New CommandDetailsStructure() With { _
				.Area = AreaEnum.Favourites, _
				.Verb = "PlayItem", _
				.Description = "Starts a Favourite playing", _
				.Parameters = "stationId,favouriteIndex", _
				.Notes = String.Format("stationId is not currently used so should be set to -1, favouriteIndex is required (1 to {0})", _
					400)}, _
				New CommandDetailsStructure() With { _
					.Area = AreaEnum.Favourites, _
					.Verb = "CueItem", _
					.Description = "Cues a Favourite into a player", _
					.Parameters = "stationId,favouriteIndex", _
					.Notes = String.Format("stationId is not currently used so should be set to -1, favouriteIndex is required (1 to {0})", _
					400)
				} _
			}
		
		Return returnValue	
	End Function

#End Region 

	
#Region "FavouriteItemInfo Commands"
	''' <summary>
	''' Same default rule as the favourites enum: an unparsed verb stays Unknown.
	''' </summary>
	Friend Enum MediaItemInfoViewCommandTypeEnum
		Unknown
		PlayPause
		PlayStop
	End Enum
	
	''' <summary>
	''' Only validates the verb and parameters on the calling thread; the real work runs in the
	''' three-argument overload on the dispatcher's thread.
	''' </summary>
	Friend Function HandleMediaItemInfoViewCommand( _
		    objectVerb As String, _
		    parametersArray() As String, _
		    commandCaption As String, _
		    reason As String _
		    ) As PerformResult
		
		'note that this Method will be running on it's own thread here and that we need to dispatch 
		'    UI updates to the main thread via the Application Dispatcher

		Debug.EnterMethod()
		
		If String.IsNullOrWhiteSpace(objectVerb) Then
			Debug.ExitMethod("failed, no Verb")
			Return New PerformResult(PerformResult.ResultEnum.Command_does_not_have_a_valid_verb, _
				"No Verb")
		End If
		
		Dim MediaItemInfoViewCommandType As MediaItemInfoViewCommandTypeEnum = MediaItemInfoViewCommandTypeEnum.Unknown
		' The parsed value, including Unknown, is handed to the overload together with the raw
		' verb string, so any rejection of unknown verbs happens there.
		[Enum].TryParse(objectVerb, True, MediaItemInfoViewCommandType)

		' Only stationId is needed, so a single entry is enough.
		If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
			Debug.ExitMethod("failed, no parameters")
			Return New PerformResult(PerformResult.ResultEnum.Command_must_have_parameters, _
				"No parameters")
		End If
		
		' The station id is worked out before dispatching, so only an Integer is captured by the
		' lambda.
		Dim stationId As Integer = GetStationId(parametersArray(0))

		'wraps the main handling in a Invoke to dispatch it to the main thread
		Dim returnValue As PerformResult = My.Application.Dispatcher.Invoke( _
		Function() As PerformResult
			' Dispatcher.Invoke blocks this thread until the lambda has run on the dispatcher's
			' thread and then passes its PerformResult back as the return value.
			Return HandleMediaItemInfoViewCommand(MediaItemInfoViewCommandType, objectVerb, stationId)
		End Function)		
		
		Debug.ExitMethod("result: " & returnValue.ToString)
		Return returnValue
	End Function
	
	''' <summary>
	''' Catalogue entries for the two media item info view verbs; each takes only a stationId.
	''' </summary>
	Private Shared Function GetAllMediaItemInfoViewCommands() As List(Of CommandDetailsStructure)
		Dim returnValue As New List(Of CommandDetailsStructure) From { _
			New CommandDetailsStructure() With { _
				.Area = AreaEnum.MediaItemInfoView, _
				.Verb = "PlayPause", _
				.Description = "Play/Pause the media item in the first available MediaItemInfoView (or window)", _
				.Parameters = "stationId", _
				.Notes = ""}, _
				New CommandDetailsStructure() With { _
					.Area = AreaEnum.MediaItemInfoView, _
					.Verb = "PlayStop", _
					.Description = "Play/Stop the media item in the first available MediaItemInfoView (or window)", _
					.Parameters = "stationId", _
					.Notes = ""} _
			}
		
		Return returnValue	
	End Function

#End Region 

#Region "Number Commands"
	''' <summary>
	''' Unknown is the default, so any verb not matching the four operations goes to the Case Else
	''' branch.
	''' </summary>
	Friend Enum NumberCommandTypeEnum
		Unknown
		Add
		Subtract
		Multiply
		Divide
	End Enum
	

	'allows for the handling of one value with additional values as parameters
	Friend Function HandleNumberCommand( _
		    objectVerb As String, _
		    parametersArray() As String, _
		    commandCaption As String, _
		    reason As String _
		    ) As PerformResult
		
		' Every arithmetic branch needs at least two entries, and entries that are blank or not
		' numeric are skipped rather than rejected.
		Debug.EnterMethod()
		
		If String.IsNullOrWhiteSpace(objectVerb) Then
			Debug.ExitMethod("failed, no Verb")
			Return New PerformResult(PerformResult.ResultEnum.Command_does_not_have_a_valid_verb, "No Verb")
		End If
		
		Dim commandType As NumberCommandTypeEnum = NumberCommandTypeEnum.Unknown
		[Enum].TryParse(objectVerb, True, commandType)
		
		Dim app = My.Application
		
		' On success the computed total is returned as the third PerformResult argument, with an
		' empty message.
		Select Case commandType
			
			Case NumberCommandTypeEnum.Add
				' Two entries are required, but after filtering there may be fewer usable numbers;
				' {"5", "x"} gives 5.
				If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
					Debug.ExitMethod("failed, no parameters")
					Return New PerformResult(PerformResult.ResultEnum.Command_must_have_parameters, "No parameters, require at least 2 numbers as parameters to add together")
				End If
				
				Dim total As Double = 0
				
				Try
					' Every entry, including the first, is summed: {"1", "2", "3.5"} gives 6.5; if
					' none of them are numeric the sum is 0.
					total = (From s As String In parametersArray _
						Where Not String.IsNullOrWhiteSpace(s) AndAlso _
						IsNumeric(s) _
						Select Convert.ToDouble(s)) _
						.Sum()
				Catch ex As Exception
					' Conversion failures inside the query are caught here and their message is
					' returned as the result text.
					Debug.ExitMethod("Failed {0}", ex.Message)
					Return New PerformResult(PerformResult.ResultEnum.specified_playerIndex_not_in_range, ex.Message)
				End Try
				
				Debug.ExitMethod($"Returning {total}")
				Return New PerformResult(PerformResult.ResultEnum.success, "", total)
				
			Case NumberCommandTypeEnum.Subtract
				If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
					Debug.ExitMethod("failed, no parameters")
					Return New PerformResult(PerformResult.ResultEnum.Command_must_have_parameters, "No parameters, requires an initial number and at least 1 more number as parameters to subtract from the initial number")
				End If
				
				' Unlike Add, the first entry is the starting value and must itself be numeric, or
				' the command fails before any arithmetic is done.
				If Not IsNumeric(parametersArray(0)) Then
					Debug.ExitMethod("failed, initial is not a valid number")
					Return New PerformResult(PerformResult.ResultEnum.specified_playerIndex_not_in_range, "The first number is not a valid number")
				End If
				
				Try
					Dim total As Double = 0
					total = Convert.ToDouble(parametersArray(0))
					' The remaining numeric entries are summed and taken away in one step: {"10",
					' "3", "x", "2"} gives 10 - 5 = 5.
					total -= (From s As String In parametersArray.Skip(1) _
						Where Not String.IsNullOrWhiteSpace(s) AndAlso _
						IsNumeric(s) _
						Select Convert.ToDouble(s)) _
						.Sum()

					Debug.ExitMethod($"Returning {total}")
					Return New PerformResult(PerformResult.ResultEnum.success, "", total)
				Catch ex As Exception
					Debug.ExitMethod("Failed {0}", ex.Message)
					Return New PerformResult(PerformResult.ResultEnum.specified_playerIndex_not_in_range, ex.Message)
				End Try
				
			' Same structure as Subtract: a required numeric first entry, followed by optional
			' factors.
			Case NumberCommandTypeEnum.Multiply
				If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
					Debug.ExitMethod("failed, no parameters")
					Return New PerformResult(PerformResult.ResultEnum.Command_must_have_parameters, "No parameters, require at least 2 numbers as parameters to multiple together")
				End If
				
				If Not IsNumeric(parametersArray(0)) Then
					Debug.ExitMethod("failed, initial is not a valid number")
					Return New PerformResult(PerformResult.ResultEnum.specified_playerIndex_not_in_range, "The first number is not a valid number")
				End If
				
				Try
					Dim total As Double = 0
					total = Convert.ToDouble(parametersArray(0))
					' The query is deferred and only runs as the loop enumerates it, so conversion
					' errors are thrown inside the Try and caught below.
					For Each d In (From s As String In parametersArray.Skip(1) _
						Where Not String.IsNullOrWhiteSpace(s) AndAlso _
						IsNumeric(s) _
						Select Convert.ToDouble(s))
						' Factors are applied in order: {"2", "3", "4"} gives 24; if no later
						' entry is numeric, the first value is returned unchanged.
						total *= d
					Next

					Debug.ExitMethod($"Returning {total}")
					Return New PerformResult(PerformResult.ResultEnum.success, "", total)
				Catch ex As Exception
					Debug.ExitMethod("Failed {0}", ex.Message)
					Return New PerformResult(PerformResult.ResultEnum.specified_playerIndex_not_in_range, ex.Message)
				End Try
				
			' Divides the first value by each later numeric entry in turn.
			Case NumberCommandTypeEnum.Divide
				If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
					Debug.ExitMethod("failed, no parameters")
					Return New PerformResult(PerformResult.ResultEnum.Command_must_have_parameters, "No parameters, requires an initial number and at least 1 more number as parameters to divide the initial number by")
				End If
				
				If Not IsNumeric(parametersArray(0)) Then
					Debug.ExitMethod("failed, initial is not a valid number")
					Return New PerformResult(PerformResult.ResultEnum.specified_playerIndex_not_in_range, "The first number is not a valid number")
				End If
				
				Try
					Dim total As Double = 0
					total = Convert.ToDouble(parametersArray(0))
					For Each d In (From s As String In parametersArray.Skip(1) _
						Where Not String.IsNullOrWhiteSpace(s) AndAlso _
						IsNumeric(s) _
						Select Convert.ToDouble(s))
						' With Double division a zero divisor raises no exception: {"10", "0"}
						' gives Infinity and {"0", "0"} gives NaN, and both are returned as
						' success; {"10", "4", "5"} gives 0.5.
						total /= d
					Next

					Debug.ExitMethod($"Returning {total}")
					Return New PerformResult(PerformResult.ResultEnum.success, "", total)
				Catch ex As Exception
					Debug.ExitMethod("Failed {0}", ex.Message)
					Return New PerformResult(PerformResult.ResultEnum.specified_playerIndex_not_in_range, ex.Message)
				End Try
				
			' Reached for Unknown, meaning any verb other than the four names, matched without
			' regard to case.
			Case Else
				Debug.ExitMethod("failed, unknown command")
				Return New PerformResult(PerformResult.ResultEnum.invalid_verb_string_for_command_area_1, _
					"invalid verb:" & objectVerb)
		End Select
	End Function
	
	''' <summary>
	''' Catalogue entries for the four arithmetic verbs, each taking an initial number followed by
	''' further numbers.
	''' </summary>
	Private Shared Function GetAllNumberCommands() As List(Of CommandDetailsStructure)
		Dim returnValue As New List(Of CommandDetailsStructure) From { _
				New CommandDetailsStructure() With { _
					.Area = AreaEnum.Number, _
					.Verb = "Add", _
					.Description = "Adds one or more numbers to an initial number", _
					.Parameters = "initialNumber,number1,number2...", _
					.Notes = ""}, _
				New CommandDetailsStructure() With { _
					.Area = AreaEnum.Number, _
					.Verb = "Subtract", _
					.Description = "Subtracts one or more numbers from the initial number", _
					.Parameters = "initialNumber,number1,number2...", _
					.Notes = ""}, _
				New CommandDetailsStructure() With { _
					.Area = AreaEnum.Number, _
					.Verb = "Multiply", _
					.Description = "Multiplies an initial number by one or more numbers", _
					.Parameters = "initialNumber,number1,number2...", _
					.Notes = ""}, _
				New CommandDetailsStructure() With { _
					.Area = AreaEnum.Number, _
					.Verb = "Divide", _
					.Description = "Divides an initial number by one or more numbers", _
					.Parameters = "initialNumber,number1,number2...", _
					.Notes = ""} _
			}
		
		Return returnValue	
	End Function

#End Region 

End Class
End Namespace
