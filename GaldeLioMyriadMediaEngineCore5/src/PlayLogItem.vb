''' <summary>
''' A record that a player played an item: when it started and for how long it played.
''' </summary>
<DataContract>
Public Class PlayLogItem

    <DataMember> Public Property MediaId As Integer

    <DataMember> Public Property PlayerReference As Integer

    <DataMember> Public Property StartedUtc As DateTime

    <DataMember> Public Property PlayedDuration As TimeSpan

End Class
