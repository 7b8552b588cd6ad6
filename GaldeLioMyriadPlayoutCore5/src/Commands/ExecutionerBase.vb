Namespace Commands

    ''' <summary>
    ''' Runs one script for a processor. It is Queued when made, Running (or Executing) while the
    ''' script runs and Completed (or Complete) once Result holds the script's result; each change
    ''' is told by StatusChanged.
    ''' </summary>
    Public MustInherit Class ExecutionerBase

        ''' <summary>
        ''' Executing and Complete are other names for Running and Completed.
        ''' </summary>
        Public Enum StatusEnum
            Queued = 0
            Running = 1
            Completed = 2
            Executing = Running
            Complete = Completed
        End Enum

        Public Class StatusEventArgs
            Inherits EventArgs

            Public Sub New(status As StatusEnum)
                Me.Status = status
            End Sub

            Public ReadOnly Property Status As StatusEnum
        End Class

        Public Event StatusChanged(sender As ExecutionerBase, e As StatusEventArgs)

        Public MustOverride Property Processor As ProcessorBase

        ''' <summary>
        ''' Runs the script and gives its result. Only when setFinalResult is set does it also
        ''' publish it, as Result and then Status Completed; the script's inner runs (inline
        ''' sections, #if conditions) leave both alone.
        ''' </summary>
        Public MustOverride Function PerformCommandInternal(commandText As String, commandCaption As String, source As ProcessorBase.CommandSourceEnum, sourceReference As Integer, setFinalResult As Boolean) As PerformResult

        Private _Status As StatusEnum = StatusEnum.Queued
        Public Property Status As StatusEnum
            Get
                Return _Status
            End Get
            Set(value As StatusEnum)
                If _Status <> value Then
                    _Status = value
                    RaiseEvent StatusChanged(Me, New StatusEventArgs(value))
                End If
            End Set
        End Property

        Public Property Result As PerformResult

        ''' <summary>
        ''' Runs the script to its final result: on the thread pool when runInBackground is set
        ''' (returning at once), otherwise on the calling thread.
        ''' </summary>
        Public Sub DoCommand(runInBackground As Boolean, commandText As String, source As ProcessorBase.CommandSourceEnum, sourceReference As Integer)
            If runInBackground Then
                Task.Run(Sub() PerformCommandInternal(commandText, "", source, sourceReference, True))
            Else
                PerformCommandInternal(commandText, "", source, sourceReference, True)
            End If
        End Sub

    End Class

End Namespace
