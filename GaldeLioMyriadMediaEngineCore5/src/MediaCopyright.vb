''' <summary>
''' A media item's copyright information, for the copyright (royalty) reports: the work's title and
''' the people and bodies behind it, four fields of the station's own, and the music and total
''' durations to report when they are not the item's own length (zero: not overridden).
''' </summary>
<DataContract>
Public Class MediaCopyright

    <DataMember> Public Property CopyrightTitle As String = ""
    <DataMember> Public Property Performer As String = ""
    <DataMember> Public Property Composer As String = ""
    <DataMember> Public Property Lyricist As String = ""
    <DataMember> Public Property Publisher As String = ""
    <DataMember> Public Property Promoter As String = ""
    <DataMember> Public Property RecordLabel As String = ""
    <DataMember> Public Property RecordingNumber As String = ""
    <DataMember> Public Property ISRC As String = ""
    <DataMember> Public Property License As String = ""
    <DataMember> Public Property PRS As String = ""
    <DataMember> Public Property Address As String = ""
    <DataMember> Public Property Custom1 As String = ""
    <DataMember> Public Property Custom2 As String = ""
    <DataMember> Public Property Custom3 As String = ""
    <DataMember> Public Property Custom4 As String = ""
    <DataMember> Public Property MusicDuration As TimeSpan
    <DataMember> Public Property TotalDuration As TimeSpan

    Public ReadOnly Property HasMusicDurationOverride As Boolean
        Get
            Return MusicDuration > TimeSpan.Zero
        End Get
    End Property

    Public ReadOnly Property HasTotalDurationOverride As Boolean
        Get
            Return TotalDuration > TimeSpan.Zero
        End Get
    End Property

End Class
