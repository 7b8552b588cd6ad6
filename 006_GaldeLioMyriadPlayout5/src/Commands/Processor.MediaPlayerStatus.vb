Imports GaldeLio.Common5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.SmoothStream5
Imports GaldeLio.SmoothStream5.AudioRecorderBase
Imports Newtonsoft.Json
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared

Namespace Commands
  Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Provides serializable status information for MediaPlayer
    ''' </summary>
    Partial Public Class PlayerStatusResult

      ''' <summary>
      ''' Gets or sets the Media ID of the playing item. 
      ''' </summary>
      <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> _
      Public Property MediaId As Integer

      ''' <summary>
      ''' Gets or sets the Title of the playing item. Omitted if no item is playing.
      ''' </summary>
      <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> _
      Public Property ItemTitle As String

      ''' <summary>
      ''' Gets or sets the Media Play Status.
      ''' </summary>
      <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
      Public Property Status As MyriadMediaEngineCore5.MediaPlayerState.StatusEnum

    End Class

  End Class

End Namespace
