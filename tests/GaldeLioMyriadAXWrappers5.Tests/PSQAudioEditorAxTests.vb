''' <summary>
''' The editor as the media editor and the Quick Recorder use it: a file pasted into a new document,
''' edited, played and saved.
''' </summary>
Public Class PSQAudioEditorAxTests
    Implements IClassFixture(Of XDisplay), IDisposable

    ''' <summary>
    ''' The editors' temporary folder, which holds the clipboard file.
    ''' </summary>
    Private ReadOnly _Folder As String = TempPath("")

    Public Sub New(display As XDisplay)
        Directory.CreateDirectory(_Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Folder, True)
    End Sub

    Private Shared Function Seconds(value As Double) As TimeSpan
        Return TimeSpan.FromSeconds(value)
    End Function

    ''' <summary>
    ''' A new document holding a tone, as the Quick Recorder takes a dropped file.
    ''' </summary>
    Private Function OpenTone(length As Double) As PSQAudioEditorAx
        Dim editor As New PSQAudioEditorAx()
        Dim tone As String = WriteTone(length)
        With editor.Editor
            .TempDirectory = _Folder & "\"
            .[New](Rate, 2)
            .PasteFromFile(tone)
        End With
        File.Delete(tone)
        Return editor
    End Function

    Private Shared Sub SelectTimes(editor As PSQAudioEditorAx, start As Double, finish As Double)
        editor.Editor.Position.StartSelect = editor.GetSamplesFromTime(Seconds(start))
        editor.Editor.Position.EndSelect = editor.GetSamplesFromTime(Seconds(finish))
    End Sub

    ''' <summary>
    ''' The media editor's full edit, in the calls its window (SmoothEditWindow, which can't be made under
    ''' Mono: its fields are of WPF types) makes: FEOK opens the item's file in a new document,
    ''' UpdateMarkers puts the intro's marker, the selection is cut (AudioCut) and all faded out
    ''' (FadeOut), the marker the user moves is read as _AxEditor_ChangeMarker reads it, and
    ''' SaveMediaItem takes the markers off and saves the item's PCM format.
    ''' </summary>
    <Fact>
    Public Sub TheMediaEditorsFullEditCutsFadesMarksAndSaves()
        Dim saved As String = TempPath(".wav"), tone As String = WriteTone(2)
        Using editor As New PSQAudioEditorAx()
            With editor.Editor
                .TempDirectory = _Folder & "\"
                .[New](Rate, 2)
                .PasteFromFile(tone)
                .ZoomFull()
                ' 2: the intro's timing point
                If editor.SetToMarker(2) = 0 Then editor.AddMarker("Intro", 2, 0)
                editor.SetCurrentMarkerTo(Seconds(0.25), Seconds(0.5))
                SelectTimes(editor, 0.5, 1)
                .CopyToClipboard()
                .DeleteSelect()
                editor.SelectAll()
                .Transform.SmoothEnabled = False
                .Transform.Fade(100, 0)
                .Transform.SmoothEnabled = True

                Dim moved As Integer
                AddHandler editor.ChangeMarker, Sub(sender, e) moved = e.num
                editor.SetToMarker(2)
                .Markers.Position = editor.GetSamplesFromTime(Seconds(0.1))
                .Markers.Num = moved
                Assert.Equal("2 00:00:00.1000000 00:00:00.5000000", $"{Val(.Markers.Note)} {editor.GetTimeFromSamples(.Markers.Position)} {editor.GetTimeFromSamples(.Markers.Length)}")

                For i = .Markers.Count To 1 Step -1
                    .Markers.Num = i
                    .Markers.Delete()
                Next
                .FileInfo.SaveExtraInfoEnabled = False
                .FileFormat.SetFormatPCM(Rate, 2)
                .Save(saved, , FormatTypeConstants.qFormatWAV)
            End With
            Assert.Equal(Seconds(1.5), editor.GetTotalLength())
        End Using
        File.Delete(tone)

        Dim samples As Short() = ReadLeft(saved)
        File.Delete(saved)
        Assert.Equal(CInt(1.5 * Rate), samples.Length)
        Assert.InRange(Peak(samples, 0, 0.05), 15500, 16400)
        Assert.InRange(Peak(samples, 0.7, 0.8), 7600, 8800)
        Assert.InRange(Peak(samples, 1.45, 1.5), 0, 600)
    End Sub

    <Fact>
    Public Sub UndoPutsACutBackAndPasteInsertsTheClipboard()
        Using editor As PSQAudioEditorAx = OpenTone(2)
            SelectTimes(editor, 0.5, 1)
            With editor.Editor
                .CopyToClipboard()
                .DeleteSelect()
                Assert.True(.UndoEnabled)
                .Undo()
                Assert.Equal(Seconds(2), editor.GetTotalLength())
                Assert.True(.RedoEnabled)

                .Position.StartSelect = .Position.TotalSamples
                .PasteFromClipboard()
                Assert.Equal(Seconds(2.5), editor.GetTotalLength())
                Assert.Equal(editor.GetSamplesFromTime(Seconds(2)), .Position.StartSelect)
                Assert.Equal(.Position.TotalSamples, .Position.EndSelect)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub PlayingTheSelectionMovesThePositionWithTheClockToItsEnd()
        Using editor As PSQAudioEditorAx = OpenTone(2)
            SelectTimes(editor, 0.5, 0.9)
            editor.Play(PSQAudioEditorAx.PlayModeEnum.PlayMediaSelection)
            Assert.Equal(PSQAudioEditorAx.PSQAudioEditorStatus.Playing, editor.Status)
            Threading.Thread.Sleep(200)
            Assert.InRange(editor.GetCurrentPosition(), Seconds(0.65), Seconds(0.9))

            Dim deadline As Date = Date.UtcNow.AddSeconds(5)
            Do While editor.Status = PSQAudioEditorAx.PSQAudioEditorStatus.Playing AndAlso Date.UtcNow < deadline
                Threading.Thread.Sleep(20)
            Loop
            Assert.Equal(PSQAudioEditorAx.PSQAudioEditorStatus.Stopped, editor.Status)
            Assert.Equal(Seconds(0.9), editor.GetCurrentPosition())
        End Using
    End Sub

End Class
