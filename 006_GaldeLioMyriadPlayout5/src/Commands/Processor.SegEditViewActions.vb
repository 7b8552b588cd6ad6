' Carries out segue editor commands for the active station. Toggle is first turned into open or
' close, depending on whether a popup segue editor window for that station is already open. Open
' and close report Accepted even when nothing was done or an exception was swallowed. Other
' commands go to the popup's editor view if there is one, otherwise to the first segue editor
' tile.
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands

Namespace Commands
  Partial Public Class Processor
    Inherits ProcessorBase

    Private Function HandleSegEditViewCommand(cmdType As SegEditViewCommandTypeEnum, verb As String, activeStationInfo As ActiveStationInfo) As PerformResult
      ___BRDebug.EnterMethod(DebugMode.Debug)
      ' Windows are matched by the station id of their hosted editor view. w stays Nothing when no
      ' popup is open for the active station.
      Dim w As SegueEditorWindow = My.Application.Windows.Cast(Of Object)().Where(Function(x) (TypeOf x Is SegueEditorWindow AndAlso CType(x, SegueEditorWindow).SegEditView.StationId = activeStationInfo.StationInfo.StationId)).FirstOrDefault()
      Select Case cmdType
        Case SegEditViewCommandTypeEnum.TogglePopupSegueEditor
          If (w Is Nothing) Then
            cmdType = SegEditViewCommandTypeEnum.OpenPopupSegueEditor
          Else
            cmdType = SegEditViewCommandTypeEnum.ClosePopupSegueEditor
          End If
      End Select
      Select Case cmdType
        Case SegEditViewCommandTypeEnum.OpenPopupSegueEditor
          Try
            Dim logVw As LogView = My.Application.GetFirstViewTileOfType(Of LogView)()
            If (w Is Nothing AndAlso Not logVw Is Nothing) Then
              ' Opening runs the log view's segue edit command on its highlighted item. It is
              ' skipped if a popup is already open or no log view exists.
              logVw.SegEditCommand.Execute(logVw.VisibleLogViewItems.HighlitItem)
            End If
          Catch ex As Exception
          End Try
          Return (New PerformResult(PerformResult.ResultEnum.Accepted))
        Case SegEditViewCommandTypeEnum.ClosePopupSegueEditor
          Try
            If (Not w Is Nothing) Then
              w.Close()
            End If
          Catch ex As Exception
          End Try
          Return (New PerformResult(PerformResult.ResultEnum.Accepted))
      End Select
      Dim vw As SegueEditorView = My.Application.GetFirstViewTileOfType(Of SegueEditorView)()
      If (Not w Is Nothing) Then
        vw = w.SegEditView
      End If
      If (vw Is Nothing) Then
        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, no Segue Editor available")
        Return New PerformResult(PerformResult.ResultEnum.NoTarget, "no Segue Editor available")
      End If


      Dim v = vw
      Select Case cmdType
        Case SegEditViewCommandTypeEnum.NextStep
          v.SegueEditor.PrimaryActionCommand.Execute()
          Return New PerformResult(PerformResult.ResultEnum.Accepted)
        Case SegEditViewCommandTypeEnum.StartNewVoiceLink
          v.SegueEditor.StartNewVoiceLinkCommand.Execute()
          Return New PerformResult(PerformResult.ResultEnum.Accepted)
      End Select
      ' Only NextStep and StartNewVoiceLink reach a view; any other command type ends in NoTarget
      ' with the verb.
      Return (New PerformResult(PerformResult.ResultEnum.NoTarget, "invalid verb:" & verb))

    End Function

  End Class

End Namespace
