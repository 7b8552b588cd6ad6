''' <summary>
''' Where a segue is heard from: the outgoing item plays from preRoll before its segue point (its
''' extro's start, else its end) and the incoming item starts at the segue point.
''' </summary>
Public Class SegueTiming

    Public Sub New(outLength As TimeSpan, outExtroStart As TimeSpan, preRoll As TimeSpan)
        SeguePoint = If(outExtroStart > TimeSpan.Zero AndAlso outExtroStart < outLength, outExtroStart, outLength)
        OutStartPosition = If(SeguePoint > preRoll, SeguePoint - preRoll, TimeSpan.Zero)
    End Sub

    Public ReadOnly Property SeguePoint As TimeSpan
    Public ReadOnly Property OutStartPosition As TimeSpan

    ''' <summary>
    ''' How long after the outgoing item starts the incoming one starts.
    ''' </summary>
    Public ReadOnly Property InStartDelay As TimeSpan
        Get
            Return SeguePoint - OutStartPosition
        End Get
    End Property

End Class
