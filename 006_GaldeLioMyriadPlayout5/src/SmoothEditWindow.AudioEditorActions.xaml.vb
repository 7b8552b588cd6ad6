' Dispatches one audio-editor action from the edit window to the embedded editor control, the
' window's dialogs and the user's saved preferences. Playback is stopped first, then one branch
' runs the action. Most effect branches follow the same order: read a saved preference with a
' default, clamp it, show a parameter dialog, save the values only if the dialog is confirmed,
' then wrap the transform call between SetAudioEdited, SetEditorDoingAction, DisplayProgressBar
' and ClearEditorDoingAction. RMS normalising works differently: it rewrites the whole file on
' disk and then reopens the media. Keyboard focus goes back to the editor at the end.
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadAXWrappers5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports DevComponents.WpfRibbon
Imports PSqAUDIOEDITOR2Lib
Imports PSqAUDIOTRANSFORM2Lib
Imports System.IO
Imports System.Windows

Partial Public Class SmoothEditWindow
    Inherits RibbonWindow

    ''' <summary>
    ''' Handles a single action per call, chosen by the nullable enum. Any branch that exits early
    ''' also skips the final focus step at the bottom.
    ''' </summary>
    Private Sub ProcessAudioEditorAction(ByVal action As SmoothEditAudioEditorActionEnum?)
        ' A null action returns at once, before playback is stopped or anything else is touched.
        If action Is Nothing Then Exit Sub
        ' This is captured before any branch changes the audio, so it tells whether the editor
        ' held at most one sample before the action ran. The insert branches use it to zoom out
        ' once audio has been added to an empty editor.
        Dim oldDuration As Boolean = Me._AxEditor.Editor.Position.TotalSamples <= 1

        ' Playback is stopped before any edit, so transforms never run against a playing control.
        If _AxEditor.Status <> MyriadAXWrappers5.PSQAudioEditorAx.PSQAudioEditorStatus.Stopped Then _AxEditor.Stop()

        Select Case action
            Case SmoothEditAudioEditorActionEnum.SelectAll
                Call AudioSelectAll()
            Case SmoothEditAudioEditorActionEnum.Undo
                Call AudioUndo()
            Case SmoothEditAudioEditorActionEnum.Redo
                Call AudioRedo()
            Case SmoothEditAudioEditorActionEnum.Cut
                Call AudioCut()
            Case SmoothEditAudioEditorActionEnum.Copy
                Call AudioCopy()
            Case SmoothEditAudioEditorActionEnum.CopyToClipboard
                ' Uses the editor control's own clipboard copy rather than the window's AudioCopy
                ' helper.
                DisplayProgressBar("Copy to Clip..")

                Me._AxEditor.Editor.CopyToClipboard()
            Case SmoothEditAudioEditorActionEnum.CopySectionToAudioFile
                ' An empty path is passed here, as it is for the plain file-insert actions below.
                Call ExportSectionToAudioFile("")
            Case SmoothEditAudioEditorActionEnum.CopySectionToMediaItem
                Call ExportSectionToMediaItem()
            Case SmoothEditAudioEditorActionEnum.Paste
                Call AudioPaste()
            Case SmoothEditAudioEditorActionEnum.PasteFromClipboard
                ' Marks the item as edited before the clipboard contents change the audio.
                SetAudioEdited()
                With Me._AxEditor.Editor
                    SetEditorDoingAction()
                    SetAudioEdited()
                    DisplayProgressBar("Pasting...")
                    ' The paste is wrapped in BeginOperations and EndOperations, as the noise
                    ' insert below also does.
                    .BeginOperations()
                    .PasteFromClipboard()
                    .EndOperations()
                    ' Markers are refreshed after the paste, because the paste can change the
                    ' audio's length.
                    UpdateMarkers()
                    HideProgressBar()
                    ClearEditorDoingAction()
                End With
            Case SmoothEditAudioEditorActionEnum.MixPaste
                Call AudioMixPaste()
            Case SmoothEditAudioEditorActionEnum.InsertFileBefore
                Call AudioInsertFile(False, "")
            Case SmoothEditAudioEditorActionEnum.InsertFileAfter
                Call AudioInsertFile(True, "")
            Case SmoothEditAudioEditorActionEnum.CopySectionToPad
                Call ExportSectionToPad()
            Case SmoothEditAudioEditorActionEnum.InsertPadBefore
                Call AudioInsertPadAsync(False)
            Case SmoothEditAudioEditorActionEnum.InsertPadAfter
                Call AudioInsertPadAsync(True)
            Case SmoothEditAudioEditorActionEnum.InsertMediaFileBefore, SmoothEditAudioEditorActionEnum.InsertMediaFileAfter
                ' Opens the media browser for audio items only, starting from the last media id
                ' this user browsed.
                Dim newMediaItem As MediaItem = DbCoreShared.BrowseForMediaItem(Me._MyriadDatabase, Me._StationId, Me.CurrentUser, Me, Me._CurrentUser.Preferences.MediaItems.LastBrowsedMediaId, MediaItem.ContentTypesEnum.Audio)

                ' A cancelled browse returns null, and the action stops there.
                If newMediaItem Is Nothing Then Exit Sub
                ' The browsed id is saved before the checks below, so the next browse starts from
                ' this item even if it is rejected.
                Me._CurrentUser.Preferences.MediaItems.LastBrowsedMediaId = newMediaItem.MediaId

                ' Only audio items that have a length are inserted; anything else ends the action
                ' without a message.
                If Not newMediaItem.HasLength OrElse newMediaItem.ContentType <> MediaItem.ContentTypesEnum.Audio Then Exit Sub
                ' Both enum values share this branch, and the comparison picks the side:
                ' InsertMediaFileAfter gives True (insert after), InsertMediaFileBefore gives
                ' False.
                Call AudioInsertFile(action = SmoothEditAudioEditorActionEnum.InsertMediaFileAfter, newMediaItem.MediaLocation)

            Case SmoothEditAudioEditorActionEnum.TrimToSelection
                Call AudioTrimToSelection()
            Case SmoothEditAudioEditorActionEnum.DeleteSelection
                Call AudioDeleteSelection()
            Case SmoothEditAudioEditorActionEnum.Erase
                ' Erase calls the transform's Silence, which keeps the audio's length. The
                ' InsertSilence branch below adds new samples instead.
                SetAudioEdited()
                With Me._AxEditor.Editor
                    SetEditorDoingAction()
                    DisplayProgressBar("Erasing...")
                    .Transform.Silence()
                    ClearEditorDoingAction()
                End With
            Case SmoothEditAudioEditorActionEnum.InsertSilence
                ' 1.5 seconds is used when there is no current user or no saved preference.
                Dim defaultDuration As Single = 1.5

                If Me._CurrentUser IsNot Nothing Then defaultDuration = Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("InsertSilenceDuration", defaultDuration)
                ' The saved value is clamped to 0.001–1500 seconds before it is offered, so a bad
                ' stored number still gives a usable default.
                defaultDuration = ToRange(defaultDuration, 0.001F, 1500.0F)

                Dim duration As String = ""
                ' A cancelled input box ends the action, and the preference is not changed.
                If GoodInputbox.Show("How many seconds of silence do you want to insert?", duration, defaultDuration.ToString, "Insert silence", New GoodInputBoxParams With {.ValidChars = GoodInputBoxParams.ValidCharsEnum.NumericSeconds}) = False Then Exit Sub

                ' Val reads the leading number in the text; text with no number becomes 0, which
                ' the range check below rejects.
                defaultDuration = CSng(Val(duration))

                ' The entered value is checked rather than clamped, so an out-of-range entry shows
                ' a warning and inserts nothing.
                If IsInRange(defaultDuration, 0.001F, 1500.0F) = False Then
                    MessageBox.Show("You must enter a duration from 0.001 to 1500 seconds", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Exit Sub
                End If

                ' Only a duration that passed the range check is saved as the next default.
                If Me._CurrentUser IsNot Nothing Then Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("InsertSilenceDuration", 1.5F) = defaultDuration

                SetAudioEdited()
                With Me._AxEditor.Editor
                    SetEditorDoingAction()
                    DisplayProgressBar("Inserting silence...")
                    ' The transform takes milliseconds, so the value in seconds is multiplied by
                    ' 1000; for example 1.5 seconds becomes 1500.
                    .Transform.InsertSilence(defaultDuration * 1000)
                    ' If the editor was empty before this insert, zooming to the full working set
                    ' brings the new audio into view.
                    If oldDuration Then ZoomExecute(SmoothEditZoomModeEnum.FullWorkingSet)
                    ClearEditorDoingAction()
                End With
            Case SmoothEditAudioEditorActionEnum.InsertNoise
                ' Same prompt, validation and saving as the silence insert, but stored under its
                ' own preference key.
                Dim defaultDuration As Single = 1.5

                If Me._CurrentUser IsNot Nothing Then defaultDuration = Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("InsertNoiseDuration", defaultDuration)
                defaultDuration = ToRange(defaultDuration, 0.001F, 1500.0F)

                Dim duration As String = ""
                If GoodInputbox.Show("How many seconds of noise do you want to insert?", duration, defaultDuration.ToString, "Insert noise", New GoodInputBoxParams With {.ValidChars = GoodInputBoxParams.ValidCharsEnum.NumericSeconds}) = False Then Exit Sub

                defaultDuration = CSng(Val(duration))

                If IsInRange(defaultDuration, 0.001F, 1500.0F) = False Then
                    MessageBox.Show("You must enter a duration from 0.001 to 1500 seconds", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Exit Sub
                End If

                If Me._CurrentUser IsNot Nothing Then Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("InsertNoiseDuration", 1.5F) = defaultDuration

                SetAudioEdited()
                ' Here the edited flag, doing-action state and progress bar are set outside the
                ' With block, before the grouped operations start.
                SetEditorDoingAction()
                DisplayProgressBar("Inserting noise...")
                With Me._AxEditor.Editor
                    ' Noise is made in two steps inside one Begin/EndOperations pair: silence of
                    ' the requested length is inserted, then noise is added.
                    .BeginOperations()
                    .Transform.InsertSilence(defaultDuration * 1000)
                    ' The progress text is changed between the two steps, so the user sees each
                    ' stage.
                    DisplayProgressBar("White Noise...")
                    .Transform.AddNoise(0, 1)
                    .EndOperations()
                    If oldDuration Then ZoomExecute(SmoothEditZoomModeEnum.FullWorkingSet)
                    ClearEditorDoingAction()
                End With
            Case SmoothEditAudioEditorActionEnum.Reverse
                ' Reverse asks for no parameters and saves no preference.
                SetAudioEdited()
                SetEditorDoingAction()
                DisplayProgressBar("Reversing...")
                With Me._AxEditor.Editor
                    .Transform.Reverse()
                End With
                ClearEditorDoingAction()
            Case SmoothEditAudioEditorActionEnum.Amplify
                ' 100 percent is the starting value when no user preference exists.
                Dim defaultPercentage As Integer = 100
                Dim dialogTransform As New SmoothEditTransformWindow With {.Owner = Me}

                ' The stored percentage is clamped to 1–300 before it is shown in the dialog.
                If Me._CurrentUser IsNot Nothing Then defaultPercentage = ToRange(Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("AmplifyPercentage", defaultPercentage), 1, 300)
                ' Confirming the dialog returns True. The percentage held after the dialog returns
                ' is the value that is saved and applied.
                If dialogTransform.Amplify(defaultPercentage) Then
                    If Me._CurrentUser IsNot Nothing Then Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("AmplifyPercentage", 100) = defaultPercentage

                    SetAudioEdited()
                    SetEditorDoingAction()
                    DisplayProgressBar("Amplifying by " & defaultPercentage.ToString & "%...")
                    With Me._AxEditor.Editor.Transform
                        ' Smoothing on the transform is switched off for the amplify, then
                        ' switched back on straight afterwards. The fades below follow the same
                        ' pattern.
                        .SmoothEnabled = False
                        .Amplify(defaultPercentage)
                        .SmoothEnabled = True
                    End With
                    ClearEditorDoingAction()
                End If
            Case SmoothEditAudioEditorActionEnum.Normalise
                Dim defaultPercentage As Integer = 63
                Dim defaultTopOnly As Boolean = False
                Dim dialogTransform As New SmoothEditTransformWindow With {.Owner = Me}
                ' Reads the stored media range for this item, to pick a starting level from its
                ' normalise settings.
                Dim mr As MediaRange = Me._MyriadDatabase.Media.ReadMediaRangeForId(MediaItem.MediaId)

                If mr IsNot Nothing Then
                    ' The range's level is used only when its mode is peak normalising; in any
                    ' other mode the value stays at 63.
                    If mr.Settings.NormaliseMode = MyriadMedia.NormaliseModeEnum.PeakNormalise Then defaultPercentage = mr.Settings.NormaliseLevel
                End If

                ' When a current user exists, the stored preference, clamped to 1–100 and
                ' defaulting to 100, replaces the value chosen above.
                If Me._CurrentUser IsNot Nothing Then defaultPercentage = ToRange(Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("NormalisePercentage", 100), 1, 100)
                ' The dialog sets both the percentage and whether to work on the top only, and
                ' both are passed to Normalize.
                If dialogTransform.Normalise(defaultPercentage, defaultTopOnly) Then
                    If Me._CurrentUser IsNot Nothing Then Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("NormalisePercentage", 100) = defaultPercentage

                    SetAudioEdited()
                    SetEditorDoingAction()
                    DisplayProgressBar("Normalising to " & defaultPercentage.ToString & "%...")
                    With Me._AxEditor.Editor.Transform
                        .Normalize(defaultPercentage, defaultTopOnly)
                    End With
                    ClearEditorDoingAction()
                End If
            Case SmoothEditAudioEditorActionEnum.Vibrato
                Dim defaultPercentage As Integer = 100
                Dim defaultFrequency As Integer = 10
                Dim dialogTransform As New SmoothEditTransformWindow With {.Owner = Me}

                If Me._CurrentUser IsNot Nothing Then
                    ' Vibrato level is clamped to 1–100 and frequency to 1–99999 before the dialog
                    ' opens.
                    defaultPercentage = ToRange(Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("VibratoLevel", 100), 1, 100)
                    defaultFrequency = ToRange(Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("VibratoFrequency", 10), 1, 99999)
                End If
                If dialogTransform.Vibrato(defaultPercentage, defaultFrequency) Then
                    If Me._CurrentUser IsNot Nothing Then
                        Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("VibratoLevel", 100) = defaultPercentage
                        Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("VibratoFrequency", 10) = defaultFrequency
                    End If

                    SetAudioEdited()
                    SetEditorDoingAction()
                    ' The progress text shows the frequency in hertz, for example "10hz
                    ' Vibrato..." with the default.
                    DisplayProgressBar(defaultFrequency & "hz Vibrato...")
                    With Me._AxEditor.Editor
                        ' The last argument is always 0 here, whatever the dialog returns.
                        .Transform.Vibrato(defaultPercentage, defaultFrequency, 0)
                    End With
                    ClearEditorDoingAction()
                End If
            Case SmoothEditAudioEditorActionEnum.Compress
                Dim defaultThreshold As Integer = 60
                Dim defaultPercent As Integer = 50
                Dim defaultAttack As Integer = 100
                Dim dialogTransform As New SmoothEditTransformWindow With {.Owner = Me}

                If Me._CurrentUser IsNot Nothing Then
                    With Me._CurrentUser.Preferences.SmoothEdit
                        ' These clamped preferences replace the starting values declared above, so
                        ' with a user present the dialog opens with 15 and 80 (the preference
                        ' defaults) rather than 60 and 50.
                        defaultThreshold = ToRange(.CustomPreference("CompressThreshold", 15), 1, 100)
                        defaultPercent = ToRange(.CustomPreference("CompressPercent", 80), 1, 100)
                        defaultAttack = ToRange(.CustomPreference("CompressAttackMs", 100), 1, 99999)
                    End With
                End If
                ' The last argument True asks the shared compand dialog for compressor mode; the
                ' Expand branch passes False.
                If dialogTransform.Compand(defaultThreshold, defaultPercent, defaultAttack, True) Then

                    If Me._CurrentUser IsNot Nothing Then
                        With Me._CurrentUser.Preferences.SmoothEdit
                            .CustomPreference("CompressThreshold", 15) = defaultThreshold
                            .CustomPreference("CompressPercent", 80) = defaultPercent
                            .CustomPreference("CompressAttackMs", 100) = defaultAttack
                        End With
                    End If

                    SetAudioEdited()
                    SetEditorDoingAction()
                    DisplayProgressBar("Compressing...")
                    With Me._AxEditor.Editor
                        Dim audioTransform As New AudioTransform2

                        ' The threshold is entered as a percentage and converted to decibels by
                        ' AudioTransform2.PercentToDB before it reaches the compressor. Attack is
                        ' in milliseconds.
                        .Transform.Compressor(audioTransform.PercentToDB(defaultThreshold), defaultPercent, defaultAttack)
                    End With
                    ClearEditorDoingAction()
                End If
            Case SmoothEditAudioEditorActionEnum.Expand
                Dim defaultThreshold As Integer = 60
                Dim defaultPercent As Integer = 50
                Dim defaultAttack As Integer = 100
                Dim dialogTransform As New SmoothEditTransformWindow With {.Owner = Me}

                If Me._CurrentUser IsNot Nothing Then
                    With Me._CurrentUser.Preferences.SmoothEdit
                        ' Expand keeps its own preference keys, so its settings are stored apart
                        ' from Compress.
                        defaultThreshold = ToRange(.CustomPreference("ExpandThreshold", 60), 1, 100)
                        defaultPercent = ToRange(.CustomPreference("ExpandPercent", 50), 1, 100)
                        defaultAttack = ToRange(.CustomPreference("ExpandAttackMs", 100), 1, 99999)
                    End With
                End If
                If dialogTransform.Compand(defaultThreshold, defaultPercent, defaultAttack, False) Then

                    If Me._CurrentUser IsNot Nothing Then
                        With Me._CurrentUser.Preferences.SmoothEdit
                            .CustomPreference("ExpandThreshold", 60) = defaultThreshold
                            .CustomPreference("ExpandPercent", 50) = defaultPercent
                            .CustomPreference("ExpandAttackMs", 100) = defaultAttack
                        End With
                    End If

                    SetAudioEdited()
                    SetEditorDoingAction()
                    DisplayProgressBar("Expanding...")
                    With Me._AxEditor.Editor
                        Dim audioTransform As New AudioTransform2

                        ' Uses the same percent-to-decibel threshold conversion as the compressor.
                        .Transform.Expander(audioTransform.PercentToDB(defaultThreshold), defaultPercent, defaultAttack)
                    End With
                    ClearEditorDoingAction()
                End If
            Case SmoothEditAudioEditorActionEnum.Delay
                Dim defaultPercent As Integer = 60
                Dim defaultRepeat As Integer = 75
                Dim defaultTime As Integer = 50
                Dim dialogTransform As New SmoothEditTransformWindow With {.Owner = Me}

                If Me._CurrentUser IsNot Nothing Then
                    With Me._CurrentUser.Preferences.SmoothEdit
                        defaultPercent = ToRange(.CustomPreference("DelayLevel", 60), 1, 100)
                        ' The repeat level may be 0, while level and time must be at least 1.
                        defaultRepeat = ToRange(.CustomPreference("DelayRepeatLevel", 75), 0, 100)
                        defaultTime = ToRange(.CustomPreference("DelayTimeMs", 50), 1, 99999)
                    End With
                End If
                If dialogTransform.Delay(defaultPercent, defaultRepeat, defaultTime) Then

                    If Me._CurrentUser IsNot Nothing Then
                        With Me._CurrentUser.Preferences.SmoothEdit
                            .CustomPreference("DelayLevel", 60) = defaultPercent
                            .CustomPreference("DelayRepeatLevel", 75) = defaultRepeat
                            .CustomPreference("DelayTimeMs", 50) = defaultTime
                        End With
                    End If

                    SetAudioEdited()
                    SetEditorDoingAction()
                    DisplayProgressBar("Delaying...")
                    With Me._AxEditor.Editor
                        ' The argument order differs from the dialog's: time comes first, then
                        ' level, then repeat level.
                        .Transform.Delay(defaultTime, defaultPercent, defaultRepeat)
                    End With
                    ClearEditorDoingAction()
                End If
            Case SmoothEditAudioEditorActionEnum.Flanger
                Dim defaultLevel As Integer = 75
                Dim defaultRepeatLevel As Integer = 50
                Dim defaultDelayRate As Integer = 5
                Dim defaultSweepDepth As Integer = 50
                Dim defaultSweepLevel As Integer = 50
                Dim dialogTransform As New SmoothEditTransformWindow With {.Owner = Me}

                If Me._CurrentUser IsNot Nothing Then
                    With Me._CurrentUser.Preferences.SmoothEdit
                        ' All five flanger values are clamped to 0–100.
                        defaultLevel = ToRange(.CustomPreference("FlangerLevel", 75), 0, 100)
                        defaultRepeatLevel = ToRange(.CustomPreference("FlangerRepeatLevel", 50), 0, 100)
                        defaultDelayRate = ToRange(.CustomPreference("FlangerDelayRate", 5), 0, 100)
                        defaultSweepDepth = ToRange(.CustomPreference("FlangerSweepDepth", 50), 0, 100)
                        defaultSweepLevel = ToRange(.CustomPreference("FlangerSweepLevel", 50), 0, 100)
                    End With
                End If
                If dialogTransform.Flanger(defaultLevel, defaultRepeatLevel, defaultDelayRate, defaultSweepDepth, defaultSweepLevel) Then

                    If Me._CurrentUser IsNot Nothing Then
                        With Me._CurrentUser.Preferences.SmoothEdit
                            .CustomPreference("FlangerLevel", 75) = defaultLevel
                            .CustomPreference("FlangerRepeatLevel", 50) = defaultRepeatLevel
                            .CustomPreference("FlangerDelayRate", 5) = defaultDelayRate
                            .CustomPreference("FlangerSweepDepth", 50) = defaultSweepDepth
                            .CustomPreference("FlangerSweepLevel", 50) = defaultSweepLevel
                        End With
                    End If

                    SetAudioEdited()
                    SetEditorDoingAction()
                    DisplayProgressBar("Flanging...")
                    With Me._AxEditor.Editor
                        ' Delay rate goes first here, unlike in the dialog call; the last argument
                        ' is always 0.
                        .Transform.Flanger(defaultDelayRate, defaultLevel, defaultRepeatLevel, defaultSweepDepth, defaultSweepLevel, 0)
                    End With
                    ClearEditorDoingAction()
                End If
            Case SmoothEditAudioEditorActionEnum.Chorus
                ' Chorus reuses the flanger dialog, with its own defaults and preference keys.
                Dim defaultLevel As Integer = 60
                Dim defaultRepeatLevel As Integer = 0
                Dim defaultDelayRate As Integer = 20
                Dim defaultSweepDepth As Integer = 50
                Dim defaultSweepLevel As Integer = 50
                Dim dialogTransform As New SmoothEditTransformWindow With {.Owner = Me}

                If Me._CurrentUser IsNot Nothing Then
                    With Me._CurrentUser.Preferences.SmoothEdit
                        defaultLevel = ToRange(.CustomPreference("ChorusLevel", 60), 0, 100)
                        defaultRepeatLevel = ToRange(.CustomPreference("ChorusRepeatLevel", 0), 0, 100)
                        defaultDelayRate = ToRange(.CustomPreference("ChorusDelayRate", 20), 0, 100)
                        defaultSweepDepth = ToRange(.CustomPreference("ChorusSweepDepth", 50), 0, 100)
                        defaultSweepLevel = ToRange(.CustomPreference("ChorusSweepLevel", 50), 0, 100)
                    End With
                End If
                If dialogTransform.Flanger(defaultLevel, defaultRepeatLevel, defaultDelayRate, defaultSweepDepth, defaultSweepLevel) Then

                    If Me._CurrentUser IsNot Nothing Then
                        With Me._CurrentUser.Preferences.SmoothEdit
                            .CustomPreference("ChorusLevel", 60) = defaultLevel
                            .CustomPreference("ChorusRepeatLevel", 0) = defaultRepeatLevel
                            .CustomPreference("ChorusDelayRate", 20) = defaultDelayRate
                            .CustomPreference("ChorusSweepDepth", 50) = defaultSweepDepth
                            .CustomPreference("ChorusSweepLevel", 50) = defaultSweepLevel
                        End With
                    End If

                    SetAudioEdited()
                    SetEditorDoingAction()
                    DisplayProgressBar("Flanging...")
                    With Me._AxEditor.Editor
                        ' Same argument order as the flanger call above, ending with a 0.
                        .Transform.Chorus(defaultDelayRate, defaultLevel, defaultRepeatLevel, defaultSweepDepth, defaultSweepLevel, 0)
                    End With
                    ClearEditorDoingAction()
                End If
            Case SmoothEditAudioEditorActionEnum.Telephone
                Dim BQFcenterfreqHz As Single = 2700 ' telefono center = 300Hz, cutoff = 2700Hz
                ' Worked through: 2700 halved is 1350, and adding 300 below gives a 1650 Hz centre
                ' for the band-pass.
                BQFcenterfreqHz = 1 / 2 * BQFcenterfreqHz 'Passband about this center frequency (+- fc/2) in Hz
                BQFcenterfreqHz = 300 + BQFcenterfreqHz  'Center frequency

                SetAudioEdited()
                SetEditorDoingAction()
                DisplayProgressBar("Telephone...")
                With Me._AxEditor.Editor
                    ' Filters around the 1650 Hz centre with a fixed second argument of 100. No
                    ' dialog is shown and no preference is saved.
                    .Transform.BandPassFilter(BQFcenterfreqHz, 100)
                End With
                ClearEditorDoingAction()
            Case SmoothEditAudioEditorActionEnum.DeleteSilence
                Dim defaultThreshold As Integer = 20
                Dim defaultAttack As Integer = 100
                Dim defaultRelease As Integer = 25
                Dim dialogTransform As New SmoothEditTransformWindow With {.Owner = Me}

                If Me._CurrentUser IsNot Nothing Then
                    With Me._CurrentUser.Preferences.SmoothEdit
                        defaultThreshold = ToRange(.CustomPreference("DeleteSilenceThreshold", 20), 0, 100)
                        ' Attack and release are clamped to 0–1048576 ms, while the threshold
                        ' stays within 0–100 percent.
                        defaultAttack = ToRange(.CustomPreference("DeleteSilenceAttackms", 100), 0, 1048576)
                        defaultRelease = ToRange(.CustomPreference("DeleteSilenceReleasems", 25), 0, 1048576)
                    End With
                End If
                If dialogTransform.DeleteSilence(defaultThreshold, defaultAttack, defaultRelease) Then

                    If Me._CurrentUser IsNot Nothing Then
                        With Me._CurrentUser.Preferences.SmoothEdit
                            .CustomPreference("DeleteSilenceThreshold", 20) = defaultThreshold
                            .CustomPreference("DeleteSilenceAttackms", 100) = defaultAttack
                            .CustomPreference("DeleteSilenceReleasems", 25) = defaultRelease
                        End With
                    End If

                    SetAudioEdited()
                    SetEditorDoingAction()
                    DisplayProgressBar("Deleting Silence...")
                    With Me._AxEditor.Editor
                        Dim audioTransform As New AudioTransform2

                        ' The silence threshold is given as a percentage and converted to
                        ' decibels, as the compressor threshold is.
                        .Transform.DeleteSilence(audioTransform.PercentToDB(defaultThreshold), defaultAttack, defaultRelease)
                    End With
                    ClearEditorDoingAction()
                End If
            Case SmoothEditAudioEditorActionEnum.Stretch
                ' A ratio of 1.0 means the length stays the same.
                Dim defaultRatio As Single = 1.0 '100%
                Dim defaultPreservePitch As Boolean = False
                Dim dialogTransform As New SmoothEditTransformWindow With {.Owner = Me}

                If Me._CurrentUser IsNot Nothing Then
                    With Me._CurrentUser.Preferences.SmoothEdit
                        ' The saved ratio is clamped to 0.1–4.0 only when it is read back, here.
                        defaultRatio = ToRange(.CustomPreference("TimeStretchRatio", defaultRatio), 0.1F, 4.0F)
                        defaultPreservePitch = .CustomPreference("TimeStretchPreservePitch", False)
                    End With
                End If
                ' The dialog's starting length is the selection length divided by the stored ratio,
                ' e.g. a 10 second selection with ratio 0.8 starts at 12.5 seconds.
                Dim defaultLength As TimeSpan = TimeSpan.FromSeconds(Me.SelectedLength.TotalSeconds / defaultRatio)
                ' The dialog receives the current selection length and a proposed new length, and
                ' returns the chosen length and the preserve-pitch choice.
                If dialogTransform.Stretch(Me.SelectedLength, defaultLength, defaultPreservePitch) Then

                    ' The ratio is the old length divided by the new one. For example, a 10 second
                    ' selection stretched to 12.5 seconds gives 0.8.
                    defaultRatio = Me.SelectedLength.TotalSeconds / defaultLength.TotalSeconds
                    If Me._CurrentUser IsNot Nothing Then
                        With Me._CurrentUser.Preferences.SmoothEdit
                            .CustomPreference("TimeStretchRatio", 1.0F) = defaultRatio
                            .CustomPreference("TimeStretchPreservePitch", False) = defaultPreservePitch
                        End With
                    End If

                    SetAudioEdited()
                    SetEditorDoingAction()
                    DisplayProgressBar("Time Stretching...")
                    With Me._AxEditor.Editor
                        ' Preserving pitch uses TimeStretch; otherwise Resample changes speed and
                        ' pitch together. Both take the ratio as a percentage, so 0.8 becomes 80.
                        If defaultPreservePitch Then
                            .Transform.TimeStretch(100 * defaultRatio)
                        Else
                            .Transform.Resample(100 * defaultRatio)
                        End If
                    End With
                    ClearEditorDoingAction()
                End If
            Case SmoothEditAudioEditorActionEnum.PitchShift
                Dim defaultFrequency As Integer = 150

                Dim dialogTransform As New SmoothEditTransformWindow With {.Owner = Me}

                ' The saved pitch value is clamped to 1–200.
                If Me._CurrentUser IsNot Nothing Then defaultFrequency = ToRange(Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("PitchShiftRate", defaultFrequency), 1, 200)
                If dialogTransform.PitchShift(defaultFrequency) Then
                    If Me._CurrentUser IsNot Nothing Then Me._CurrentUser.Preferences.SmoothEdit.CustomPreference("PitchShiftRate", 150) = defaultFrequency

                    SetAudioEdited()
                    SetEditorDoingAction()
                    DisplayProgressBar("Pitch Shifting...")
                    With Me._AxEditor.Editor
                        ' The dialog value is inverted before it is applied: 150 becomes 51, 1
                        ' becomes 200, and 200 becomes 1.
                        .Transform.PitchShift(201 - defaultFrequency)
                    End With
                    ClearEditorDoingAction()
                End If
            Case SmoothEditAudioEditorActionEnum.FadeIn
                SetAudioEdited()
                SetEditorDoingAction()
                DisplayProgressBar("Fade in...")
                With Me._AxEditor.Editor.Transform
                    .SmoothEnabled = False
                    ' Fades from 0 to 100, with smoothing turned off around the call as it is for
                    ' Amplify.
                    .Fade(0, 100)
                    .SmoothEnabled = True
                End With
                ClearEditorDoingAction()
            Case SmoothEditAudioEditorActionEnum.FadeOut
                SetAudioEdited()
                SetEditorDoingAction()
                DisplayProgressBar("Fade out...")
                With Me._AxEditor.Editor.Transform
                    .SmoothEnabled = False
                    ' Fade out runs the same call with the levels reversed, 100 down to 0.
                    .Fade(100, 0)
                    .SmoothEnabled = True
                End With
                ClearEditorDoingAction()
                ClearEditorDoingAction()
            Case SmoothEditAudioEditorActionEnum.RMSNormalise
                ' RMS normalising rewrites the file on disk, so unsaved edits have to be saved
                ' first. Answering No, or a failed save, ends the action.
                If Me.IsAudioEdited Then
                    If MessageBox.Show("This item must be saved before the entire file can be RMS Normalised." & vbLf & vbLf & "Is it OK to save now?", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then Exit Sub
                    If Me.SaveMediaItem() = False Then Exit Sub
                End If

                ' 37 is used unless the item's media range is set to RMS normalising, in which
                ' case its stored level becomes the start value. No user preference is read or
                ' saved for this action.
                Dim defaultPercentage As Integer = 37
                Dim mr As MediaRange = Me._MyriadDatabase.Media.ReadMediaRangeForId(MediaItem.MediaId)
                If mr IsNot Nothing Then
                    If mr.Settings.NormaliseMode = MyriadMedia.NormaliseModeEnum.RMSNormalise Then defaultPercentage = mr.Settings.NormaliseLevel
                End If
                Dim dialogTransform As New SmoothEditTransformWindow With {.Owner = Me}
                If dialogTransform.RMSNormalise(defaultPercentage) Then

                    SetAudioEdited()
                    SetEditorDoingAction()
                    DisplayProgressBar("RMS Normalising to " & defaultPercentage.ToString & "%...")

                    ' Every media-engine player that has this media id open is closed, so the file
                    ' can be deleted and replaced.
                    If My.Application.MediaEngine IsNot Nothing Then
                        For Each player As MediaPlayerBase In From p In My.Application.MediaEngine.MediaPlayers.Players.Values Where p.MediaId = Me._MediaItem.MediaId
                            player.Close(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Unknown)
                        Next
                    End If

                    ' The current edit mode is kept so the media can be reopened in the same mode
                    ' at the end.
                    Dim lastMode As EditMediaTypeEnum = Me._OpenEditorMode
                    ' The editor control is closed before the file is processed, and the window is
                    ' switched to sound-file mode.
                    Me._AxEditor.Editor.Close()
                    Me.OpenEditorMode = EditMediaTypeEnum.SoundFile
                    ' The window's own player is closed too, unless it is already idle.
                    If Me._Player.State.Status <> MediaPlayerState.StatusEnum.Idle Then Me._Player.Close(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Unknown)
                    ' A new CopyAudioFile is stored in the field and set up to RMS normalise to
                    ' the chosen percentage, with AutoTop turned off.
                    Me._CopyAudioFile = New CopyAudioFile With {.CopyDescription = "RMS Normalising to " & defaultPercentage.ToString & "%..."}
                    With Me._CopyAudioFile
                        .NormalisationMode = CopyAudioFile.NormaliseModeEnum.RMSNormalise
                        .Normalise = True
                        .NormalisePercentage = defaultPercentage
                        .AutoTop = False
                    End With
                    ' The normalised copy goes to a temporary file in the same folder, with the
                    ' same extension as the original.
                    Dim destFile As String = GetTempFilename(Path.GetDirectoryName(Me._MediaItem.MediaLocation), Path.GetExtension(Me._MediaItem.MediaLocation))
                    ' The copy is marked as a temporary file through its attributes.
                    Dim params As New CopyAudioFile.CopyAudioFileParams With {.DestFileAttributes = IO.FileAttributes.Normal Or IO.FileAttributes.Temporary}

                    Try
                        ' Only a Success result replaces the original; any other result leaves the
                        ' original file untouched.
                        If Me._CopyAudioFile.CopyAudioFile(Me._MediaItem.MediaLocation, destFile, params, False) = CopyAudioFile.CopyResultEnum.Success Then
                            Try
                                ' The original is deleted before the rename. The nested Try blocks
                                ' report each failure separately, and an exception while deleting
                                ' skips the rename.
                                DFSDelete(Me._MediaItem.MediaLocation)
                                Try
                                    ' The temporary copy takes the original's file name, so the
                                    ' media location stays the same.
                                    My.Computer.FileSystem.RenameFile(destFile, Path.GetFileName(Me._MediaItem.MediaLocation))
                                Catch ex As Exception
                                    ReportError($"renaming {destFile} to {Me._MediaItem.MediaLocation}", ex, False)
                                End Try
                            Catch ex As Exception
                                ReportError($"deleting the old file {Me._MediaItem.MediaLocation}", ex, False)
                            End Try
                        End If
                    Catch ex As Exception
                        ReportError("normalising the audio", ex, False)
                    End Try
                    ' When peak files are enabled in the database settings, the waveform is
                    ' rescanned for the rewritten audio.
                    If Me._MyriadDatabase.DatabaseSettings.Media.PeakFilesEnabled Then ScanWaveformAsync(True)
                    ClearEditorDoingAction()
                    ' Reopens the item in the mode it had before, which loads the normalised file.
                    Me.OpenMedia(Me._MediaItem.MediaId, lastMode, False)
                End If
        End Select

        ' Any exception while giving focus back to the editor is ignored, so it cannot turn a
        ' finished action into an error.
        Try
            If Me._AxEditor.Visible Then Me._AxEditor.Focus()
        Catch ex As Exception
        End Try
    End Sub

End Class
