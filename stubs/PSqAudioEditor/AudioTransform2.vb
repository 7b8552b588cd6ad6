' Stand-in for the ActiveX audio editor's helper object PSqAUDIOTRANSFORM2Lib.AudioTransform2 (not served
' here): the level conversion its callers use.

Namespace PSqAUDIOTRANSFORM2Lib

    Public Class AudioTransform2

        ''' <summary>
        ''' A level as a percentage of full scale, in dB below full scale (100 is 0 dB, 50 about -6 dB).
        ''' </summary>
        Public Function PercentToDB(percent As Single) As Single
            Return CSng(20 * Math.Log10(percent / 100))
        End Function

    End Class

End Namespace
