' Builds the help catalogue for the QAE command area: one private function returns a fresh list of
' command descriptions, each giving a verb, a description, its comma-separated parameter names and
' usage notes. Where a parameter accepts a fixed set of values, the list of choices is worked out
' when the catalogue is built. The mode choices come from the enum helper here, and the chain-type
' and dump-mode choices come from other helpers on the same partial class.
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared

Namespace Commands
  Partial Public Class Processor
    Inherits ProcessorBase

#Region "QAE Commands"

    Private Shared Function GetValidQaeModesString() As String
      ' Enum.GetValues returns an untyped Array, so each element is cast back to QaeModeEnum
      ' before filtering. The names come out in the enum's value order. Unknown and
      ' AwaitingInstruction are dropped so the list holds only modes a caller can ask for: an enum
      ' of Unknown, A, B and AwaitingInstruction would yield "A/B".
      Dim modes = (From value In System.[Enum].GetValues(GetType(QaeModeEnum)) _
                      Select mode = CType(value, QaeModeEnum) _
                      Where _
                        mode <> QaeModeEnum.Unknown _
                        AndAlso mode <> QaeModeEnum.AwaitingInstruction _
                      Select s = mode.ToString()).ToList()
      ' The slash separator keeps the choices apart from the commas that separate parameter names
      ' when this text is added to a Parameters string.
      Return String.Join("/", modes)
    End Function

    ''' <summary>
    ''' A new list is built on every call, so callers can change the result without affecting later
    ''' calls. Entries keep the order of the Add calls, and there are eleven of them.
    ''' </summary>
    Private Shared Function GetAllQaeCommands() As List(Of CommandDetailsStructure)
      Dim commands As New List(Of CommandDetailsStructure)

      ' Parameters lists argument names in positional order, and every command in this area takes
      ' stationId first.
      commands.Add(New CommandDetailsStructure() With {.Area = AreaEnum.Qae,
                                                       .Verb = "Go",
                                                       .Description = "Plays the next item from the Scheduled Log",
                                                       .Parameters = "stationId",
                                                       .Notes = ""})
      ' The mode choices are added to the parameter text itself, so any new value added to
      ' QaeModeEnum shows up here without editing this entry.
      commands.Add(New CommandDetailsStructure() With {.Area = AreaEnum.Qae,
                                                       .Verb = "ChangeMode",
                                                       .Description = "Changes the current Scheduled Log Playback Mode",
                                                       .Parameters = "stationId," & GetValidQaeModesString(),
                                                       .Notes = ""})
      commands.Add(New CommandDetailsStructure() With {.Area = AreaEnum.Qae,
                                                       .Verb = "ToggleMode",
                                                       .Description = "Toggles the current Scheduled Log Playback Mode",
                                                       .Parameters = "stationId",
                                                       .Notes = ""})
      ' itemIndex is one-based, counted from the currently playing item, as the Notes explain.
      commands.Add(New CommandDetailsStructure() With {.Area = AreaEnum.Qae,
                                                       .Verb = "ChangeItemEnding",
                                                       .Description = "Change the ending ('Chain') of the specified item from the QAE",
                                                       .Parameters = "stationId,itemIndex," & GetValidLogItemChainTypesString(),
                                                       .Notes = "'current' item is 1, 'next to play' is 2 and so on"})
      commands.Add(New CommandDetailsStructure() With {.Area = AreaEnum.Qae,
                                                       .Verb = "ToggleItemEnding",
                                                       .Description = "Toggles the ending ('Chain') of the specified item from the QAE",
                                                       .Parameters = "stationId,itemIndex",
                                                       .Notes = "'current' item is 1, 'next to play' is 2 and so on."})
      ' Unlike ChangeMode, the allowed dumpType values go into Notes, and Parameters keeps only
      ' the name dumpType.
      commands.Add(New CommandDetailsStructure() With {.Area = AreaEnum.Qae,
                                                       .Verb = "DumpItem",
                                                       .Description = "Dumps the specified item from the QAE",
                                                       .Parameters = "stationId,itemIndex,dumpType",
                                                       .Notes = "'current' item is 1, 'next to play' is 2 and so on. Valid values for dumpType are " & GetValidDumpModeString()})
      commands.Add(New CommandDetailsStructure() With {.Area = AreaEnum.Qae,
                                                       .Verb = "PreCue",
                                                       .Description = "Checks that all items are Pre-Cued in QAE ready to play",
                                                       .Parameters = "stationId,itemIndex",
                                                       .Notes = ""})
      ' The duration is given in seconds and may be fractional, so 0.5 means a half-second fade.
      ' Zero is excluded by the stated rule.
      commands.Add(New CommandDetailsStructure() With {.Area = AreaEnum.Qae,
                                                       .Verb = "FadeAllCompletingItems",
                                                       .Description = "Fades out any items that have finished in the QAE but are still running in the background e.g. long running audio beds",
                                                       .Parameters = "stationId,fadeDuration",
                                                       .Notes = "fadeDuration is in seconds, must be greater than zero, but can be fractions of a second e.g. 0.5"})
      ' This targets the same background items as FadeAllCompletingItems but ends them without a
      ' fade, so it takes no duration.
      commands.Add(New CommandDetailsStructure() With {.Area = AreaEnum.Qae,
                                                       .Verb = "CloseAllCompletingItems",
                                                       .Description = "Closes any items that have finished in the QAE but are still running in the background e.g. long running audio beds",
                                                       .Parameters = "stationId",
                                                       .Notes = ""})
      ' GetStatus reports the overall QAE state, while the next entry, GetMode, reports only the
      ' playback mode that ChangeMode and ToggleMode set.
      commands.Add(New CommandDetailsStructure() With {.Area = AreaEnum.Qae,
                                                       .Verb = "GetStatus",
                                                       .Description = "Returns the current status of QAE that is responsible for playing items from the Scheduled Log",
                                                       .Parameters = "stationId",
                                                       .Notes = ""})
      commands.Add(New CommandDetailsStructure() With {.Area = AreaEnum.Qae,
                                                       .Verb = "GetMode",
                                                       .Description = "Returns the current mode of QAE that is responsible for playing items from the Scheduled Log",
                                                       .Parameters = "stationId",
                                                       .Notes = ""})
      ' The returned list belongs to the caller.
      Return commands
    End Function

#End Region

  End Class

End Namespace
