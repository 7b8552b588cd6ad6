Imports GaldeLio.Common5

''' <summary>
''' The console's answer to a library that asks for a progress display: the Progress that
''' Program shows on the console.
''' </summary>
Friend Class AppCallbackHandler
    Implements IAppCallback

    Public Property Progress As ProgressClass

    Public Function RequestDockedProgressBar(sender As Object, style As IAppCallback.RequestProgressBarStyleEnum) As ProgressClass Implements IAppCallback.RequestDockedProgressBar
        Return Progress
    End Function

    ''' <summary>
    ''' Program shows the progress on the console already.
    ''' </summary>
    Public Sub DisplayDockedProgressBar(sender As Object, progress As ProgressClass) Implements IAppCallback.DisplayDockedProgressBar
    End Sub

    ''' <summary>
    ''' The console keeps what it has shown.
    ''' </summary>
    Public Sub ReleaseDockedProgressBar(sender As Object, progress As ProgressClass) Implements IAppCallback.ReleaseDockedProgressBar
    End Sub

End Class
