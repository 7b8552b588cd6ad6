' Quick play and quick cue of media items, plus optional startup of an X-keys hardware connection.
' Group items go to the command processor, and all other items go to the shared playout core,
' using the application's media engine and database. Both quick functions return an integer: the
' chosen player's Reference, 0 when nothing started, or -1 for group cases. The X-keys function
' reads connection settings, registers the device with the hardware manager, then awaits its
' startup.
Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands

Partial Public Class Application
    Inherits System.Windows.Application

#Region "Functions"

    Public Async Function QuickPlayMediaItemAsync(ByVal sender As Object, ByVal params As QuickPlayParams) As Task(Of Integer)

        Dim Mode As DebugMode = DebugMode.Normal
        EnterMethod2(Mode, "")

        ' With no item there is nothing to play; in an Integer function, Nothing converts to 0,
        ' the same code as the other early exits.
        If params.Item Is Nothing Then

            ExitMethod2(DebugMode.Normal, "no params.item")
            Return Nothing

        End If

        Dim ContentType As MediaItem.ContentTypesEnum = params.Item.ContentType

        If ContentType = MediaItem.ContentTypesEnum.Group Then

            ' A group can only run through the command processor, so without one the function
            ' returns 0 and shows no message, even when SilentMode is False.
            If _CommandProcessor Is Nothing Then

                ExitMethod2(DebugMode.Normal, "no command processor")
                Return 0

            End If

            ' The item's own MediaId is passed with the item, and the source is marked as the
            ' media item manager's selected list.
            Dim Result = Await _CommandProcessor.PerformMediaItemCommandAsync(params.Item, ProcessorBase.CommandSourceEnum.MediaItemManagerSelectedList, params.Item.MediaId)

            ' Only results other than Successful and SuccessfulNoPlayer show a message box, which
            ' includes the result text.
            If params.SilentMode = False Then

                Select Case Result.Result

                    Case GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.Successful _
                        , GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.SuccessfulNoPlayer

                    Case Else

                        MessageBox.Show("The Command did not run correctly and the response from Command Processor was:" _
                                        & vbLf & vbLf & Result.ToString(), GetApplicationTitle(), _
                                        MessageBoxButton.OK, MessageBoxImage.Information)

                End Select

            End If

            ' SuccessfulNoPlayer maps to -1, and every other result maps to 0, including
            ' Successful and failures, so the return value alone does not separate success from
            ' failure.
            ExitMethod2(DebugMode.Normal, "Command result:" & Result.ToString())
            'We don't want to do anything else since processing the Item will handle updating the table information
            Return If(Result.Result = GaldeLio.MyriadPlayoutCore5.Commands.PerformResult.ResultEnum.SuccessfulNoPlayer, -1, 0)

        Else

            Dim Player As MediaPlayerBase
            ' A Nothing player means nothing started and gives 0; otherwise the player's Reference
            ' becomes the result.
            Player = PlayoutCoreShared.QuickPlayMediaItem(params.Item, params.PlayMode, params.PlayMediaSource, _
                                                          params.PlayerOrder, _MediaEngine, MyriadDatabase, False)

            If Player Is Nothing Then

                ExitMethod2(DebugMode.Normal, "no player")
                Return 0

            End If

            ExitMethod2(DebugMode.Normal, "Player:" & CStr(Player.Reference))
            Return Player.Reference

        End If
    End Function 'QuickPlayMediaItemAsync

    Public Async Function QuickCueMediaItemAsync(ByVal sender As Object, _
                                            ByVal params As QuickPlayParams) As Task(Of Integer)

        If params.Item Is Nothing Then

            Return 0

        End If

        Dim ContentType As MediaItem.ContentTypesEnum = params.Item.ContentType

        If ContentType = MediaItem.ContentTypesEnum.Group Then

            ' Awaiting the completed task finishes at once, so groups return -1 without any cue
            ' work.
            Await Task.CompletedTask
            'we are adding the command processor but they cue feature is not going in yet.
            Return -1

        Else

            ' Mirrors the play branch, but asks the shared core to cue; a missing player again
            ' yields 0.
            Dim Player As MediaPlayerBase = PlayoutCoreShared.QuickCueMediaItem(params.Item, params.PlayMode, params.PlayMediaSource, _
                                                                                params.PlayerOrder, _MediaEngine, MyriadDatabase, False)

            If Player Is Nothing Then

                Return 0

            End If

            Return Player.Reference

        End If
    End Function 'QuickCueMediaItemAsync

    Private Async Function LoadXKeysHandlerAsync() As Task(Of Boolean)

        Dim Mode As DebugMode = DebugMode.Normal
        EnterMethod2(Mode, "")
        Dim c = PlayoutSettings.Connections

        If c.XKeysSupportEnabled Then

            ' The handler is registered with HardwareManager before startup is awaited, so it
            ' stays registered even if IsRunning is False afterwards.
            _XKeysHandler = New XkeysConnection(c.XKeysButtonSafetyMode)
            HardwareManager.AddOtherDevice(_XKeysHandler)
            Dim conn = _XKeysHandler
            Await conn.StartupASync()
            ExitMethod2(DebugMode.Normal, "")
            Return conn.IsRunning

        Else

            ' With support disabled, no handler is created and the result is False.
            c = Nothing
            ExitMethod2(DebugMode.Normal, "")
            Return False

        End If
    End Function 'LoadXKeysHandlerAsync

#End Region 'Functions

End Class 'Application
