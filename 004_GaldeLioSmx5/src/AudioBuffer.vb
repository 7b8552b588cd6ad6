''' <summary>
''' One block of output audio waiting for the device: one Integer per 16-bit stereo pair of each
''' output frame, with the source time it comes from and the loop pass it belongs to.
''' </summary>
<DebuggerDisplay("T: {Timestamp}, D: {Duration}")>
Friend Class AudioBuffer

    Public Property Data As Integer()
    Public Property Duration As TimeSpan
    Public Property Timestamp As TimeSpan
    ''' <summary>
    ''' The loop pass the audio was read in, or -1 outside any loop.
    ''' </summary>
    Public Property LoopIteration As Integer = -1
    ''' <summary>
    ''' The index of the loop the audio was read in, or -1 outside any loop.
    ''' </summary>
    Public Property LoopIndex As Integer = -1

    Public Sub New()
    End Sub

    Public Sub New(duration As TimeSpan, timestamp As TimeSpan, loopIteration As Integer, loopIndex As Integer, data As Integer())
        Me.Duration = duration
        Me.Timestamp = timestamp
        Me.LoopIteration = loopIteration
        Me.LoopIndex = loopIndex
        Me.Data = data
    End Sub

End Class
