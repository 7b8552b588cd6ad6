''' <summary>
''' A player's position and its audio levels (left, right; 0 to 1) at one moment.
''' </summary>
<DataContract>
Public Class PositionLevelChangedEventArgs

    <DataMember> Public Property PlayedTime As TimeSpan

    <DataMember> Public Property RemainingTime As TimeSpan

    <DataMember> Public Property OverallPercentPlayed As Double

    ''' <summary>
    ''' Per the class summary these are the left and right levels, each 0 to 1; the constructor
    ''' stores the array it is given.
    ''' </summary>
    <DataMember> Public Property Levels As Single()

    Public Sub New(playedTime As TimeSpan, remainingTime As TimeSpan, overallPercentPlayed As Double, levels As Single())
        Me.PlayedTime = playedTime
        Me.RemainingTime = remainingTime
        Me.OverallPercentPlayed = overallPercentPlayed
        Me.Levels = levels
    End Sub

    Public Overrides Function ToString() As String
        ' Levels is left out; the times use TimeSpan's default format and the percentage one
        ' decimal place, so an OverallPercentPlayed of 42.857 shows as 42.9%.
        Return $"{PlayedTime} played, {RemainingTime} left, {OverallPercentPlayed:0.0}%"
    End Function

End Class
