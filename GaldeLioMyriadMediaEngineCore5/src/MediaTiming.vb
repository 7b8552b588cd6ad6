''' <summary>
''' A stretch of an item's audio, from Start to End (positions in the audio file).
''' </summary>
<DataContract>
<KnownType(GetType(MediaLoopTiming))>
Public Class MediaTiming

    <DataMember> Public Property Start As TimeSpan

    <DataMember> Public Property [End] As TimeSpan

    Public ReadOnly Property Duration As TimeSpan
        Get
            Return [End] - Start
        End Get
    End Property

End Class
