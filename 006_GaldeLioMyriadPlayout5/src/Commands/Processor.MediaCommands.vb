Imports Newtonsoft.Json.Linq
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.Common5
Imports DebugMode = GaldeLio.Common5.___BRDebug

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

	Friend Function HandleMediaCommand(objectVerb As String, parametersArray As String(), commandCaption As String, reason As String) As PerformResult
		DebugMode.EnterMethod()

		' This is checked before the verb is parsed, so a blank verb reports NoVerb rather than
		' InvalidVerb.
		If String.IsNullOrWhiteSpace(objectVerb) Then
			DebugMode.ExitMethod("failed, no Verb")
			Return New PerformResult(PerformResult.ResultEnum.NoVerb, "No Verb")
		End If

		' determine what specific command was requested
		Dim command As MediaCommandTypeEnum = MediaCommandTypeEnum.Unknown
		' Matching ignores case, and TryParse also accepts numeric text, so "2" picks the member
		' with value 2. On failure command is reset to the enum's default, and any value not
		' matched below ends at InvalidVerb.
		[Enum].TryParse(objectVerb, True, command)

		Dim myriadMedia As MyriadMedia = My.Application.MyriadDatabase.Media

		' This check runs before the verb is looked at, so an unknown verb sent with no parameters
		' reports ParametersRequired, not InvalidVerb.
		If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
			DebugMode.ExitMethod("failed, no parameters")
			Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, "No parameters")
		End If

		'*** PARSE PARAMETERS COMMON TO ALL MEDIA COMMANDS
		Dim parameterMediaStationId As Integer = Val(parametersArray(0))

		'stationId is not currently returned on any media command
		'so it can safely be ignored

		'*** HANDLE EACH COMMAND
		Select Case command
			' Parameters are read by position: 0 stationId, 1 mediaId, 2 filename. Count <= 2
			' rejects anything shorter than three, and extra entries are ignored.
			Case MediaCommandTypeEnum.ImportFile

				' verify other parameters (object id and filename) were specified
				If parametersArray.Count <= 2 Then
					DebugMode.ExitMethod("failed, missing parameters")
					Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, "parameters required: (stationId,mediaId,filename)")
				End If

				' verify there is an item in the object that corresponds with the object id
				Dim objectId As Integer = Val(parametersArray(1))
				' Val returns 0 for non-numeric text and stops at the first non-digit ("12x" gives
				' 12), so IsMediaIdValid is the only guard on the id.
				If Not myriadMedia.IsMediaIdValid(objectId) Then
					DebugMode.ExitMethod("failed, invalid mediaId")
					Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, "invalid Media Id")
				End If

				'try
				Try

					' get filename parameter
					Dim parameterImportFilename As String = parametersArray(2)

					' The lowered extension means ".ZIP" also takes the transport path. No
					' extension gives "" and falls to a plain media import. A null filename throws
					' here and is caught below.
					Dim ext As String = IO.Path.GetExtension(parameterImportFilename).ToLower()
					If ext = ".zip" Then
						Dim params As New MyriadMedia.ImportTransportFileParams

						' attempt to do the import
						Dim result As MyriadMedia.ImportMediaFileResult =
								   myriadMedia.ImportTransportFileAsync(objectId, parameterImportFilename, params, True).GetAwaiter.GetResult

						DebugMode.ExitMethod("result: " + result.ToString)
						Return New PerformResult(If(result.Success, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.UnknownFailure), result.FailureReason)
					Else

						Dim params As New MyriadMedia.ImportMediaFileParams

						' attempt to do the import
						Dim result As MyriadMedia.ImportMediaFileResult =
								   myriadMedia.ImportMediaFileAsync(objectId, parameterImportFilename, params, True).GetAwaiter.GetResult

						DebugMode.ExitMethod("result: " + result.ToString)
						Return New PerformResult(If(result.Success, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.UnknownFailure), result.FailureReason)
					End If

					'catch
				Catch ex As Exception

					DebugMode.ExitMethod("failed: " + ex.Message)
					Return New PerformResult(PerformResult.ResultEnum.UnknownFailure, ex.Message)
				End Try

			Case MediaCommandTypeEnum.DeleteItem
				' verify other parameters (object id) were specified
				If parametersArray.Count <= 1 Then
					DebugMode.ExitMethod("failed, missing parameters")
					Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, "parameters required: (stationId,mediaId)")
				End If

				' verify there is an item in the object that corresponds with the object id
				Dim objectId As Integer = Val(parametersArray(1))
				If Not myriadMedia.IsMediaIdValid(objectId) Then
					DebugMode.ExitMethod("failed, invalid mediaId")
					Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, "invalid Media Id")
				End If

				' attempt to do the delete
				Dim result As Boolean = myriadMedia.DeleteItemAsync(objectId, Nothing, True).GetAwaiter.GetResult

				DebugMode.ExitMethod("result: " + result.ToString)
				' Only the result code is returned; a delete gives no failure reason text.
				Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.UnknownFailure))

			Case MediaCommandTypeEnum.CopyItem, MediaCommandTypeEnum.MoveItem
				' verify other parameters (source object id and dest object id) were specified
				If parametersArray.Count <= 2 Then
					DebugMode.ExitMethod("failed, missing parameters")
					Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, "parameters required: (stationId,sourceMediaId,destMediaId)")
				End If

				' verify there is an item in the source object that corresponds with the object id
				Dim sourceObjectId As Integer = Val(parametersArray(1))
				If Not myriadMedia.IsMediaIdValid(sourceObjectId) Then
					DebugMode.ExitMethod("failed, invalid mediaId")
					Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, "invalid sourceMediaId")
				End If

				' verify there is an item in the dest object that corresponds with the object id
				Dim destObjectId As Integer = Val(parametersArray(2))
				If Not myriadMedia.IsMediaIdValid(destObjectId) Then
					DebugMode.ExitMethod("failed, invalid mediaId")
					Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, "invalid destMediaId")
				End If

				Dim result As Boolean

				' This is only reached for CopyItem or MoveItem, so result is always assigned
				' before it is logged.
				Select Case command

					Case MediaCommandTypeEnum.MoveItem
						' attempt to do the move
						result = myriadMedia.MoveItemAsync(sourceObjectId, destObjectId, Nothing, True).GetAwaiter.GetResult

					Case MediaCommandTypeEnum.CopyItem
						' attempt to do the copy
						result = myriadMedia.CopyItemAsync(sourceObjectId, destObjectId, Nothing, True).GetAwaiter.GetResult

				End Select

				DebugMode.ExitMethod("result: " + result.ToString)
				Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.UnknownFailure))

		End Select

		'*** DON'T KNOW HOW TO HANDLE THIS COMMAND
		DebugMode.ExitMethod("failed, unknown command")
		Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, "invalid verb:" + objectVerb)

	End Function

	''' <summary>
	''' Each Verb must equal a MediaCommandTypeEnum name for HandleMediaCommand to parse it, and
	''' each Parameters order must match the indexes read there.
	''' </summary>
	Private Shared Function GetAllMediaCommands() As List(Of CommandDetailsStructure)
		Return New List(Of CommandDetailsStructure) From {
			 New CommandDetailsStructure With {.Area = AreaEnum.Media,
				.Verb = "ImportFile",
				.Description = "Imports a Media File into the specified Media Id",
				.Parameters = "stationId,mediaId,filename",
				.Notes = "stationId is not currently used so should be set to -1"},
			 New CommandDetailsStructure With {.Area = AreaEnum.Media,
				.Verb = "DeleteItem",
				.Description = "Deletes the item in the specified Media Id",
				.Parameters = "stationId,mediaId",
				.Notes = "stationId is not currently used so should be set to -1"},
			 New CommandDetailsStructure With {.Area = AreaEnum.Media,
				.Verb = "CopyItem",
				.Description = "Copies the item in the specified sourceMediaId to the destMediaId",
				.Parameters = "stationId,sourceMediaId,destMediaId",
				.Notes = "stationId is not currently used so should be set to -1"},
			 New CommandDetailsStructure With {.Area = AreaEnum.Media,
				.Verb = "MoveItem",
				.Description = "Moves the item in the specified sourceMediaId to the destMediaId",
				.Parameters = "stationId,sourceMediaId,destMediaId",
				.Notes = "stationId is not currently used so should be set to -1"}
		}
	End Function

End Class
End Namespace
