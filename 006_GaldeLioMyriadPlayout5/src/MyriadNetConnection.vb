' Talks to a remote playout peer over a line-based text protocol on behalf of a station. Incoming
' text is matched by prefix and turned into base-class events for advert breaks, split groups,
' break lengths and group ranges. Outgoing commands put break times as UTC timestamps ending in
' "Z" and group ids as invariant integers. Gaining control, or a "CG EDITED" notice, triggers the
' same two requests for group ranges and in-use groups. The split-group commands also record a
' metrics event and bracket their work with debug enter and exit calls.
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadDatabaseCore5

Public Class MyriadNetConnection
		Inherits MyriadNetworkBase

	''' <summary>
	''' Set only in the constructor, always to Standard, and returned by NetworkType.
	''' </summary>
	Private _NetworkType As MyriadNetConnectionBase.NetworkTypeEnum

	''' <summary>
	''' The user logged in to the program.
	''' </summary>
	Public Property CurrentUser As MyriadUser

	Public Overrides ReadOnly Property NetworkType As MyriadNetConnectionBase.NetworkTypeEnum
		Get
			Return _NetworkType
		End Get
	End Property

	Public Sub New(stationId As Integer)
		MyBase.New(stationId)
		_NetworkType = MyriadNetConnectionBase.NetworkTypeEnum.Standard
	End Sub

	Protected Overrides Sub DoControlEndedWork()
	End Sub

	''' <summary>
	''' Asks for ranges and in-use groups; the parser below handles replies beginning "SET CGR INS,"
	''' and "SET CG INS,".
	''' </summary>
	Protected Overrides Sub DoControlGrantedWork()
		SendMessage("GET CGR INS")
		SendMessage("GET CG INS,INUSE")
	End Sub

	''' <summary>
	''' Order matters: "LOG EDITED" and "CG EDITED" are tested before the general "LOG " and "CG "
	''' branches. If moved after them, those notices would fall into a branch where no sub-case
	''' matches and would be dropped. Anything that matches no prefix is ignored.
	''' </summary>
	Protected Overrides Sub DoProcessRecievedMessageWork(messageText As String)
		If messageText <> "" Then
			If messageText.StartsWith("LOG EDITED", StringComparison.InvariantCultureIgnoreCase) Then
				TriggerAdvertLogEdited(New EventArgs)
			ElseIf messageText.StartsWith("CG EDITED", StringComparison.InvariantCultureIgnoreCase) Then
				SendMessage("GET CGR INS")
				SendMessage("GET CG INS,INUSE")
			ElseIf messageText.StartsWith("LOG ", StringComparison.InvariantCultureIgnoreCase) Then
				If messageText.StartsWith("LOG PLAYED", StringComparison.InvariantCultureIgnoreCase) Then
					' Substring skips the prefix plus one separator, so for "LOG PLAYED x" it
					' starts at index 11 and yields "x". A message with nothing after the prefix
					' makes Substring throw. ToUniversalTime leaves a Utc value unchanged and
					' converts Local or Unspecified values from local time.
					Dim bTime As Date = ParseDate(messageText.Substring("LOG PLAYED".Length + 1))
					TriggerAdvertBreakNotificationEvent(New MyriadNetworkBase.AdvertBreakNotificationEventArgs(NotificationTypeEnum.Started, bTime.ToUniversalTime))
				ElseIf messageText.StartsWith("LOG FAILED", StringComparison.InvariantCultureIgnoreCase) Then
					Dim bTime As Date = ParseDate(messageText.Substring("LOG FAILED".Length + 1))
					TriggerAdvertBreakNotificationEvent(New MyriadNetworkBase.AdvertBreakNotificationEventArgs(NotificationTypeEnum.Failed, bTime.ToUniversalTime))
				ElseIf messageText.StartsWith("LOG DUMPED", StringComparison.InvariantCultureIgnoreCase) Then
					Dim bTime As Date = ParseDate(messageText.Substring("LOG DUMPED".Length + 1))
					TriggerAdvertBreakNotificationEvent(New MyriadNetworkBase.AdvertBreakNotificationEventArgs(NotificationTypeEnum.Dumped, bTime.ToUniversalTime))
				ElseIf messageText.StartsWith("LOG PLAYCOMPLETE", StringComparison.InvariantCultureIgnoreCase) Then
					Dim bTime As Date = ParseDate(messageText.Substring("LOG PLAYCOMPLETE".Length + 1))
					TriggerAdvertBreakNotificationEvent(New MyriadNetworkBase.AdvertBreakNotificationEventArgs(NotificationTypeEnum.StoppedNatural, bTime.ToUniversalTime))
				ElseIf messageText.StartsWith("LOG PLAYENDING", StringComparison.InvariantCultureIgnoreCase) Then
					' Only the first comma-separated field is used as the break time; an empty
					' remainder raises no event.
					Dim remainderString As String = messageText.Substring("LOG PLAYENDING".Length + 1)
					If remainderString > "" Then
						Dim bTime As Date = ParseDate(remainderString.Split(","c)(0))
						TriggerAdvertBreakNotificationEvent(New MyriadNetworkBase.AdvertBreakNotificationEventArgs(NotificationTypeEnum.Pausing, bTime.ToUniversalTime))
					End If
				End If
			ElseIf messageText.StartsWith("CG ", StringComparison.InvariantCultureIgnoreCase) Then
				If messageText.StartsWith("CG PLAYED", StringComparison.InvariantCultureIgnoreCase) Then
					' Val reads the leading number, so "12abc" gives 12 and non-numeric text gives
					' 0. CInt then rounds that Double to an Integer.
					Dim groupId As Integer = CInt(Val(messageText.Substring("CG PLAYED".Length + 1)))
					TriggerSplitGroupNotificationEvent(New MyriadNetworkBase.SplitGroupNotificationEventArgs(NotificationTypeEnum.Started, groupId))
				ElseIf messageText.StartsWith("CG FAILED", StringComparison.InvariantCultureIgnoreCase) Then
					Dim groupId As Integer = CInt(Val(messageText.Substring("CG FAILED".Length + 1)))
					TriggerSplitGroupNotificationEvent(New MyriadNetworkBase.SplitGroupNotificationEventArgs(NotificationTypeEnum.Failed, groupId))
				ElseIf messageText.StartsWith("CG DUMPED", StringComparison.InvariantCultureIgnoreCase) Then
					Dim groupId As Integer = CInt(Val(messageText.Substring("CG DUMPED".Length + 1)))
					TriggerSplitGroupNotificationEvent(New MyriadNetworkBase.SplitGroupNotificationEventArgs(NotificationTypeEnum.Dumped, groupId))
				ElseIf messageText.StartsWith("CG PLAYCOMPLETE", StringComparison.InvariantCultureIgnoreCase) Then
					Dim groupId As Integer = CInt(Val(messageText.Substring("CG PLAYCOMPLETE".Length + 1)))
					TriggerSplitGroupNotificationEvent(New MyriadNetworkBase.SplitGroupNotificationEventArgs(NotificationTypeEnum.StoppedNatural, groupId))
				ElseIf messageText.StartsWith("CG PLAYENDING", StringComparison.InvariantCultureIgnoreCase) Then
					Dim remainderString As String = messageText.Substring("CG PLAYENDING".Length + 1)
					If remainderString > "" Then
						Dim groupId As Integer = CInt(Val(remainderString.Split(","c)(0)))
						TriggerSplitGroupNotificationEvent(New MyriadNetworkBase.SplitGroupNotificationEventArgs(NotificationTypeEnum.Pausing, groupId))
					End If
				End If
			ElseIf messageText.StartsWith("SET LOG BLS,", StringComparison.InvariantCultureIgnoreCase) Then
				' Items are comma separated, each "time|shortest|longest" with an optional fourth
				' "priority" part, all lengths in seconds. For "SET LOG BLS,T|30|90" the break
				' gets 30 s and 90 s, and PriorityLength keeps its default. Items with fewer than
				' three parts are skipped, and the event fires only if at least one item parses.
				Dim remainderString As String = messageText.Substring("SET LOG BLS,".Length)
				If remainderString > "" Then
					Dim breakInfos As New List(Of SplitBreak)
					For Each breakInfoString As String In remainderString.Split(","c)
						If breakInfoString > "" Then
							Dim breakInfoParts() As String = breakInfoString.Split("|"c)
							If breakInfoParts.Count >= 3 Then
								Dim breakInfo As New SplitBreak With {.BreakDateTimeUtc = ParseDate(breakInfoParts(0)),
									.ShortestLength = TimeSpan.FromSeconds(Val(breakInfoParts(1))),
									.LongestLength = TimeSpan.FromSeconds(Val(breakInfoParts(2)))}
								If breakInfoParts.Count >= 4 Then
									breakInfo.PriorityLength = TimeSpan.FromSeconds(Val(breakInfoParts(3)))
								End If
								breakInfos.Add(breakInfo)
							End If
						End If
					Next
					If breakInfos.Count > 0 Then
						TriggerAdvertBreaksInformationEvent(New MyriadNetworkBase.AdvertBreakInfoEventArgs With {.BreakInfos = breakInfos})
					End If
				End If
			ElseIf messageText.StartsWith("SET CGR INS,", StringComparison.InvariantCultureIgnoreCase) Then
				' Items are "index|title"; because of the splits, a title cannot contain a comma
				' or a pipe. Items with fewer than two parts are skipped, and the event fires only
				' if one survives.
				Dim remainderString As String = messageText.Substring("SET CGR INS,".Length)
				If remainderString > "" Then
					Dim groupRanges As New SplitGroupRangeInfoEventArgs With {.GroupRangeInfos = New List(Of SplitGroupRangeInfoEventArgs.GroupRangeInfo)}
					For Each breakInfoString As String In remainderString.Split(","c)
						If breakInfoString > "" Then
							Dim breakInfoParts() As String = breakInfoString.Split("|"c)
							If breakInfoParts.Count >= 2 Then
								groupRanges.GroupRangeInfos.Add(New MyriadNetworkBase.SplitGroupRangeInfoEventArgs.GroupRangeInfo With {
									.RangeIndex = CInt(Val(breakInfoParts(0))),
									.RangeTitle = breakInfoParts(1)
								})
							End If
						End If
					Next
					If groupRanges.GroupRangeInfos.Count > 0 Then
						TriggerSplitGroupRangesInformationEvent(groupRanges)
					End If
				End If
			ElseIf messageText.StartsWith("SET CG INS,", StringComparison.InvariantCultureIgnoreCase) Then
				' Items are "id|shortest|longest|title" with an optional fifth "priority" part in
				' seconds, for example "5|10|20|Name|15". Items with fewer than four parts are
				' skipped. Unlike the other lists, the event fires even when no item parsed, as
				' long as the remainder was non-empty. AllGroupsIncluded is always False here.
				Dim remainderString As String = messageText.Substring("SET CG INS,".Length)
				If remainderString > "" Then
					Dim groupInfos As New MyriadNetworkBase.SplitGroupInfoEventArgs With {.GroupInfos = New List(Of SplitGroup),
																						  .AllGroupsIncluded = False}
					For Each groupInfoString As String In remainderString.Split(","c)
						If groupInfoString > "" Then
							Dim groupInfoParts() As String = groupInfoString.Split("|"c)
							If groupInfoParts.Count >= 4 Then
								Dim groupInfo As New SplitGroup With {.GroupId = CInt(Val(groupInfoParts(0))),
									.ShortestLength = TimeSpan.FromSeconds(Val(groupInfoParts(1))),
									.LongestLength = TimeSpan.FromSeconds(Val(groupInfoParts(2))),
									.GroupTitle = groupInfoParts(3)}
								If groupInfoParts.Count >= 5 Then
									groupInfo.PriorityLength = TimeSpan.FromSeconds(Val(groupInfoParts(4)))
								End If
								groupInfos.GroupInfos.Add(groupInfo)
							End If
						End If
					Next
					TriggerSplitGroupsInformationEvent(groupInfos)
				End If
			ElseIf messageText.StartsWith("GET LOG CURRENTITEMS", StringComparison.InvariantCultureIgnoreCase) Then
				' Request for current and next LOG items - update play outs
				SendCurrentHourInfo()
				SendCurrentAndNextLogItems()
			End If
		End If
	End Sub

	''' <summary>
	''' Comparing with Nothing tests for the default Date, which returns False without sending. The
	''' escaped format keeps the separators literal whatever the current culture, giving
	''' "yyyy-MM-ddTHH:mm:ss" followed by "Z".
	''' </summary>
	Public Overrides Function PlayAdvertBreak(breakDateUtc As Date) As Boolean
		If breakDateUtc = Nothing Then
			Return False
		Else
			Return SendMessage("LOG PLAY " & breakDateUtc.ToUniversalTime.ToString("yyyy\-MM\-dd\THH\:mm\:ss") & "Z")
		End If
	End Function

	Public Overrides Function CueAdvertBreak(breakDateUtc As Date) As Boolean
		If breakDateUtc = Nothing Then
			Return False
		Else
			Return SendMessage("LOG CUE " & breakDateUtc.ToUniversalTime.ToString("yyyy\-MM\-dd\THH\:mm\:ss") & "Z")
		End If
	End Function

	Public Overrides Function DumpAdvertBreak(breakDateUtc As Date) As Boolean
		If breakDateUtc = Nothing Then
			Return False
		Else
			Return SendMessage("LOG DUMP " & breakDateUtc.ToUniversalTime.ToString("yyyy\-MM\-dd\THH\:mm\:ss") & "Z")
		End If
	End Function

	''' <summary>
	''' Each time adds a leading comma, so two breaks produce "GET LOG BLS,t1,t2". A null or empty
	''' list returns False without sending.
	''' </summary>
	Public Overrides Function RequestBreakLengths(breaks As List(Of Date)) As Boolean
		If breaks Is Nothing OrElse breaks.Count = 0 Then
			Return False
		Else
			Dim breakList As String = ""
			For Each bTime As Date In breaks
				breakList &= "," & bTime.ToUniversalTime.ToString("yyyy\-MM\-dd\THH\:mm\:ss") & "Z"
			Next

			Return SendMessage("GET LOG BLS" & breakList)
		End If
	End Function

	''' <summary>
	''' Builds "GET CG INS,3,7" for groups 3 and 7, the same command that DoControlGrantedWork sends
	''' with "INUSE". A null or empty list returns False without sending.
	''' </summary>
	Public Overrides Function RequestSplitGroupLengths(groups As List(Of Integer)) As Boolean
		If groups Is Nothing OrElse groups.Count = 0 Then
			Return False
		Else
			Dim groupList As String = ""
			For Each group As Integer In groups
				groupList &= "," & ToInvariantString(group)
			Next

			Return SendMessage("GET CG INS" & groupList)
		End If
	End Function

	''' <summary>
	''' The metric stores groupId as a Double. CInt(True) is -1 in Visual Basic, so "isConnected"
	''' records -1 when connected and 0 when not. When not connected the method returns False
	''' without sending; otherwise it returns SendMessage's result. Each return path has a matching
	''' ExitMethod2 call.
	''' </summary>
	Public Overrides Function PlaySplitGroup(groupId As Integer) As Boolean
		Dim debugLevel As DebugMode = DebugMode.Normal
		___BRDebug.EnterMethod2(debugLevel, "", "PlaySplitGroup", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\MyriadNetConnection.vb", 299)
		Dim metrics As New Dictionary(Of String, Double) From {{"groupId", groupId}, {"isConnected", CDbl(CInt(IsConnected))}}
		_Watcher.TrackEvent("PlaySplitGroup", Nothing, metrics)

		If Not IsConnected Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "not connected", "PlaySplitGroup", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\MyriadNetConnection.vb", 309)
			Return False
		Else
			Dim result As Boolean = SendMessage("CG PLAY " & ToInvariantString(groupId))
			___BRDebug.ExitMethod2(DebugMode.Normal, "result:" & result.ToString, "PlaySplitGroup", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\MyriadNetConnection.vb", 315)
			Return result
		End If
	End Function

	''' <summary>
	''' Follows the same pattern as PlaySplitGroup: record metrics, refuse when disconnected,
	''' otherwise send "CG CUE" with the id.
	''' </summary>
	Public Overrides Function CueSplitGroup(groupId As Integer) As Boolean
		Dim debugLevel As DebugMode = DebugMode.Normal
		___BRDebug.EnterMethod2(debugLevel, "", "CueSplitGroup", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\MyriadNetConnection.vb", 321)
		Dim metrics As New Dictionary(Of String, Double) From {
								  {"groupId", groupId},
								  {"isConnected", CDbl(CInt(IsConnected))}}
		_Watcher.TrackEvent("CueSplitGroup", Nothing, metrics)
		If Not IsConnected Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "not connected", "CueSplitGroup", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\MyriadNetConnection.vb", 331)
			Return False
		Else
			Dim result As Boolean = SendMessage("CG CUE " & ToInvariantString(groupId))
			___BRDebug.ExitMethod2(DebugMode.Normal, "result:" & result.ToString, "CueSplitGroup", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\MyriadNetConnection.vb", 337)
			Return result
		End If
	End Function

	''' <summary>
	''' Follows the same pattern as PlaySplitGroup: record metrics, refuse when disconnected,
	''' otherwise send "CG DUMP" with the id.
	''' </summary>
	Public Overrides Function DumpSplitGroup(groupId As Integer) As Boolean
		Dim debugLevel As DebugMode = DebugMode.Normal
		___BRDebug.EnterMethod2(debugLevel, "", "DumpSplitGroup", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\MyriadNetConnection.vb", 342)
		Dim metrics As New Dictionary(Of String, Double) From {
								  {"groupId", groupId},
								  {"isConnected", CDbl(CInt(IsConnected))}}
		_Watcher.TrackEvent("DumpSplitGroup", Nothing, metrics)
		If Not IsConnected Then
			___BRDebug.ExitMethod2(DebugMode.Normal, "not connected", "DumpSplitGroup", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\MyriadNetConnection.vb", 352)
			Return False
		Else
			Dim result As Boolean = SendMessage("CG DUMP " & ToInvariantString(groupId))
			___BRDebug.ExitMethod2(DebugMode.Normal, "result:" & result.ToString, "DumpSplitGroup", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\MyriadNetConnection.vb", 358)
			Return result
		End If
	End Function

End Class
