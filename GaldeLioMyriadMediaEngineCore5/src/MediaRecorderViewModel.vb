Imports System.Windows.Input

''' <summary>
''' The user's commands on a recorder (the command parameter), for key bindings: close it,
''' dropping the recording, or close it and save the recording.
''' </summary>
Public NotInheritable Class MediaRecorderViewModel

    ''' <summary>
    ''' A command that acts on the MediaRecorderAudio given as its parameter.
    ''' </summary>
    Private Class RecorderCommand
        Implements ICommand

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Private ReadOnly _Action As Func(Of MediaRecorderAudio, Boolean)

        Public Sub New(action As Func(Of MediaRecorderAudio, Boolean))
            _Action = action
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return TypeOf parameter Is MediaRecorderAudio
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            If CanExecute(parameter) Then _Action(DirectCast(parameter, MediaRecorderAudio))
        End Sub

    End Class

    Public Shared ReadOnly Property CloseRecorderByUserCommand As ICommand = New RecorderCommand(Function(r) r.AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User))

    Public Shared ReadOnly Property CloseAndSaveRecorderByUserCommand As ICommand = New RecorderCommand(Function(r) r.CloseAndSaveRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User))

End Class
