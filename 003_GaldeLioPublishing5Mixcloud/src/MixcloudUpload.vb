Imports System.IO
Imports System.Windows

''' <summary>
''' A show to upload to Mixcloud: its details, and the audio file that is prepared for the
''' upload. Mixcloud takes MP3, so the audio is copied to a temporary folder, and converted to
''' MP3 there when it is in another format (by ffmpeg, which must be on the PATH). Close deletes
''' the temporary folder.
''' </summary>
Public Class MixcloudUpload
    Implements IPublishable

    ' The extensions of MixcloudPublisher.AUDIO_FILTER: ".wav", ".mp2", ".mp3" ...
    Private Shared ReadOnly AudioExtensions As String() = MixcloudPublisher.AUDIO_FILTER.Split("|"c)(1).Split(";"c).Select(Function(p) p.TrimStart("*"c)).ToArray

    Private _TempFolder As String

    Public Property ParentElement As FrameworkElement Implements IPublishable.ParentElement

    Public Property Name As String = ""

    ''' <summary>
    ''' The show's audio file, in one of the formats of MixcloudPublisher.AUDIO_FILTER.
    ''' </summary>
    Public Property AudioFile As String = ""

    ''' <summary>
    ''' Whether the upload window lets the user choose the audio file.
    ''' </summary>
    Public Property ShowAudioFilenameEditor As Boolean = True

    Public Property PictureFilename As String = ""
    Public Property Description As String = ""
    Public Property Tags As IEnumerable(Of String) = New List(Of String)

    ''' <summary>
    ''' The publish time, comment and stats options are sent only for pro accounts.
    ''' </summary>
    Public Property IsProAccount As Boolean
    Public Property PublishTimeType As PublishTimeEnum = PublishTimeEnum.Immediately
    Public Property PublishDate As Date?
    Public Property DisableComments As Boolean
    Public Property HideStats As Boolean

    Public Property Sections As New List(Of MixcloudUploadSection)

    ''' <summary>
    ''' The prepared MP3 file that is uploaded; "" until ConvertAudioFileAsync has run.
    ''' </summary>
    Public ReadOnly Property AudioFileToUpload As String = ""

    ''' <summary>
    ''' Throws when the upload lacks what Mixcloud needs: an audio file, and the date of a
    ''' scheduled upload.
    ''' </summary>
    Public Sub Validate()
        If String.IsNullOrWhiteSpace(Me.AudioFile) Then
            Throw New InvalidOperationException("No audio file has been chosen for the upload.")
        End If
        If Me.IsProAccount AndAlso Me.PublishTimeType = PublishTimeEnum.Scheduled AndAlso Not Me.PublishDate.HasValue Then
            Throw New InvalidOperationException("A scheduled upload needs a publish date.")
        End If
    End Sub

    ''' <summary>
    ''' Throws unless the audio file exists, is in a supported format and can be read, so that
    ''' ConvertAudioFileAsync can copy it. Failures are thrown to the caller, silent or not.
    ''' </summary>
    Public Sub ValidateAudioFile(silentMode As Boolean)
        If Not ___BRGeneral.CheckFileExists(Me.AudioFile) Then
            Throw New FileNotFoundException($"The audio file '{Me.AudioFile}' was not found.", Me.AudioFile)
        End If
        If Not AudioExtensions.Contains(Path.GetExtension(Me.AudioFile).ToLowerInvariant) Then
            Throw New NotSupportedException($"The audio file '{Me.AudioFile}' is not in a supported format ({String.Join(", ", AudioExtensions)}).")
        End If
        Using File.OpenRead(Me.AudioFile)
        End Using
    End Sub

    ''' <summary>
    ''' Copies the audio file to a temporary folder, converting it to MP3 if it is in another
    ''' format, and sets AudioFileToUpload to the result.
    ''' </summary>
    Public Async Function ConvertAudioFileAsync(progress As ProgressClass, silentMode As Boolean) As Task

        Const DebugScope = Common5.DebugMode.Normal
        Common5.___BRDebug.EnterMethod2(DebugScope)

        Try
            Close()
            _TempFolder = Path.Combine(Path.GetTempPath(), "GaldeLioMixcloud", Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(_TempFolder)
            Dim target As String = Path.Combine(_TempFolder, Path.GetFileNameWithoutExtension(Me.AudioFile) & ".mp3")

            If progress IsNot Nothing Then
                progress.CurrentActionCaption = "Preparing the audio..."
                progress.CurrentActionProgress = 0
            End If

            Dim source As String = Me.AudioFile
            If Path.GetExtension(source).ToLowerInvariant = ".mp3" Then
                Await Task.Run(Sub() File.Copy(source, target))
            Else
                Await Task.Run(Sub() ConvertAudioFile(source, target, "-codec:a libmp3lame -q:a 2"))
            End If

            _AudioFileToUpload = target
            If progress IsNot Nothing Then progress.CurrentActionProgress = 100

        Finally
            Common5.___BRDebug.ExitMethod2(DebugScope)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the prepared audio file and its temporary folder.
    ''' </summary>
    Public Sub Close()
        _AudioFileToUpload = ""
        If _TempFolder IsNot Nothing AndAlso Directory.Exists(_TempFolder) Then
            Directory.Delete(_TempFolder, True)
        End If
        _TempFolder = Nothing
    End Sub

End Class
