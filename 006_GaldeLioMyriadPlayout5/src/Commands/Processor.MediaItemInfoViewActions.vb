' Routes play/pause and play/stop commands for a station to a media item info view and reports the
' outcome as a PerformResult. A view hosted in an open information window for that station is
' preferred over the first view tile of that type.
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.MyriadDatabaseCore5

Namespace Commands
  Partial Public Class Processor
    Inherits ProcessorBase

    Private Function HandleMediaItemInfoViewCommand(cmdType As MediaItemInfoViewCommandTypeEnum, verb As String, stationId As Integer) _
                                                   As PerformResult
      ___BRDebug.EnterMethod(DebugMode.Debug)
      Dim vw As MediaItemInfoView = My.Application.GetFirstViewTileOfType(Of MediaItemInfoView)()
      ' Picks the first open information window whose info view belongs to the requested station.
      ' When one is found, its view overrides the tile found above.
      Dim w As MediaItemInformationWindow = My.Application.Windows.Cast(Of Object)().Where(Function(x) (TypeOf x Is MediaItemInformationWindow AndAlso CType(x, MediaItemInformationWindow).InfoViewControl.StationId = stationId)).FirstOrDefault()
      If (Not w Is Nothing) Then
        vw = w.InfoViewControl
      End If
      If (vw Is Nothing) Then
        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, no Media Item Info View available")
        Return New PerformResult(PerformResult.ResultEnum.NoTarget, "no Media Item Info View available")
      End If


      Dim v = vw
      Select Case cmdType
        Case MediaItemInfoViewCommandTypeEnum.PlayPause
          v.PlayPauseCommand.Execute()
          Return New PerformResult(PerformResult.ResultEnum.Accepted)
        Case MediaItemInfoViewCommandTypeEnum.PlayStop
          v.PlayStopCommand.Execute()
          Return New PerformResult(PerformResult.ResultEnum.Accepted)
      End Select
      ' Any other command type falls through to NoTarget, quoting the verb text.
      Return (New PerformResult(PerformResult.ResultEnum.NoTarget, "invalid verb:" & verb))

    End Function

  End Class

End Namespace
