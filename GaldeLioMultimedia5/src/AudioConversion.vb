''' <summary>
''' Audio files converted from one format to another by ffmpeg, which must be on the PATH
''' (Debian's ffmpeg package here).
''' </summary>
Public Module AudioConversion

    ''' <summary>
    ''' Converts source to target, writing it with ffmpeg's output options for the target's
    ''' format and without tags. Throws InvalidOperationException without ffmpeg on the PATH, and
    ''' InvalidDataException when the conversion fails.
    ''' </summary>
    Public Sub ConvertAudioFile(source As String, target As String, outputOptions As String)
        Dim info As New ProcessStartInfo("ffmpeg", $"-nostdin -loglevel error -y -i ""{source}"" -vn -map_metadata -1 {outputOptions} -bitexact ""{target}""") With {
            .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True}
        Dim converter As Process
        Try
            converter = Process.Start(info)
        Catch ex As ComponentModel.Win32Exception
            Throw New InvalidOperationException("Converting audio needs ffmpeg on the PATH", ex)
        End Try
        Using converter
            Dim errors As String = converter.StandardError.ReadToEnd()
            converter.WaitForExit()
            If converter.ExitCode <> 0 Then
                If IO.File.Exists(target) Then IO.File.Delete(target)
                Throw New IO.InvalidDataException($"'{source}' could not be converted: {errors.Trim()}")
            End If
        End Using
    End Sub

End Module
