' Builds the help catalogue for the Players command area and defines small data classes that are
' exchanged as JSON. GetAllPlayersCommands returns a list of CommandDetailsStructure entries, each
' giving a verb, a description, a comma-separated parameter list and usage notes.
' SimpleNowPlayingItem turns a LogItem into a flat JSON-friendly record and can write one back
' into a LogItem. Zero timings and ids are left out of the JSON, and FillLogItem reads a missing
' value as "not sent". The remaining classes carry status for recorders, players and the Qae mode,
' and record details of a running command.
Imports Newtonsoft.Json
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports System.Linq.Enumerable

Namespace Commands
Partial Public Class Processor
  Inherits ProcessorBase

#Region "Players"
  ''' <summary>
  ''' Returns a new list on every call, in the order the entries are added. ThisCds is set to a
  ''' fresh instance before each With block because Add stores a reference to the object. Reusing
  ''' one instance would leave every entry holding the values written last.
  ''' </summary>
  Private Shared Function GetAllPlayersCommands() As List(Of CommandDetailsStructure)
    Dim ThisCdsList As List(Of CommandDetailsStructure) = New List(Of CommandDetailsStructure)
    Dim ThisCds As CommandDetailsStructure

    ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
    With ThisCdsList
      ' Most verbs come from PlayersCommandTypeEnum.ToString(), so renaming an enum member also
      ' changes the verb text shown here.
      With ThisCds : .Verb = PlayersCommandTypeEnum.Play.ToString() : .Description = "Starts a player playing" : .Parameters = "stationId,playerIndex" : .Notes = "playerIndex is required (1 to number of players)" : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      With ThisCds : .Verb = PlayersCommandTypeEnum.PlayToExtro.ToString() : .Description = "Starts a player playing and waits until it reaches the extro or is closed" : .Parameters = "stationId,playerIndex" : .Notes = "playerIndex is required (1 to number of players)" : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      With ThisCds : .Verb = PlayersCommandTypeEnum.PlayToEnd.ToString() : .Description = "Starts a player playing and waits until it reaches the end or is closed" : .Parameters = "stationId,playerIndex" : .Notes = "playerIndex is required (1 to number of players)" : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      With ThisCds : .Verb = PlayersCommandTypeEnum.PlayPause.ToString() : .Description = "Toggles a Player Playing/Paused" : .Parameters = "stationId,playerIndex" : .Notes = "playerIndex is required (1 to number of players)" : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      With ThisCds : .Verb = PlayersCommandTypeEnum.ReCue.ToString() : .Description = "Recues a player" : .Parameters = "stationId,playerIndex" : .Notes = "playerIndex is required (1 to number of players)" : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      With ThisCds : .Verb = PlayersCommandTypeEnum.Pause.ToString() : .Description = "Pauses a player" : .Parameters = "stationId,playerIndex" : .Notes = "playerIndex is required (1 to number of players)" : End With : .Add(ThisCds)
      ' FadeOut, FadeTo, Close, CloseAll, FadeOutItem and FadeToItem are string literals, not enum
      ' names, so they do not follow changes to PlayersCommandTypeEnum. The fade commands take an
      ' extra duration in milliseconds.
      .Add(New CommandDetailsStructure With {.Area = AreaEnum.Players, .Verb = "FadeOut", .Description = "Fades out a Player", .Parameters = "stationId,playerIndex,fadeDurationMsec", .Notes = "playerIndex is required (1 to number of players), fadeDurationMsec is number of milliseconds"})
      .Add(New CommandDetailsStructure With {.Area = AreaEnum.Players, .Verb = "FadeTo", .Description = "Fades a Player to a specified volume", .Parameters = "stationId,playerIndex,fadeDurationMsec,volumePercentage", .Notes = "playerIndex is required (1 to number of players), fadeDurationMsec is number of milliseconds"})
      .Add(New CommandDetailsStructure With {.Area = AreaEnum.Players, .Verb = "Close", .Description = "Closes a player", .Parameters = "stationId,playerIndex", .Notes = "playerIndex is required (1 to number of players)"})
      .Add(New CommandDetailsStructure With {.Area = AreaEnum.Players, .Verb = "CloseAll", .Description = "Closes any items in all players", .Parameters = "stationId", .Notes = ""})
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      ' The item commands add mediaId. Their notes explain that playerIndex 0 means searching the
      ' players for the item.
      With ThisCds : .Verb = PlayersCommandTypeEnum.PlayItem.ToString() : .Description = "Plays a specified item" : .Parameters = "stationId,playerIndex,mediaId" : .Notes = "if playerIndex is 0 then looks for the media item already in any player, or first available player if not found" : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      With ThisCds : .Verb = PlayersCommandTypeEnum.PlayItemToExtro.ToString() : .Description = "Plays a specified item and waits until it reaches the extro or is closed" : .Parameters = "stationId,playerIndex,mediaId" : .Notes = "if playerIndex is 0 then looks for the media item already in any player, or first available player if not found" : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      With ThisCds : .Verb = PlayersCommandTypeEnum.PlayItemToEnd.ToString() : .Description = "Plays a specified item and waits until it reaches the end or is closed" : .Parameters = "stationId,playerIndex,mediaId" : .Notes = "if playerIndex is 0 then looks for the media item already in any player, or first available player if not found" : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      With ThisCds : .Verb = PlayersCommandTypeEnum.PlayPauseItem.ToString() : .Description = "Toggles a specified Media item Playing/Paused" : .Parameters = "stationId,playerIndex,mediaId" : .Notes = "if playerIndex is 0 then looks for the media item already in any player, or first available player if not found" : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      With ThisCds : .Verb = PlayersCommandTypeEnum.CueItem.ToString() : .Description = "Cues a specified Media item" : .Parameters = "stationId,playerIndex,mediaId" : .Notes = "if playerIndex is 0 then looks for the media item already in any player, or first available player if not found" : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      ' The PauseItem, FadeOutItem, FadeToItem and CloseItem notes leave out the fallback to the
      ' first available player, because these verbs act on an item that is already loaded.
      With ThisCds : .Verb = PlayersCommandTypeEnum.PauseItem.ToString() : .Description = "Pauses a specified Media item" : .Parameters = "stationId,playerIndex,mediaId" : .Notes = "if playerIndex is 0 then looks for the media item already in any player" : End With : .Add(ThisCds)
      .Add(New CommandDetailsStructure With {.Area = AreaEnum.Players, .Verb = "FadeOutItem", .Description = "Fades out a specified Media item", .Parameters = "stationId,playerIndex,mediaId,fadeDurationMsec", .Notes = "if playerIndex is 0 then looks for the media item already in any player, fadeDurationMsec is number of milliseconds"})
      .Add(New CommandDetailsStructure With {.Area = AreaEnum.Players, .Verb = "FadeToItem", .Description = "Fades the specified Media item to the specified volume", .Parameters = "stationId,playerIndex,mediaId,fadeDurationMsec,volumePercentage", .Notes = "if playerIndex is 0 then looks for the media item already in any player, fadeDurationMsec is number of milliseconds"})
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      With ThisCds : .Verb = PlayersCommandTypeEnum.CloseItem.ToString() : .Description = "Close a specified Media item" : .Parameters = "stationId,playerIndex,mediaId" : .Notes = "if playerIndex is 0 then looks for the media item already in any player" : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      ' The third parameter is written as the choice of mode words, Clear, Request or Force,
      ' instead of a parameter name.
      With ThisCds : .Verb = PlayersCommandTypeEnum.PreviewMode.ToString() : .Description = "Changes the Preview Mode of a player" : .Parameters = "stationId,playerIndex,Clear/Request/Force" : .Notes = "playerIndex is required (1 to number of players) " : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      With ThisCds : .Verb = PlayersCommandTypeEnum.SetVolume.ToString() : .Description = "Sets the Volume of a player" : .Parameters = "stationId,playerIndex,volumePercentage" : .Notes = "playerIndex is required (1 to number of players) " : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      ' GetCount, GetEmptyCount and GetStatus are queries that take only stationId.
      With ThisCds : .Verb = PlayersCommandTypeEnum.GetCount.ToString() : .Description = "Returns the total number of Media Players" : .Parameters = "stationId" : .Notes = "" : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      With ThisCds : .Verb = PlayersCommandTypeEnum.GetEmptyCount.ToString() : .Description = "Returns the total number of empty Media Players" : .Parameters = "stationId" : .Notes = "" : End With : .Add(ThisCds)
      ThisCds = New CommandDetailsStructure With {.Area = AreaEnum.Players}
      With ThisCds : .Verb = PlayersCommandTypeEnum.GetStatus.ToString() : .Description = "Returns the current status of all Media Players" : .Parameters = "stationId" : .Notes = "" : End With : .Add(ThisCds)
    End With
    Return ThisCdsList
  End Function

#End Region

#Region "Classes"

  ''' <summary>
  ''' A flat snapshot of a log item's title, artists, type, length and marker times, shaped so it
  ''' can be serialized to JSON and restored with FillLogItem.
  ''' </summary>
  Public Class SimpleNowPlayingItem
    Public Property ItemTitle As String
    ''' <summary>
    ''' Starts as an empty list so the LogItem constructor can add to it directly. JSON input may
    ''' still set it to Nothing, which FillLogItem checks for.
    ''' </summary>
    Public Property Artists As List(Of String) = New List(Of String)
    ''' <summary>
    ''' With IgnoreAndPopulate, a TimeSpan equal to zero is left out when writing. A missing value
    ''' is read back as zero. For example, an item with no intro is sent without IntroStart or
    ''' IntroEnd.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property MediaStart As TimeSpan
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property MediaEnd As TimeSpan
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property IntroStart As TimeSpan
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property IntroEnd As TimeSpan
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property HookStart As TimeSpan
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property HookEnd As TimeSpan
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property Extro As TimeSpan
    ''' <summary>
    ''' A MediaId of 0 is also left out of the JSON and read back as 0. FillLogItem then does not
    ''' create a MediaItem.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property MediaId As Integer
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property ActualLength As TimeSpan
    ''' <summary>
    ''' Serialized as the enum member name rather than its number.
    ''' </summary>
    <JsonConverter(GetType(Converters.StringEnumConverter))> Public Property ItemType As MyriadItemTypes

    ''' <summary>
    ''' The deserializer needs this parameterless constructor, because declaring New(item) removes
    ''' the implicit one.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' A Nothing item produces an instance with empty artists and zero timings. Only artist names
    ''' are copied, so the artist ids are dropped.
    ''' </summary>
    Public Sub New(item As LogItem)
      If item Is Nothing Then Exit Sub
      With item
        Me.ItemType = .ItemType
        Me.ItemTitle = .ItemTitle
        For Each ThisArtist As ArtistInfo In .Artists
          Me.Artists.Add(ThisArtist.ArtistName)
        Next
        Me.MediaId = .MediaId
        Me.ActualLength = .ActualLength
        ' If MediaItem is Nothing, the ?. expression yields Nothing and the block is skipped, so
        ' these timings stay zero and are left out of the JSON.
        If .MediaItem?.MediaLength IsNot Nothing Then
          Me.MediaStart = .MediaItem.MediaLength.Start
          Me.MediaEnd = .MediaItem.MediaLength.End
        End If
        If .MediaItem?.Intro IsNot Nothing Then
          Me.IntroStart = .MediaItem.Intro.Start
          Me.IntroEnd = .MediaItem.Intro.End
        End If
        If .MediaItem?.Hook IsNot Nothing Then
          Me.HookStart = .MediaItem.Hook.Start
          Me.HookEnd = .MediaItem.Hook.End
        End If
        If .MediaItem?.Extro IsNot Nothing Then
          ' Only the extro start is kept. FillLogItem later uses it as both the start and the end.
          Me.Extro = .MediaItem.Extro.Start
        End If
      End With
    End Sub

    ''' <summary>
    ''' Writes this snapshot back into an existing LogItem. Item type, title, media id and actual
    ''' length are always overwritten. The media timings are copied only as the condition further
    ''' down allows.
    ''' </summary>
    Public Sub FillLogItem(item As LogItem)
      If item Is Nothing Then Exit Sub
      With item
        .ItemType = Me.ItemType
        .ItemTitle = Me.ItemTitle
        ' When Artists came through as Nothing, the item's existing artists are kept. Otherwise
        ' they are replaced, and each rebuilt ArtistInfo gets id 0 because ids are not carried.
        If Me.Artists IsNot Nothing Then
          .Artists.Clear()
          For Each ThisArtist As String In Me.Artists
            .Artists.Add(New ArtistInfo(0, ThisArtist))
          Next
        End If
        .MediaId = Me.MediaId
        .ActualLength = Me.ActualLength
        ' A positive MediaId with no attached MediaItem gets a new MediaItem built from that id,
        ' so the timings below have somewhere to go.
        If .MediaId > 0 AndAlso .MediaItem Is Nothing Then
          .MediaItem = New MediaItem(.MediaId)
        End If
        ' Timings are copied only when the media item has no positive length end yet, so known
        ' data is not overwritten. For example, if the item already ends at 3:00, nothing below
        ' runs. If it ends at zero, each section with a positive end in this snapshot is applied.
        If .MediaItem IsNot Nothing AndAlso .MediaItem.MediaLength.End <= TimeSpan.Zero Then
          ' Media length, intro and hook are each applied for a positive end. Zero means "not
          ' sent", since zero values are left out of the JSON.
          If Me.MediaEnd > TimeSpan.Zero Then
            .MediaItem.MediaLength.SetStartAndEnd(Me.MediaStart, Me.MediaEnd)
          End If
          If Me.IntroEnd > TimeSpan.Zero Then
            .MediaItem.Intro.SetStartAndEnd(Me.IntroStart, Me.IntroEnd)
          End If
          If Me.HookEnd > TimeSpan.Zero Then
            .MediaItem.Hook.SetStartAndEnd(Me.HookStart, Me.HookEnd)
          End If
          ' The extro is set without an end check. When Extro is zero, the result is a zero-length
          ' extro at position zero.
          .MediaItem.Extro.SetStartAndEnd(Me.Extro, Me.Extro)
        End If
      End With
    End Sub

  End Class

  ''' <summary>
  ''' The status of one recorder on one station. A MediaId of 0 and an ItemTitle of Nothing are left
  ''' out of the JSON, and Status is written as its enum name.
  ''' </summary>
  Public Class RecorderStatusResult
    Public Property StationId As Integer
    Public Property RecorderIndex As Integer
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property MediaId As Integer
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property ItemTitle As String
    <JsonConverter(GetType(Converters.StringEnumConverter))> Public Property Status As MediaRecorderAudio.StatusEnum
  End Class

  ''' <summary>
  ''' Details of an executing command. Newtonsoft serializes only public properties by default, so
  ''' the Friend MediaItem, Executioner and UTC timestamps stay internal and do not appear in JSON
  ''' output.
  ''' </summary>
  Public Class RunningCommandInfo
    Public Property CommandCaption As String
    Public Property CommandText As String
    Friend Property MediaItem As MediaItem
    Public Property Source As CommandSourceEnum
    Public Property SourceReference As Integer
    Friend Property Executioner As Executioner
    Friend Property StartDateTimeUtc As DateTime
    Friend Property EndDateTimeUtc As DateTime
  End Class

  ''' <summary>
  ''' The Qae mode of a station, with Mode written as its enum member name.
  ''' </summary>
  Public Class QaeStatusResult

    Public Property StationId As Integer = 0
    <JsonConverter(GetType(Converters.StringEnumConverter))> Public Property Mode As DbCoreShared.QaeModeEnum

    ''' <summary>
    ''' A parameterless constructor for deserialization. StationId keeps its initializer value of 0.
    ''' </summary>
    Public Sub New()
      MyBase.New
    End Sub

    ''' <summary>
    ''' Sets only the station. Mode keeps its default value until it is assigned.
    ''' </summary>
    Public Sub New(thisStationId As Integer)
      StationId = thisStationId
    End Sub

  End Class

  Partial Public Class PlayerStatusResult

    ''' <summary>
    ''' Identifies the station and the 1-based player that this status result describes.
    ''' </summary>
    Public Property StationId As Integer
    Public Property PlayerIndex As Integer
  End Class

#End Region

End Class
End Namespace
