''' <summary>
''' A loop in an item's audio: the stretch from Start to End is played Repeats times before the
''' audio goes on past End.
''' </summary>
<DataContract>
Public Class MediaLoopTiming
    Inherits MediaTiming

    <DataMember> Public Property Repeats As Integer = 1

End Class
