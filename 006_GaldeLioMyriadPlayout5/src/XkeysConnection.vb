' Turns a 10-column by 8-row USB HID keypad, reached through PIEHid32Net, into playout control
' buttons with two-layer LED feedback. The constructor builds an 80-button grid and SetupButtons
' binds each key to an action object and to status display lines, often sharing one action with
' the key to its right so the pair acts as one wide key. StartupASync opens the first matching
' device and registers this class as its data and error callback. HandlePIEHidData then decodes
' key reports on the library's thread and fires press actions, immediately or after a cancellable
' hold delay. SetStatusDisplayLine writes LED states back whenever the base class reports a status
' change.
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports GaldeLio.MyriadPlayoutCore5.PlayoutSettingsCore
Imports PIEHid32Net
Imports System.Threading

''' <summary>
''' Uses OtherDeviceBase for status-line bookkeeping and TriggerItemEvent, and implements the two
''' PIEHid32Net callback interfaces so the opened PIEDevice can report data and errors straight to
''' this instance.
''' </summary>
Public Class XkeysConnection
    Inherits OtherDeviceBase
    Implements PIEDataHandler, PIEErrorHandler

    ''' <summary>
    ''' Holds what a key does and the latches that stop repeat firing. One instance can be shared by
    ''' several grid positions, so these flags belong to the logical key, not to one physical
    ''' position.
    ''' </summary>
    Private Class XKeyButtonActions

        ''' <summary>
        ''' When True the press action fires only after the key has been held for
        ''' XKEYS_SAFETY_DELAY. SetupButtons sets it only for the riskier keys in Standard safety
        ''' mode.
        ''' </summary>
        Public UseDelayedAction As Boolean
        Public PressActionAssignment As LineAssignmentBase
        ''' <summary>
        ''' Set on press and cleared on release so a held key fires its press action once, however
        ''' many reports arrive while it is down.
        ''' </summary>
        Public PressActionIsActive As Boolean
        ''' <summary>
        ''' Present only while a delayed press is pending. Cancelling it on release stops the action
        ''' from firing.
        ''' </summary>
        Public DelayTriggerCts As CancellationTokenSource
        Public ReleaseActionAssignment As LineAssignmentBase
        ''' <summary>
        ''' Starts True so the release action cannot fire until a press has first cleared this flag.
        ''' </summary>
        Public ReleaseActionIsActive As Boolean = True

        ''' <summary>
        ''' Cancels any pending delayed press and always clears the reference in Finally, so the
        ''' next press starts with a fresh token. Any exception from Cancel is swallowed, so calling
        ''' this twice or with no pending delay does no harm.
        ''' </summary>
        Public Sub CancelDelayTrigger()
            Try
                If DelayTriggerCts IsNot Nothing Then
                    If DelayTriggerCts.IsCancellationRequested = False Then
                        DelayTriggerCts.Cancel()
                    End If
                End If

            Catch ex As Exception

            Finally
                DelayTriggerCts = Nothing
            End Try
        End Sub

        Public Sub New(pressAction As LineAssignmentBase)
            PressActionAssignment = pressAction

        End Sub

        ''' <summary>
        ''' Overload used by the safety-controlled keys. The one-argument form leaves
        ''' UseDelayedAction False, so the action fires on press.
        ''' </summary>
        Public Sub New(ByVal pressAction As LineAssignmentBase, ByVal useDelayedAction As Boolean)
            PressActionAssignment = pressAction
            Me.UseDelayedAction = useDelayedAction
        End Sub

    End Class

    ''' <summary>
    ''' One physical key at a fixed grid position. The position stays fixed after construction
    ''' because the LED offset and the report bit are both worked out from it.
    ''' </summary>
    Private Class XKeyButton
        Inherits OtherDeviceLineBase

        ''' <summary>
        ''' The last pressed state seen in a device report. HandlePIEHidData compares against it so
        ''' that only changes fire actions.
        ''' </summary>
        Public IsPressed As Boolean
        ''' <summary>
        ''' Two entries, one per display reference (0 and 1), both starting at the enum's default
        ''' value. SetStatusDisplayLine indexes this with DisplayReference after range-checking it
        ''' to 0..1.
        ''' </summary>
        Friend ReadOnly LedStates As New List(Of HardwareLineStateEnum)(New HardwareLineStateEnum(1) {})
        ''' <summary>
        ''' Other grid positions, as (column, row), whose LEDs copy this key's LED. Used for keys
        ''' that share an action, so the whole wide key lights together.
        ''' </summary>
        Public RelatedDisplayButtons As New List(Of Tuple(Of Integer, Integer))

        ''' <summary>
        ''' Nothing until SetupButtons assigns it. Keys left without actions are ignored in
        ''' HandlePIEHidData.
        ''' </summary>
        Public Actions As XKeyButtonActions
        Private Sub New()
            'must be parameterised
        End Sub

        Private _ColumnIndex As Integer
        Public ReadOnly Property ColumnIndex As Integer
            Get
                Return Me._ColumnIndex
            End Get
        End Property

        Private _RowIndex As Integer
        Public ReadOnly Property RowIndex As Integer
            Get
                Return Me._RowIndex
            End Get
        End Property

        ''' <summary>
        ''' Chains to the private constructor so a key can only be built with its position.
        ''' </summary>
        Public Sub New(ByVal columnIndex As Integer, ByVal rowIndex As Integer)
            Me.New()
            Me._ColumnIndex = columnIndex
            Me._RowIndex = rowIndex
        End Sub

        Public Overrides Function ToString() As String
            ' Formats as "column,row", for example "3,5".
            Return String.Format("{0},{1}", Me.ColumnIndex, Me.RowIndex)
        End Function

        ''' <summary>
        ''' Returns the LED state stored for display reference 0 or 1. Any other reference is
        ''' reported as Unconfigured instead of throwing.
        ''' </summary>
        Public Overrides Function GetState(displayReference As Integer) As HardwareLineStateEnum
            If IsInRange(displayReference, 0, 1) Then
                Return Me.LedStates(displayReference)
            Else
                Return HardwareLineStateEnum.Unconfigured
            End If
        End Function
    End Class

    ''' <summary>
    ''' One grid column. The constructor fills it with 8 keys, rows 0 to 7, so RowButtons(row) can
    ''' be indexed directly by the row number taken from a device report.
    ''' </summary>
    Private Class ButtonsColumn
        Public RowButtons As New List(Of XKeyButton)
        Public ColumnIndex As Integer

        Private Sub New()

        End Sub

        Public Sub New(ByVal columnIndex As Integer)
            Me.ColumnIndex = columnIndex

            For rowIndex As Integer = 0 To 7
                Me.RowButtons.Add(New XKeyButton(columnIndex, rowIndex))
            Next
        End Sub

    End Class

#Region "Declarations"

    ''' <summary>
    ''' Metrics sink used by StartupASync to record how each connection attempt ended.
    ''' </summary>
    Private _MetricsWatcher As New ObjectWatcher(Me)

    ''' <summary>
    ''' Minimum hold time, 750 ms, before a delayed-action key fires. Releasing sooner cancels the
    ''' action.
    ''' </summary>
    Private XKEYS_SAFETY_DELAY As TimeSpan = TimeSpan.FromMilliseconds(750)

    ''' <summary>
    ''' Copied onto the device only inside StartupASync, so changing it after connecting has no
    ''' effect on an open device.
    ''' </summary>
    Public Property SuppressDuplicateReports As Boolean = False

    Private _IsRunning As Boolean
    Public Property IsRunning As Boolean
        Get
            Return _IsRunning
        End Get
        Private Set(value As Boolean)
            ' Raises PropertyChanged only on a real change, so repeated Shutdown calls do not
            ' raise repeat notifications.
            If Not (Me._IsRunning.Equals(value)) Then
                Me._IsRunning = value
                Me.NotifyPropertyChanged("IsRunning")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fixed at construction. Read by SetupButtons to decide whether the risky keys exist at all
    ''' and whether they need the hold delay.
    ''' </summary>
    Private _DangerButtonsSafetyMode As PlayoutSettingsCore.ButtonsSafetyModeEnum

    ''' <summary>
    ''' Ten ButtonsColumn objects indexed 0 to 9, giving _Buttons(column).RowButtons(row) for all 80
    ''' keys.
    ''' </summary>
    Private _Buttons As New List(Of ButtonsColumn)

    ''' <summary>
    ''' True only while Shutdown runs, so that StartupASync refuses to start during a shutdown.
    ''' </summary>
    Private _ShuttingDown As Boolean

    ''' <summary>
    ''' The grid has to exist before SetupButtons, because every binding indexes into _Buttons. LEDs
    ''' are not cleared here because no device is open yet.
    ''' </summary>
    Public Sub New(ByVal dangerMode As PlayoutSettingsCore.ButtonsSafetyModeEnum)
        For columnIndex As Integer = 0 To 9
            Me._Buttons.Add(New ButtonsColumn(columnIndex))
        Next
        Me._DangerButtonsSafetyMode = dangerMode
        Me.SetupButtons(False)
    End Sub

    ''' <summary>
    ''' Rebuilds all key bindings and status lines from scratch. StatusDisplayLines is cleared first
    ''' so that the base class drives only the lines added below.
    ''' </summary>
    Friend Sub SetupButtons(clearLeds As Boolean)
        Me.StatusDisplayLines.Clear()
        If clearLeds Then
            ' Started without awaiting, so the sweep runs while the bindings below are being
            ' rebuilt.
            Me.SweepClearLEDsAsync()
        End If

        '============================================================================================================
        'Rec / Play Buttons
        '============================================================================================================
        For playerId As Integer = 1 To 4
            ' Player n gets the column pair 2(n-1) and 2(n-1)+1. For example, player 3 uses
            ' columns 4 and 5.
            Dim columnIndex As Integer = (playerId - 1) * 2

            Dim xButton As XKeyButton

            'Setup Play button 
            Dim rowIndex As Integer = 0
            xButton = Me._Buttons(columnIndex).RowButtons(rowIndex)
            With xButton
                ' The right-hand twin of the Play key is added to its LED copies so both halves
                ' light together.
                .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(columnIndex + 1, rowIndex))
                .Actions = New XKeyButtonActions(New PlayerControl(PlayerControl.ActionEnum.Play, playerId))
                ' The right-hand twin gets the same actions object, so pressing either half runs
                ' the same action and shares the same active flags.
                Me._Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
            End With
            Dim lineStatusCurrentPlay As New PlayerStatus(PlayerStatus.DisplayEnum.Play, playerId)
            Dim lineStatusCuePlay As New PlayerStatus(PlayerStatus.DisplayEnum.Cue, playerId)
            ' Display reference 0 shows the Cue state and reference 1 the Play state on the same
            ' key, so the key can show both through its two LED layers.
            Me.AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, lineStatusCuePlay, xButton, 0))        'Cue Play light
            Me.AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, lineStatusCurrentPlay, xButton, 1))    'Current Play light

            'Setup Rec button
            If Me._DangerButtonsSafetyMode <> ButtonsSafetyModeEnum.AllSafetyOff Then
                rowIndex = 1
                xButton = Me._Buttons(columnIndex).RowButtons(rowIndex)
                With xButton
                    .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(columnIndex + 1, rowIndex))
                    ' This block runs only when safety mode is not AllSafetyOff, so in that mode
                    ' the key stays unbound. In Standard mode the eject action also needs a hold
                    ' of XKEYS_SAFETY_DELAY. In any other mode it fires on press.
                    .Actions = New XKeyButtonActions(New PlayerControl(PlayerControl.ActionEnum.Eject, playerId), (Me._DangerButtonsSafetyMode = ButtonsSafetyModeEnum.Standard))
                    Me._Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
                End With
                Dim lineStatusCurrentRec As New PlayerStatus(PlayerStatus.DisplayEnum.Rec, playerId)
                Me.AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, lineStatusCurrentRec, xButton, 1))
            End If
        Next

        '============================================================================================================
        'Rec Buttons
        '============================================================================================================
        Dim recButton As XKeyButton = Me._Buttons(8).RowButtons(0)
        ' Recorder keys sit in column 8 with their twins in column 9. Here the twin (9,0) is given
        ' directly, not as ColumnIndex + 1.
        With recButton
            .Actions = New XKeyButtonActions(New RecorderControl(RecorderControl.ActionEnum.Play))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(9, 0))
            Dim lineStatusCurrentStop As New RecorderStatus() With {.Display = RecorderStatus.DisplayEnum.Stop}
            Me.AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, lineStatusCurrentStop, recButton, 0))
            Me._Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
        End With

        'Rec Record Button
        If Me._DangerButtonsSafetyMode <> ButtonsSafetyModeEnum.AllSafetyOff Then
            ' Bound under the same safety-mode rules as the player Eject key.
            recButton = Me._Buttons(8).RowButtons(1)
            With recButton
                .Actions = New XKeyButtonActions(New RecorderControl(RecorderControl.ActionEnum.Rec), (Me._DangerButtonsSafetyMode = ButtonsSafetyModeEnum.Standard))
                .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(9, 1))
                Dim lineStatusCurrentRec As New RecorderStatus() With {.Display = RecorderStatus.DisplayEnum.Rec}
                Me.AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, lineStatusCurrentRec, recButton, 1))               'Currently Recording Button (main Stop is representing the Main stop or record state)
                Me._Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
            End With
        End If

        'Clicktrack Start
        Dim button As XKeyButton = Me._Buttons(0).RowButtons(3)
        ' Column 0 rows 3 and 4 share their actions with column 1 but have no status line or
        ' related LEDs, so they never light.
        With button
            .Actions = New XKeyButtonActions(New LogControl(LogControl.ActionEnum.Start))
            Me._Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
        End With

        'Clicktrack Stop
        button = Me._Buttons(0).RowButtons(4)
        With button
            .Actions = New XKeyButtonActions(New LogControl(LogControl.ActionEnum.Stop))
            Me._Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
        End With

        '============================================================================================================
        'Seg Editor Buttons
        '============================================================================================================
        'Edit Toggle Button
        Dim SegeditButton As XKeyButton = Me._Buttons(0).RowButtons(5)
        ' The toggle key's LED follows the seg editor's Active state on display reference 0.
        With SegeditButton
            .Actions = New XKeyButtonActions(New SegEditorControl(SegEditorControl.ActionEnum.Toggle))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(1, 5))
            Me.AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, New SegEditorStatus(SegEditorStatus.DisplayEnum.Active), SegeditButton, 0))
            Me._Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
        End With

        'Edit Preview or Clear Button
        SegeditButton = Me._Buttons(0).RowButtons(6)
        With SegeditButton
            .Actions = New XKeyButtonActions(New SegEditorControl(SegEditorControl.ActionEnum.Clear))
            Me.AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, New SegEditorStatus(SegEditorStatus.DisplayEnum.Active), SegeditButton, 1))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(1, 6))

            ' The Clear key spans a 2x2 block, (0,6), (1,6), (0,7) and (1,7), so three related
            ' LEDs and three shared action slots are set up.
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(0, 7))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(1, 7))

            Me._Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
            Me._Buttons(.ColumnIndex).RowButtons(.RowIndex + 1).Actions = .Actions
            Me._Buttons(.ColumnIndex + 1).RowButtons(.RowIndex + 1).Actions = .Actions
        End With

        '============================================================================================================
        'Favourites Buttons
        '============================================================================================================
        Dim cfvgHotSpots As Integer = 0
        ' Binds 20 keys in columns 3 to 6 and rows 3 to 7, numbered down each column first. For
        ' example, X=1,Y=1 gives (3,3) as favourite 1, X=1,Y=5 gives (3,7) as favourite 5, and
        ' X=2,Y=1 gives (4,3) as favourite 6.
        For X As Integer = 1 To 4
            For Y As Integer = 1 To 5
                cfvgHotSpots += 1
                Dim fvBtn As XKeyButton = Me._Buttons(3 + X - 1).RowButtons(3 + Y - 1)
                ' Each favourite key gets its own actions object, so these keys are not paired
                ' with a neighbour.
                fvBtn.Actions = New XKeyButtonActions(New FavouriteControl() With {.FavouriteIndex = cfvgHotSpots})
                Me.AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, New FavouriteStatus(FavouriteStatus.DisplayEnum.Assignment, cfvgHotSpots), fvBtn, 0))
                ' When the setting is on, reference 1 also shows the favourite's Empty state, so
                ' unassigned favourites still light.
                If My.Application.PlayoutSettings.Connections.XKeysShowEmptyFavourites Then
                    'Load up a status to show the blank favourite white 
                    AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, New FavouriteStatus(FavouriteStatus.DisplayEnum.Empty, cfvgHotSpots), fvBtn, 1))
                End If
            Next
        Next

        '============================================================================================================
        'Dashboard 
        '============================================================================================================
        'Rec button
        Dim dashBtn As XKeyButton = Me._Buttons(8).RowButtons(3)
        ' The two dashboard keys at (8,3) and (9,3) are bound separately, to dashboard indices 1
        ' and 2, and each shows the same Learn status on its own LED.
        dashBtn.Actions = New XKeyButtonActions(New DashboardControl(DashboardControl.ActionEnum.Rec, 1))
        Me.AddStatusDisplayLine(New StatusDisplayLine(Me, New QaeStatus(QaeStatus.DisplayEnum.Learn, -1), dashBtn, 0))

        dashBtn = Me._Buttons(9).RowButtons(3)
        dashBtn.Actions = New XKeyButtonActions(New DashboardControl(DashboardControl.ActionEnum.Rec, 2))
        'Learn light needs to go on column 9 
        Me.AddStatusDisplayLine(New StatusDisplayLine(Me, New QaeStatus(QaeStatus.DisplayEnum.Learn, -1), dashBtn, 0))

        '============================================================================================================
        'QAE 
        '============================================================================================================
        'Stop button
        If Me._DangerButtonsSafetyMode <> ButtonsSafetyModeEnum.AllSafetyOff Then
            ' Bound under the same safety-mode rules as the other risky keys, with its twin at
            ' (9,4).
            Dim qae_StopBtn As XKeyButton = Me._Buttons(8).RowButtons(4)
            With qae_StopBtn
                .Actions = New XKeyButtonActions(New QaeControl(QaeControl.ActionEnum.Stop), (Me._DangerButtonsSafetyMode = ButtonsSafetyModeEnum.Standard))
                .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(9, 4))
                Me.AddStatusDisplayLine(New StatusDisplayLine(Me, New QaeStatus(QaeStatus.DisplayEnum.Learn, -1), qae_StopBtn, 0))
                Me._Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
            End With
        End If

        'Back button
        Dim qae_BackBtn As XKeyButton = Me._Buttons(8).RowButtons(5)
        With qae_BackBtn
            .Actions = New XKeyButtonActions(New QaeControl(QaeControl.ActionEnum.Delete))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(9, 5))
            Me.AddStatusDisplayLine(New StatusDisplayLine(Me, New QaeStatus(QaeStatus.DisplayEnum.Plus10, -1), qae_BackBtn, 0))
            Me._Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
        End With

        'Next (Skip) button - This button will act on CIP first
        Dim qae_NextBtn As XKeyButton = Me._Buttons(8).RowButtons(6)
        ' The Next key spans the 2x2 block at columns 8 to 9 and rows 6 to 7. It shares one action
        ' and shows Cue on reference 0 and CipOverride on reference 1.
        With qae_NextBtn
            .Actions = New XKeyButtonActions(New QaeControl(QaeControl.ActionEnum.Next))
            Me._Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
            Me._Buttons(.ColumnIndex).RowButtons(.RowIndex + 1).Actions = .Actions
            Me._Buttons(.ColumnIndex + 1).RowButtons(.RowIndex + 1).Actions = .Actions
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(.ColumnIndex + 1, .RowIndex))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(.ColumnIndex, .RowIndex + 1))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(.ColumnIndex + 1, .RowIndex + 1))
            Me.AddStatusDisplayLine(New StatusDisplayLine(Me, New QaeStatus(QaeStatus.DisplayEnum.Cue, -1), qae_NextBtn, 0))
            Me.AddStatusDisplayLine(New StatusDisplayLine(Me, New QaeStatus(QaeStatus.DisplayEnum.CipOverride, -1), qae_NextBtn, 1))
        End With
    End Sub


#End Region

#Region "Properties and Variables"

    ''' <summary>
    ''' Set only when StartupASync finds a matching device. Every LED method and the data handler do
    ''' nothing or return early while this is Nothing.
    ''' </summary>
    Private _PieDevice As PIEDevice

    Friend ReadOnly Property PieDevice As PIEDevice
        Get
            Return _PieDevice
        End Get
    End Property

    '''<summary>
    ''' Note: this event occurs on a different thread than the one that instanted this class.
    '''</summary>
    '''<param name="data">The data from the Pie Device</param>
    '''<param name="sourceDevice">The device that generated the data</param>
    '''<param name="error">Reserved for future use</param>
    Public Sub HandlePIEHidData(data() As Byte, sourceDevice As PIEDevice, ByVal [error] As Integer) Implements PIEDataHandler.HandlePIEHidData
        '================================================================
        'We recieved a message from the USB device. 
        '================================================================
        If _PieDevice IsNot Nothing AndAlso sourceDevice.Pid = _PieDevice.Pid Then
            'Check the length of the return string from the Pie Device. 
            If data.Length >= 13 Then
                ' Reports shorter than 13 bytes are skipped, because column 9 is read from
                ' data(12). Byte col+3 carries one bit per row for that column.
                For col As Integer = 0 To 9
                    Dim xKeyRowBits As Byte = data(col + 3)
                    'Loop through each row of the xkey
                    For row As Integer = 0 To 7
                        ' Tests bit `row` of the column byte. For example, a byte of 10 (binary
                        ' 1010) means rows 1 and 3 are down.
                        Dim IsPressed As Boolean = (CULng(xKeyRowBits) And CULng(2 ^ row)) <> 0
                        Dim clickedButton As XKeyButton = Me._Buttons(col).RowButtons(row)
                        ' Acts only on a change from the stored state, so repeated reports of a
                        ' key that is still held or still up trigger nothing.
                        If IsPressed <> clickedButton.IsPressed Then
                            'status has changed
                            Dim debugMessage = String.Format("XKey Change: col:{0},row:{1},pressed:{2}", col, row, IsPressed)
                            ' The key's name is taken now: the delayed action runs after the loop
                            ' has moved on.
                            Dim source As String = String.Format("XKeys({0},{1})", col, row)
                            ___BRDebug.Append(debugMessage)
                            ' Stored before any action runs, so the next report compares against
                            ' the new state even if an action below throws.
                            clickedButton.IsPressed = IsPressed
                            'These Buttons all handle multiple colours and potetially related lights 
                            If clickedButton.Actions IsNot Nothing Then
                                Dim buttonActions = clickedButton.Actions

                                If IsPressed = True Then
                                    ' Because paired keys share one actions object, pressing the
                                    ' second half while the first is still down does not fire the
                                    ' action again.
                                    If buttonActions.PressActionAssignment IsNot Nothing AndAlso buttonActions.PressActionIsActive = False Then
                                        buttonActions.PressActionIsActive = True

                                        If buttonActions.UseDelayedAction Then
                                            'we dont want an instant feedback, so lets not let the unit just go nuts. It is better to play safe and be slow.
                                            buttonActions.CancelDelayTrigger()
                                            ' A new source per press. The previous one is
                                            ' cancelled first, so only the latest press can fire.
                                            buttonActions.DelayTriggerCts = New CancellationTokenSource
                                            Dim cancelToken As CancellationToken = buttonActions.DelayTriggerCts.Token
                                            ' The token is passed to Task.Run as well, so a
                                            ' release before the task starts keeps it from
                                            ' running. A release during the delay ends Task.Delay
                                            ' with TaskCanceledException, which the empty catch
                                            ' absorbs.
                                            Task.Run(Async Function()
                                                         Try
                                                             Await Task.Delay(XKEYS_SAFETY_DELAY, cancelToken)

                                                             'if we make it here, it means the button was pressed and held for >= XKEYS_SAFETY_DELAY seconds.
                                                             If cancelToken.IsCancellationRequested = False Then
                                                                 Dim delayedMessage = $"Delayed PressActionAssignment '{buttonActions.PressActionAssignment.ToString}'"
                                                                 ___BRDebug.Append(delayedMessage)
                                                                 Try
                                                                     ' This runs on a thread-pool task, not the HID
                                                                     ' thread. IsPressed and source are the values from
                                                                     ' the press that started the delay.
                                                                     TriggerItemEvent(buttonActions.PressActionAssignment, IsPressed, source)
                                                                 Catch ex As Exception
                                                                     ___BRDebug.ReportError("delay triggering the PressActionAssignment event", ex)
                                                                 End Try
                                                             End If

                                                         Catch ex As TaskCanceledException
                                                         Catch ex As Exception
                                                         End Try
                                                     End Function, cancelToken)

                                        Else
                                            ' Without a delay the action runs on the HID callback
                                            ' thread, inside the report loop. Later keys in the
                                            ' same report wait for it to finish.
                                            debugMessage = $"PressActionAssignment '{buttonActions.PressActionAssignment.ToString}'"
                                            ___BRDebug.Append(debugMessage)
                                            Try
                                                TriggerItemEvent(buttonActions.PressActionAssignment, IsPressed, source)
                                            Catch ex As Exception
                                                ___BRDebug.ReportError("triggering the PressActionAssignment event", ex)
                                            End Try
                                        End If

                                    End If

                                    ' Cleared on every press, even one that fired nothing, so the
                                    ' next release is allowed to run its release action.
                                    buttonActions.ReleaseActionIsActive = False
                                Else
                                    ' Cancelling here is what makes the hold delay work. A release
                                    ' before 750 ms means the delayed press never fires.
                                    buttonActions.CancelDelayTrigger()
                                    buttonActions.PressActionIsActive = False
                                    ' The release action fires once per press and release cycle,
                                    ' guarded by ReleaseActionIsActive.
                                    If buttonActions.ReleaseActionAssignment IsNot Nothing AndAlso buttonActions.ReleaseActionIsActive = False Then
                                        buttonActions.ReleaseActionIsActive = True
                                        debugMessage = $"ReleaseActionAssignment '{buttonActions.PressActionAssignment.ToString}'"
                                        ___BRDebug.Append(debugMessage)
                                        Try
                                            TriggerItemEvent(buttonActions.ReleaseActionAssignment, IsPressed, source)
                                        Catch ex As Exception
                                            ___BRDebug.ReportError("triggering the ReleaseActionAssignment event", ex)
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            End If
            Dim rest As Byte = data(2)
        End If
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Formats a byte as two uppercase hex digits. For example, 10 gives "0A".
    ''' </summary>
    Public Shared Function BinToHex(ByVal value As Byte) As String
        ' returns a hexadecimal string from a binary value
        Dim HexNumber As System.Text.StringBuilder = New System.Text.StringBuilder("")
        HexNumber.Append(value.ToString("X2"))
        Return HexNumber.ToString()
    End Function

#End Region

#Region "Disconnect Code"

    Public Sub HandlePIEHidError(ByVal sourceDevices As PIEDevice, ByVal [error] As Integer) Implements PIEErrorHandler.HandlePIEHidError
        ' Handle our error callback

    End Sub

#End Region

    ''' <summary>
    ''' Turns the LED rows off before closing the interface. Any exception from either step is
    ''' swallowed, so IsRunning always ends False.
    ''' </summary>
    Public Sub Shutdown()
        ___BRDebug.EnterMethod2(DebugMode.Normal)
        'Shutdown everything, This should unload the driver. This can either be for logging off or switching to a diff driver
        Me._ShuttingDown = True
        If Me._PieDevice IsNot Nothing Then
            Try
                Me.SetRowsLeds(0)
                Me._PieDevice.CloseInterface()
            Catch ex As Exception

            End Try
        End If
        Me.IsRunning = False
        Me._ShuttingDown = False
        ___BRDebug.ExitMethod2(DebugMode.Normal)
    End Sub

#Region "LED Things"

    ''' <summary>
    ''' Writes a buffer of the device's write length with the marker 187 in byte 1 and the same
    ''' intensity in bytes 2 and 3. It does nothing when there is no device or the write length is
    ''' 0.
    ''' </summary>
    Private Sub SetLedIntensity(ByVal intensity As Byte)
        If Me._PieDevice IsNot Nothing AndAlso Me._PieDevice.WriteLength <> 0 Then
            Dim ledIntensityData(Me._PieDevice.WriteLength - 1) As Byte

            ledIntensityData(0) = 0
            ledIntensityData(1) = 187
            ledIntensityData(2) = intensity
            ledIntensityData(3) = intensity
            Dim r As Integer = 404
            ' WriteData is repeated for as long as it returns 404, so this call blocks until the
            ' device accepts the write or returns another code.
            While r = 404
                r = Me._PieDevice.WriteData(ledIntensityData)
            End While
        End If
    End Sub

    ''' <summary>
    ''' Same write pattern as SetLedIntensity, with the marker 180, the frequency in byte 2 and 0 in
    ''' byte 3.
    ''' </summary>
    Private Sub SetLedFlashFrequency(ByVal frequency As Byte)
        If Me._PieDevice IsNot Nothing AndAlso Me._PieDevice.WriteLength <> 0 Then
            Dim ledFlashFrequencyData(Me._PieDevice.WriteLength - 1) As Byte

            ledFlashFrequencyData(0) = 0
            ledFlashFrequencyData(1) = 180
            ledFlashFrequencyData(2) = frequency
            ledFlashFrequencyData(3) = 0
            Dim r As Integer = 404
            While r = 404
                r = Me._PieDevice.WriteData(ledFlashFrequencyData)
            End While
        End If
    End Sub

    ''' <summary>
    ''' Sends the same row mask twice, once with 0 and once with 1 in byte 2. Each bit of the mask
    ''' is a row. StartupASync's sweep and Shutdown both use this.
    ''' </summary>
    Private Sub SetRowsLeds(rowMask As Byte)
        If Me._PieDevice IsNot Nothing AndAlso Me._PieDevice.WriteLength <> 0 Then
            Dim ledRowLedData(Me._PieDevice.WriteLength - 1) As Byte
            ledRowLedData(0) = 0
            ledRowLedData(1) = 182
            For columnIndex As Integer = 0 To 1
                ledRowLedData(2) = columnIndex
                ledRowLedData(3) = rowMask
                Dim r As Integer = 404
                While r = 404
                    r = Me._PieDevice.WriteData(ledRowLedData)
                End While
            Next
        End If
    End Sub

#End Region

#Region "LineStateManagement"

    ''' <summary>
    ''' Called by the base class when a status line changes. It exits without writing when there is
    ''' no device, no write length, no device line, an out-of-range display reference, or a line
    ''' that is not an XKeyButton.
    ''' </summary>
    Protected Overrides Sub SetStatusDisplayLine(ByVal line As OtherDeviceBase.StatusDisplayLine, ByVal newState As HardwareLineStateEnum, ByVal pulseDuration As TimeSpan, ByVal reason As String)
        ___BRDebug.EnterMethod2(DebugMode.Maximum)

        If _PieDevice Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Maximum, "no pieDevice")
            Exit Sub
        ElseIf Me._PieDevice.WriteLength = 0 Then
            ___BRDebug.ExitMethod2(DebugMode.Maximum, "no pieDevice.WriteLength")
            Exit Sub
        ElseIf line?.DeviceLine Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Maximum, "no line/deviceLine")
            Exit Sub
        End If

        Dim debugMessage = $"line '{line.ToString}'"
        ___BRDebug.Append(debugMessage)
        Try
            With line
                If Not (IsInRange(.DisplayReference, 0, 1)) Then 'make sure DisplayRef is in range 
                    ___BRDebug.ExitMethod2(DebugMode.Maximum, "displayRef is not in range")
                    Exit Sub

                End If

                Dim deviceLine As XKeyButton = TryCast(.DeviceLine, XKeyButton)    'try to cast the device line to a button

                If deviceLine Is Nothing Then
                    ___BRDebug.ExitMethod2(DebugMode.Maximum, "no matching button")
                    Exit Sub                                                                    'if it's not a button, ignore it.
                End If

                With deviceLine
                    ' Writes only when the stored state for this reference actually changes, which
                    ' avoids repeat USB writes for the same state.
                    If .LedStates(line.DisplayReference) <> newState Then

                        .LedStates(line.DisplayReference) = newState

                        'Handle the current display LED 
                        Dim RelatedDisplayButtons As New List(Of Tuple(Of Integer, Integer))
                        ' The key itself comes first, then its related keys, so every half of a
                        ' wide key gets the same LED state on the same layer.
                        RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(.ColumnIndex, .RowIndex))
                        If deviceLine.RelatedDisplayButtons.Count > 0 Then
                            RelatedDisplayButtons.AddRange(deviceLine.RelatedDisplayButtons)
                        End If

                        For Each tup In RelatedDisplayButtons
                            ' The LED number is column times 8 plus row. For example, (3,5) gives
                            ' 29, which becomes 109 on display reference 1.
                            Dim rowcol As Integer = tup.Item1 * 8 + tup.Item2

                            ' Values outside 0..79 are skipped silently, which guards against bad
                            ' entries in RelatedDisplayButtons.
                            If IsInRange(rowcol, 0, 79) Then
                                Dim displayOffset As Integer = rowcol
                                If line.DisplayReference = 1 Then displayOffset += 80  'Second layer (column 10)

                                ' A new buffer for each LED, so bytes beyond 3 are always zero.
                                Dim ledStateData(Me._PieDevice.WriteLength - 1) As Byte
                                ledStateData(0) = 0
                                ledStateData(1) = 181
                                ledStateData(2) = displayOffset
                                ' States not listed here leave byte 3 at 0, the same as Off.
                                ' Error_Flash, HasAction and IsOn are shown steady on.
                                Select Case newState
                                    Case HardwareLineStateEnum.Off
                                        ledStateData(3) = 0 'Off
                                    Case HardwareLineStateEnum.Error_Flash, HardwareLineStateEnum.On, HardwareLineStateEnum.HasAction, HardwareLineStateEnum.IsOn
                                        ledStateData(3) = 1 'On
                                    Case HardwareLineStateEnum.Flash
                                        ledStateData(3) = 2 ' Flash
                                End Select
                                Dim Result As Integer = 404
                                While Result = 404 'file already in use 
                                    Result = Me._PieDevice.WriteData(ledStateData)
                                End While

                                ' A result of 0 is logged only at Maximum debug level. Other codes
                                ' are logged at the default level, so failures stay visible.
                                If Result = 0 Then 'Succeed
                                    debugMessage = $"pieDevice.WriteData Result '{Result.ToString}'"
                                    ___BRDebug.Append(debugMessage, DebugMode.Maximum)
                                Else
                                    debugMessage = $"pieDevice.WriteData Result '{Result.ToString}'"
                                    ___BRDebug.Append(debugMessage)
                                End If

                            End If

                        Next

                    End If
                End With

            End With

        Catch ex As Exception
            ___BRDebug.ReportError("updating the K600 display", ex)
        End Try
        ___BRDebug.ExitMethod2(DebugMode.Maximum)

    End Sub

    ''' <summary>
    ''' Sets both display layers of one key to the same state. It reads _PieDevice.WriteLength
    ''' without a Nothing check, so it needs a connected device. HasAction and IsOn are not mapped
    ''' here and stay at 0.
    ''' </summary>
    Private Sub SetLEDState(columnIndex As Integer, rowIndex As Integer, newState As HardwareLineStateEnum)
        Dim ledStateData(Me._PieDevice.WriteLength - 1) As Byte
        Dim buttonNo As Integer
        ledStateData(0) = 0
        ledStateData(1) = 181

        buttonNo = (columnIndex * 8) + rowIndex
        If IsInRange(buttonNo, 0, 79) Then
            Dim displayOffset As Integer = buttonNo
            ' displayOffset carries over between passes, so pass 0 writes the base number and pass
            ' 1 writes base + 80. For example, (2,4) writes 20 and then 100.
            For displayRef As Integer = 0 To 1
                If displayRef = 1 Then displayOffset += 80
                ledStateData(2) = displayOffset
                Select Case newState
                    Case HardwareLineStateEnum.Off
                        ledStateData(3) = 0 'Off
                    Case HardwareLineStateEnum.Error_Flash, HardwareLineStateEnum.On
                        ledStateData(3) = 1 'On
                    Case HardwareLineStateEnum.Flash
                        ledStateData(3) = 2 ' Flash
                End Select
                Dim Result As Integer = 404
                While Result = 404 'file already in use 
                    Result = Me._PieDevice.WriteData(ledStateData)

                End While

            Next

        End If
    End Sub

#End Region

#Region "Startup"

    ''' <summary>
    ''' Returns True only after a device is opened, its callbacks are set, the LEDs are swept and
    ''' intensity and flash frequency are written. Every failure path records a Startup metrics
    ''' event and returns False.
    ''' </summary>
    Public Async Function StartupASync() As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal)
        ' Refuses to start while Shutdown is in progress.
        If Me._ShuttingDown Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Shutting down")
            Return False
        End If

        Dim metricsProperties = New Dictionary(Of String, String)
        Dim metricsValues = New Dictionary(Of String, Double)
        Dim debugMessage = ""
        Dim pieDevices() As PIEDevice
        Try
            pieDevices = PIEDevice.EnumeratePIE()

            metricsValues("devicesCount") = 0
            ' Note: This code will loop through and find all attached Pie Devices, but we'll open the first device
            For deviceId As Integer = 0 To (pieDevices.Length) - 1
                ' Only devices with HID usage page &HC and a write length of 36 are accepted. The
                ' first one that matches is opened and the loop ends.
                If pieDevices(deviceId).HidUsagePage = &HCS And pieDevices(deviceId).WriteLength = 36 Then
                    metricsValues("devicesCount") += 1

                    debugMessage = ""
                    ' Only labels the device for metrics. A PID not listed here leaves deviceName
                    ' empty.
                    Select Case pieDevices(deviceId).Pid
                        Case &H441
                            debugMessage = "XK-80 (" & pieDevices(deviceId).Pid.ToString & "=PID #1)"
                        Case &H442
                            debugMessage = "XK-80 (" & pieDevices(deviceId).Pid.ToString & "=PID #2)"
                        Case &H443
                            debugMessage = "XK-80 (" & pieDevices(deviceId).Pid.ToString & "=PID #3)"
                        Case &H4E2
                            debugMessage = "XK-80 (" & pieDevices(deviceId).Pid.ToString & "=PID #4)"

                        Case &H461
                            debugMessage = "XK-60 (" & pieDevices(deviceId).Pid.ToString & "=PID #1)"
                        Case &H462
                            debugMessage = "XK-60 (" & pieDevices(deviceId).Pid.ToString & "=PID #2)"
                        Case &H463
                            debugMessage = "XK-60 (" & pieDevices(deviceId).Pid.ToString & "=PID #3)"
                        Case &H4E6
                            debugMessage = "XK-60 (" & pieDevices(deviceId).Pid.ToString & "=PID #4)"
                    End Select
                    metricsProperties("deviceName") = debugMessage

                    ' If SetupInterface fails, startup stops with False and no later matching
                    ' device is tried.
                    Dim result = pieDevices(deviceId).SetupInterface()
                    pieDevices(deviceId).suppressDuplicateReports = Me.SuppressDuplicateReports

                    If result <> 0 Then
                        metricsProperties("result") = "failedToSetupInterface"
                        metricsProperties("resultCode") = CStr(result)
                        _MetricsWatcher.TrackEvent("Startup", metricsProperties, metricsValues)
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to SetupInterface")
                        Return False
                    End If

                    Try
                        ' Assigned before the callbacks are set, because HandlePIEHidData ignores
                        ' reports until _PieDevice matches the source PID.
                        Me._PieDevice = pieDevices(deviceId)

                        Me._PieDevice.SetDataCallback(Me)
                        Me._PieDevice.SetErrorCallback(Me)
                        Me._PieDevice.callNever = False

                        'If we get this far everything is fine so lets call it a success 
                        metricsProperties("result") = "success"
                        _MetricsWatcher.TrackEvent("Startup", metricsProperties, metricsValues)

                        ' The sweep is awaited so that the LEDs are cleared before the intensity
                        ' and frequency are written.
                        Await Me.SweepClearLEDsAsync()
                        ' Reads the setting from the registry with a default of 255 and clamps it
                        ' to 0..255, so it fits in the byte that SetLedIntensity takes. The flash
                        ' frequency below defaults to 35 and is clamped the same way.
                        Dim ledIntensity = ToRange(BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, SharedHkcuRegistryKey & "\XKeys", "LEDIntensity", 255), 0, 255)
                        Me.SetLedIntensity(ledIntensity)

                        Dim ledFrequency = ToRange(BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, SharedHkcuRegistryKey & "\XKeys", "LEDFlashFrequency", 35), 0, 255)
                        Me.SetLedFlashFrequency(ledFrequency)
                    Catch ex As Exception
                        metricsProperties("result") = "failedToConnect"
                        metricsProperties("exception") = ex.Message
                        _MetricsWatcher.TrackEvent("Startup", metricsProperties, metricsValues)
                        _MetricsWatcher.TrackException(ex, "XKeys Startup", metricsProperties, metricsValues)
                        ___BRDebug.ReportError("connecting to the Pie Device", ex)
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed due to exception")
                        Return False
                    End Try

                    ' Set only after every step above has succeeded, so IsRunning never reports a
                    ' half-opened device.
                    Me.IsRunning = True

                    ___BRDebug.ExitMethod2(DebugMode.Normal, "Connected to device " & Me._PieDevice.ProductString)
                    Return True
                End If
            Next

            ' Reached when no enumerated device matched the usage page and write length.
            metricsProperties("result") = "noDevices"
            _MetricsWatcher.TrackEvent("Startup", metricsProperties, metricsValues)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No devices found")
            Return False
        Catch ex As Exception
            metricsProperties("result") = "failedToEnumerate"
            metricsProperties("exception") = ex.Message
            _MetricsWatcher.TrackEvent("Startup", metricsProperties, metricsValues)
            _MetricsWatcher.TrackException(ex, "XKeys Startup", metricsProperties, metricsValues)
            ___BRDebug.ReportError("enumerating the list of Pie Devices", ex)
            ___BRDebug.ExitMethod("Failed due to exception")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Do a little look as a way of saying hello. 
    ''' </summary>
    Private Async Function SweepClearLEDsAsync() As Task(Of Boolean)
        ' Returns False without touching the LEDs when no device is open.
        If Me._PieDevice Is Nothing Then
            Return False
        End If

        ' Two adjacent row bits slide across the rows. For example, the mask goes 1, 3, 6, 12 …
        ' 192, then 128 after the ninth step and 0 after the tenth, so the sweep ends with every
        ' row off.
        Dim rowBitMask As Byte = 0
        For columnIndex As Integer = 0 To 9
            'Set the bit on for each column
            '-----------------------------------
            'Light the current col and previous col
            If columnIndex <= 7 Then
                ' The bit for the current step is added only while the step is 0 to 7, because the
                ' mask has 8 bits.
                rowBitMask = rowBitMask Or (2 ^ columnIndex)

                rowBitMask = rowBitMask Or (2 ^ columnIndex)
            End If

            ' From step 2 on, the bit two steps back is cleared, leaving at most two lit bits.
            If columnIndex >= 2 Then
                'Turn OFF the previous, previous column leds
                'Right aligned
                rowBitMask = rowBitMask And Not (2 ^ (columnIndex - 2))
                rowBitMask = rowBitMask And Not (2 ^ (columnIndex - 2))
            End If
            ' Each step is written to the device and followed by a 75 ms pause, so the whole sweep
            ' takes about 750 ms.
            Me.SetRowsLeds(rowBitMask)
            Await Task.Delay(75)
        Next

        Return True
    End Function

#End Region

End Class
