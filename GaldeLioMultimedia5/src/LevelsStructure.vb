''' <summary>
''' The audio levels of the left and right channels at one moment.
''' </summary>
Public Structure LevelsStructure

    Public Sub New(left As Double, right As Double)
        Me.Left = left
        Me.Right = right
    End Sub

    Public ReadOnly Property Left As Double

    Public ReadOnly Property Right As Double

End Structure
