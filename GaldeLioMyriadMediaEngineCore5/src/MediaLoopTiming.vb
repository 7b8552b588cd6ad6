''' <summary>
''' A loop in an item's audio: the stretch from Start to End is played Repeats times before the
''' audio goes on past End.
''' </summary>
<DataContract>
Public Class MediaLoopTiming
    Inherits MediaTiming

    <DataMember> Public Property Repeats As Integer = 1

    ''' <summary>
    ''' The loop's name, as the editor shows it.
    ''' </summary>
    <DataMember> Public Property Caption As String = ""

    ''' <summary>
    ''' An Optional loop may overlap other loops; the editor refuses overlapping Normal loops.
    ''' </summary>
    Public Enum ModeEnum
        Normal = 0
        [Optional] = 1
    End Enum

    <DataMember> Public Property Mode As ModeEnum

    ''' <summary>
    ''' Completing the loop jumps straight to its end rather than playing on to it.
    ''' </summary>
    <DataMember> Public Property JumpToEnd As Boolean

    Public Sub New()
    End Sub

    Public Sub New(start As TimeSpan, [end] As TimeSpan)
        MyBase.New(start, [end])
    End Sub

End Class
