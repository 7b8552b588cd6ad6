Imports System.IO

' The tests play, record and serve in real time through one audio library: one at a time, so
' none is slowed by another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test profiles in a folder of their own, and WAV files to play.
''' </summary>
Public Module TestAudio

    ''' <summary>
    ''' Points the profiles folder (%ProgramData%\GaldeLio\Profiles) into the temporary folder and
    ''' returns a new profile whose media engine settings give numberPlayers players.
    ''' </summary>
    Public Function NewProfile(settingsXml As String) As String
        Environment.SetEnvironmentVariable("ProgramData", Path.Combine(Path.GetTempPath(), "GaldeLioMediaEngineTests"))
        Dim profileName = "Profile-" & Guid.NewGuid().ToString("N")
        If settingsXml IsNot Nothing Then
            File.WriteAllText(Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName), "MediaEngineSettings.xml"), settingsXml)
        End If
        Return profileName
    End Function

    ''' <summary>
    ''' A 48 kHz stereo 16-bit WAV file holding a 440 Hz tone.
    ''' </summary>
    Public Function NewWaveFile(duration As TimeSpan) As String
        Dim fileName = Path.Combine(Path.GetTempPath(), $"tone-{Guid.NewGuid():N}.wav")
        Dim frames = CInt(48000 * duration.TotalSeconds)
        Using writer As New BinaryWriter(File.Create(fileName))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + frames * 4)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(2))
            writer.Write(48000)
            writer.Write(48000 * 4)
            writer.Write(CShort(4))
            writer.Write(CShort(16))
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(frames * 4)
            For i = 0 To frames - 1
                Dim sample = CShort(8000 * Math.Sin(2 * Math.PI * 440 * i / 48000))
                writer.Write(sample)
                writer.Write(sample)
            Next
        End Using
        Return fileName
    End Function

End Module
