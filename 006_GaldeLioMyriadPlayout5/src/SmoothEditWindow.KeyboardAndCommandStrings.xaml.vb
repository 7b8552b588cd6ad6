' Holds the window's handlers for hour-restriction presets, keyboard shortcuts and URL-encoded
' command strings. Saving a preset stores the current day-hour restrictions as JSON through the
' database and then mirrors the result in the in-memory preset list and selection. Encoded command
' strings are decoded from the text box's selection, edited in a dialog and written back
' re-encoded. Ctrl+Insert is intercepted at the window level before child controls see it.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadDatabaseCore5

Imports System.Net
Imports System.Text
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Newtonsoft.Json


Partial Public Class SmoothEditWindow
    Inherits DevComponents.WpfRibbon.RibbonWindow

    Private Sub ExecuteSaveHourRestrictionsPreset()
        Dim NewPresetName As String = ""
        If GoodInputbox.Show(Me, "What do you want to call this Hour Restrictions Preset?", NewPresetName, "", "Save Preset",
                               New GoodInputBoxParams(GoodInputBoxParams.ValidCharsEnum.All, 250)) Then
            NewPresetName = NewPresetName.Trim
            ' Make sure that the new name is valid
            If String.IsNullOrWhiteSpace(NewPresetName) Then
                MessageBox.Show("You must enter a valid name for the new Preset", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                Dim NewPresetItem As New PresetItem
                With NewPresetItem
                    .PresetName = NewPresetName
                    ' Only the restriction values are serialized, as a JSON list in the
                    ' dictionary's enumeration order; the keys are not stored.
                    .PresetSettings = JsonConvert.SerializeObject(MediaItemScheduling.DayHourRestrictions.Values.ToList)
                End With
                ' See if a Preset with that name already exists, in the HourRestrictionsPresets collection
                Dim ExistingPreset As PresetItem = HourRestrictionsPresets.Where(Function(p)
                                                                                     ' The match is exact and case-sensitive against the
                                                                                     ' trimmed name, so names differing only in case
                                                                                     ' count as different presets.
                                                                                     Return p.PresetName = NewPresetName
                                                                                 End Function).FirstOrDefault
                If ExistingPreset IsNot Nothing Then
                    ' No is the default answer, and answering No leaves without saving anything.
                    If MessageBox.Show(String.Format("There is already a Preset called '{0}', do you want to replace it?", NewPresetName), GetApplicationTitle,
                                       MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
                End If
                ' The list and selection change only when the database save reports success.
                ' Removing the old entry first keeps one list entry per name.
                If Presets.SavePreset(MyriadDatabase, Presets.PresetTypeEnum.HourRestrictionsPreset, NewPresetItem) Then
                    ' Just remove the old one
                    If ExistingPreset IsNot Nothing Then HourRestrictionsPresets.Remove(ExistingPreset)
                    HourRestrictionsPresets.Add(NewPresetItem)
                    Me.SelectedHourRestrictionPreset = NewPresetItem
                End If
            End If
        End If
    End Sub
    Public Sub ProcessButton(ByVal buttonKey As String)
    End Sub
    ''' <summary>
    ''' Lists the shortcut the window takes (SmoothEditWindow_PreviewKeyDown).
    ''' </summary>
    Private Sub ShowKeyboardShortcuts()
        Dim DebugStr As New StringBuilder("The following keyboard shortcuts are available:")
        DebugStr.AppendLine().Append("Ctrl+Insert: open the audio in the external editor")

        MessageBox.Show(DebugStr.ToString, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub
    Private Sub SmoothEditWindow_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
    End Sub
    Private Sub InsertEncodedCommandStringButton_Click(sender As Object, e As RoutedEventArgs) Handles InsertEncodedCommandStringButton.Click
        Dim TheString As String = "", EditTextForm As New EditTextWindow With {.Owner = Me}
        ' Any exception while decoding is ignored, and the dialog then opens empty.
        Try
            Dim DecodedSelectedText As String = WebUtility.UrlDecode(CommandTextBox.SelectedText)
            ' Only a non-empty decoded selection prefills the dialog.
            If DecodedSelectedText > "" Then
                EditTextForm.TextString = DecodedSelectedText
            End If
        Catch ex As Exception
        End Try
        If EditTextForm.ShowDialog Then
            TheString = EditTextForm.TextString
            If TheString > "" Then
                TheString = WebUtility.UrlEncode(TheString)
                ' UrlEncode turns spaces into "+" while a literal plus becomes %2B, so this step
                ' only restores spaces. For example, "a b+c" encodes to "a+b%2Bc" and ends up as
                ' "a b%2Bc".
                TheString = TheString.Replace("+", " ")
                ' The encoded text replaces whatever was selected, so re-editing an encoded
                ' selection swaps it in place.
                CommandTextBox.SelectedText = TheString & ""
            End If
        End If
        EditTextForm = Nothing
    End Sub

    Private Sub CommandStringHelpButton_Click(sender As Object, e As RoutedEventArgs) Handles CommandStringHelpButton.Click
        My.Application.DisplayAvailableMacroCommands()
    End Sub
    Private Sub SmoothEditWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' Modifiers must equal Control alone, so Ctrl+Shift+Insert is not caught here.
        If e.Key = Key.Insert AndAlso e.KeyboardDevice.Modifiers = ModifierKeys.Control Then
            ' Marking the tunnelling event handled keeps focused controls such as the command text
            ' box from also acting on Ctrl+Insert.
            e.Handled = True
            ExternalEditorCommand.Execute()
        End If
    End Sub

End Class
