' Moves audio into and out of the embedded audio editor control: it exports the selected section
' to a temporary wave file and adds it to the pad list, it pastes or mix-pastes a chosen file into
' the editor, and it decides which editor commands are enabled. The insert paths wrap the editor
' call between SetEditorDoingAction and ClearEditorDoingAction. These set the busy flag and queue
' a refresh of the dependent commands on the dispatcher. CanExecuteAudioEditorAction checks that
' flag before anything else, so editor commands report disabled while an insert is running.
' Enablement then depends on the editor mode, the control's status, the selection and the pad
' list's contents.
Imports ___BRGeneral
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Interop
Imports System.Security.Permissions
Imports GaldeLio.Common5
Imports GaldeLio.Common5.GoodControls
Imports GaldeLio.Common5.WaitCursor
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Licensing5.WPF
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadAXWrappers5
Imports Microsoft.Win32.SafeHandles
Imports Microsoft.Win32


Partial Public Class SmoothEditWindow
    Inherits DevComponents.WpfRibbon.RibbonWindow
    Implements INotifyPropertyChanged

#Region "Common Properties"

    Private _CurrentUser As MyriadUser

#End Region

#Region "AudioEditor"

    ''' <summary>
    ''' The editor control. WithEvents lets its events be handled by Handles clauses on this window.
    ''' </summary>
    Private WithEvents _AxEditor As PSQAudioEditorAx

    ''' <summary>
    ''' Selects which rule set CanExecuteAudioEditorAction applies; only AudioCart mode consults the
    ''' editor control's status and undo/redo state.
    ''' </summary>
    Private _OpenEditorMode As EditMediaTypeEnum

    ''' <summary>
    ''' Set only after the user accepts the clip title in ExportSectionToPad, and reset on both the
    ''' success and cleanup paths.
    ''' </summary>
    Private _IsWorking As Boolean

    ''' <summary>
    ''' Gates ExportSelection and SelectionToPad outside AudioCart mode, and is the fallback answer
    ''' for unlisted actions in AudioCart mode.
    ''' </summary>
    Private _HasMediaSelection As Boolean

    ''' <summary>
    ''' Compared against a 10 ms tolerance to choose the clip title prefix in ExportSectionToPad.
    ''' </summary>
    Private _SelectedStartTime As TimeSpan

    ''' <summary>
    ''' Writes the selection to a temp wave file, loads it as a MediaItem, and fills a missing
    ''' artist or description from the edited item. It then asks for a title, saves the tags and
    ''' adds the item to the pad list. If the export fails, nothing else happens; on cancel or an
    ''' empty saved item, the temp file is deleted.
    ''' </summary>
    Public Sub ExportSectionToPad()

        Dim sFilename As String = GetTempFilename("wav")

        If ExportSectionToAudioFile(sFilename) Then

            'Create a mediaitem
            Dim item As New MediaItem

            item.ReadFromFile(sFilename, True)

            ' Only the first artist of the edited item is copied, and only when the clip has no
            ' subtitle and the source has at least one artist.
            If String.IsNullOrWhiteSpace(item.ItemSubTitle) And _MediaItem.Artists.Count > 0 Then item.Artists.Add(New ArtistInfo(_MediaItem.Artists.First))

            If String.IsNullOrWhiteSpace(item.ItemDescription) Then item.ItemDescription = _MediaItem.ItemDescription

            Dim sTitle = item.ItemTitle

            If sTitle = "" Then sTitle = _MediaItem.ItemTitle

            ' With a start of 0.005 s the title becomes "Clip (From Start) Title". Otherwise, an
            ' end within 10 ms of the media end gives "Clip (To End) Title", and any other range
            ' embeds the trimmed start time.
            If _SelectedStartTime <= TimeSpan.FromSeconds(10 / 1000) Then
                sTitle = "Clip (From Start) " & sTitle
            ElseIf Me.SelectedEndTime >= _MediaItem.MediaLength.End - TimeSpan.FromSeconds(10 / 1000) Then
                sTitle = "Clip (To End) " & sTitle
            Else
                sTitle = "Clip (From " & TrimmedTime(_SelectedStartTime, TrimTimeParts.HoursMinsSecs) & "s) " & sTitle
            End If

            Dim popupParams As New GoodInputBoxParams
            popupParams.MaxAnswerLength = 250

            ' If the user cancels, control skips the save and falls through to deleting the temp
            ' file.
            If GoodInputbox.Show(String.Format("What do you want to call this {0} second long clip?", item.TotalLength.ToString("g")), sTitle, sTitle, "Send section to Pad", popupParams) Then
                _IsWorking = True

                'Update the itemtitle
                item.ItemTitle = sTitle

                'set mediaid to a negative number so we know it is a temp file
                item.MediaId = -3

                'ready to save 
                item.WriteToFile(item.MediaLocation, False)

                ' The pad only receives the item if the saved file still has a length; the early
                ' Return leaves the temp file in place for the pad to use.
                If item.MediaLength.HasLength Then
                    'Success
                    'Add to the pad
                    My.Application.PadMediaListPlayer.MediaList.AddItem(item)


                    _IsWorking = False

                    Return
                End If

                'Failed (fall through and cleanup)
            End If

            'cleanup
            Try
                ' Delete failures are swallowed so a locked or missing temp file does not abort
                ' the method.
                File.Delete(sFilename)

            Catch ex As Exception

            End Try

            _IsWorking = False
        End If
    End Sub

    Private _AudioEditorActionCommand As Prism.Commands.DelegateCommand(Of SmoothEditAudioEditorActionEnum?)

    ''' <summary>
    ''' Shows the progress bar, obtains a file (from the argument or a dialog) and checks it has a
    ''' length. It then either mix-pastes it at user-chosen levels or pastes it plainly. Every
    ''' return path, including cancel and rethrown editor errors, hides the progress bar again.
    ''' </summary>
    Public Sub AudioInsertFile(mixInsert As Boolean, Optional filename As String = "")
        'Passing in a filename makes us skip the openfile dialog

        DisplayProgressBar("Insert File..")

        If filename = "" Then
            'Open custom open file dialogbox
            Dim c As New OpenFileDialog
            c.Filter = "All Audio Files (*.ogg;*.mp2;*.mp3;*.wav;*.wma)|*.ogg;*.mp2;*.mp3;*.wav;*.wma|" & MultimediaApi.GetFormatFilter(AudioFormat.FormatTypeEnum.wma, "|") & _
                "All Files (*.*)|*.*"
            c.FilterIndex = 0
            c.Title = "Select the file that you want to insert into this audio:"
            c.CheckFileExists = True
            c.DefaultExt = ""
            c.FileName = ""
            If c.ShowDialog(Me) <> True Then
                'cancel was pressed
                HideProgressBar()
                Return
            End If
            filename = c.FileName
        End If


        ' A length of zero or less is treated the same as a missing file.
        If GetFileLength(filename) <= 0 Then
            HideProgressBar()

            MessageBox.Show(String.Format("The file you chose '{0}' cannot be found", filename), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If


        If mixInsert Then
            ' Both levels default to 50 when there is no current user. Stored preferences are
            ' passed through ToRange with bounds 1 and 300 before being offered.
            Dim intOrigPercent As Single = 50
            Dim intNewPercent As Single = 50
            If _CurrentUser IsNot Nothing Then
                'set the defaults if any
                intOrigPercent = ToRange(_CurrentUser.Preferences.SmoothEdit.CustomPreference("MixPasteOriginalPercentage", 50), 1, 300)
                intNewPercent = ToRange(_CurrentUser.Preferences.SmoothEdit.CustomPreference("MixPasteNewAudioPercentage", 50), 1, 300)
            End If

            'show popup to get percentage levels of which to:
            'Overlay the new audio with the original
            Dim popup As New SmoothEditTransformWindow With {.Owner = Me}

            ' The levels written back to the preferences are the variables as they stand after the
            ' popup returns, so the user's choice becomes next time's default.
            If popup.MixPaste(intOrigPercent, intNewPercent) = True Then
                'store back
                If _CurrentUser IsNot Nothing Then
                    _CurrentUser.Preferences.SmoothEdit.CustomPreference("MixPasteOriginalPercentage", 50) = intOrigPercent
                    _CurrentUser.Preferences.SmoothEdit.CustomPreference("MixPasteNewAudioPercentage", 50) = intNewPercent
                End If

                ' The edited flag is set before the editor call, so the item counts as modified
                ' even if mixing then throws.
                Using New WaitCursor

                    'Indicate that the current file is modified
                    SetAudioEdited()

                    SetEditorDoingAction()

                    Try
                        With _AxEditor.Editor
                            'Call the ocx to copy the contents of the audio file into the editor
                            'clipboard and perform mixing/overlapping before pasting from the clipboard
                            .MixFromFile(intOrigPercent, filename, intNewPercent)
                        End With
                    Catch
                        HideProgressBar()
                        ' The exception is rethrown after hiding the progress bar, and Finally
                        ' still clears the busy flag so commands are re-enabled.
                        Throw
                    Finally
                        ClearEditorDoingAction()
                    End Try
                End Using
            Else
                'cancel was pressed
                HideProgressBar()
                Return
            End If

        Else
            Using New WaitCursor

                'Indicate that the current file is modified
                SetAudioEdited()

                SetEditorDoingAction()

                Try
                    With _AxEditor.Editor
                        ' The paste is bracketed by BeginOperations and EndOperations around the
                        ' single PasteFromFile call.
                        .BeginOperations()
                        'Paste the contents of the audio file into the editor
                        .PasteFromFile(filename)
                        .EndOperations()
                    End With
                Catch
                    HideProgressBar()
                    Throw
                Finally
                    ClearEditorDoingAction()
                End Try
            End Using
        End If

        ' An untitled item takes its title from the inserted file, e.g. "C:\a\jingle.mp3" gives
        ' "Inserted from jingle".
        If _MediaItem.ItemTitle = "" Then _MediaItem.ItemTitle = "Inserted from " & Path.GetFileNameWithoutExtension(filename)

        HideProgressBar()
    End Sub

    ''' <summary>
    ''' The flag is set synchronously so any CanExecute check sees it immediately. The command
    ''' refresh is queued on the application dispatcher rather than run inline.
    ''' </summary>
    Private Sub SetEditorDoingAction()

        _EditorDoingAction = True

        Application.Current.Dispatcher.BeginInvoke(
            Sub()
                Me.AudioEditorActionCommand.RaiseCanExecuteChanged()
                Me.ScanWaveformCommand.RaiseCanExecuteChanged()
                Me.OpenFullEditCommand.RaiseCanExecuteChanged()
            End Sub)

    End Sub

    ''' <summary>
    ''' Mirror of SetEditorDoingAction; it refreshes the same three commands so they can re-enable.
    ''' </summary>
    Private Sub ClearEditorDoingAction()

        _EditorDoingAction = False

        Application.Current.Dispatcher.BeginInvoke(
            Sub()
                Me.AudioEditorActionCommand.RaiseCanExecuteChanged()
                Me.ScanWaveformCommand.RaiseCanExecuteChanged()
                Me.OpenFullEditCommand.RaiseCanExecuteChanged()
            End Sub)

    End Sub

    Property AudioEditorActionCommand As Prism.Commands.DelegateCommand(Of SmoothEditAudioEditorActionEnum?)
        Get
            Return _AudioEditorActionCommand
        End Get
        Set(ByVal value As Prism.Commands.DelegateCommand(Of SmoothEditAudioEditorActionEnum?))
            _AudioEditorActionCommand = value
        End Set
    End Property

    ''' <summary>
    ''' A null action, or an action requested while the editor is busy, is always refused. In
    ''' AudioCart mode the control must be in Normal status, and listed actions return their own
    ''' rule. Any unlisted action falls back to whether there is a media selection.
    ''' </summary>
    Private Function CanExecuteAudioEditorAction(action As SmoothEditAudioEditorActionEnum?) As Boolean

        If action Is Nothing Then Return False

        If _EditorDoingAction Then Return False

        Dim re As Boolean = False

        Select Case _OpenEditorMode
            Case EditMediaTypeEnum.AudioCart
                If _AxEditor.Status <> PSQAudioEditorAx.PSQAudioEditorStatus.Normal Then Return False

                Select Case action
                    Case SmoothEditAudioEditorActionEnum.Save
                        Return _MediaItem.HasLength
                    Case SmoothEditAudioEditorActionEnum.SaveAs
                        ' SaveAs depends on the editor holding samples, not on the stored item's
                        ' length as Save does.
                        Return _AxEditor.Editor.Position.TotalSamples > 0

                    Case SmoothEditAudioEditorActionEnum.Undo
                        Return If(_AxEditor.Editor.UndoEnabled, True, False)
                    Case SmoothEditAudioEditorActionEnum.Redo
                        Return If(_AxEditor.Editor.RedoEnabled, True, False)

                    Case SmoothEditAudioEditorActionEnum.Paste, SmoothEditAudioEditorActionEnum.MixPaste
                        Return True

                    Case SmoothEditAudioEditorActionEnum.InsertFile, SmoothEditAudioEditorActionEnum.MixInsertFile
                        Return True

                    Case SmoothEditAudioEditorActionEnum.Cut, SmoothEditAudioEditorActionEnum.Delete, SmoothEditAudioEditorActionEnum.Copy
                        Return True

                    Case SmoothEditAudioEditorActionEnum.SendToPad, SmoothEditAudioEditorActionEnum.SendOutputToPad
                        ' Sending to the pad requires both the pad player and its list to exist
                        ' and the list to have a positive total length.
                        If My.Application.PadMediaListPlayer Is Nothing OrElse My.Application.PadMediaListPlayer.MediaList Is Nothing Then Return False
                        If My.Application.PadMediaListPlayer.MediaList.TotalLength <= TimeSpan.Zero Then Return False
                        Return True

                    Case SmoothEditAudioEditorActionEnum.Paste, SmoothEditAudioEditorActionEnum.PasteInsert, SmoothEditAudioEditorActionEnum.PasteOverwrite
                        Return True

                End Select

                re = _HasMediaSelection

            ' In other modes only Save, SaveAs, ExportSelection and SelectionToPad can be enabled;
            ' every other action returns the initial False.
            Case Else
                Select Case action
                    Case SmoothEditAudioEditorActionEnum.SaveAs, SmoothEditAudioEditorActionEnum.Save
                        Return _MediaItem.TotalLength > TimeSpan.Zero

                    Case SmoothEditAudioEditorActionEnum.ExportSelection, SmoothEditAudioEditorActionEnum.SelectionToPad
                        Return _HasMediaSelection

                End Select


        End Select

        Return re
    End Function

    ''' <summary>
    ''' Busy flag shared by the insert paths and the command CanExecute logic; written only through
    ''' SetEditorDoingAction and ClearEditorDoingAction.
    ''' </summary>
    Private _EditorDoingAction As Boolean

#End Region

End Class
