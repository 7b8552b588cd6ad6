''' <summary>
''' One item a player can cue: its audio file and what it is.
''' </summary>
<DataContract>
Public Class MediaItem

    Public Enum ContentTypesEnum
        Audio = 0
        ''' <summary>
        ''' A stop point in a list: the list's next item is cued, not played.
        ''' </summary>
        Pause = 1
    End Enum

    <DataMember> Public Property MediaId As Integer

    <DataMember> Public Property ItemTitle As String = ""

    <DataMember> Public Property ContentType As ContentTypesEnum = ContentTypesEnum.Audio

    ''' <summary>
    ''' The audio file.
    ''' </summary>
    <DataMember> Public Property MediaLocation As String = ""

    <DataMember> Public Property Loops As New List(Of MediaLoopTiming)

    Public Overrides Function ToString() As String
        Return $"{MediaId} '{ItemTitle}' ({ContentType})"
    End Function

End Class
