''' <summary>
''' What a job reports through an IProgress(Of ProgressReason): Initialise (it starts), Update
''' (Progress has moved on) or Action (it has finished its action).
''' </summary>
Public Class ProgressReason

    Public Enum ReasonEnum
        Initialise
        Update
        Action
    End Enum

    Public Sub New(reason As ReasonEnum, progress As ProgressClass)
        Me.Reason = reason
        Me.Progress = progress
    End Sub

    Public ReadOnly Property Reason As ReasonEnum
    Public ReadOnly Property Progress As ProgressClass

End Class
