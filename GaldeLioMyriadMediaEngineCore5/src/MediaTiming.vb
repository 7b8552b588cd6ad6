Imports System.ComponentModel

''' <summary>
''' A stretch of an item's audio, from Start to End (positions in the audio file), with a Middle
''' point inside it (the intro's).
''' </summary>
<DataContract>
<KnownType(GetType(MediaLoopTiming))>
Public Class MediaTiming
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
    End Sub

    Public Sub New(start As TimeSpan, [end] As TimeSpan)
        SetStartAndEnd(start, [end])
    End Sub

    Protected Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _Start As TimeSpan
    <DataMember> Public Property Start As TimeSpan
        Get
            Return _Start
        End Get
        Set(value As TimeSpan)
            If _Start = value Then Return
            _Start = value
            NotifyPropertyChanged("Start")
            NotifyPropertyChanged("Length")
        End Set
    End Property

    Private _End As TimeSpan
    <DataMember> Public Property [End] As TimeSpan
        Get
            Return _End
        End Get
        Set(value As TimeSpan)
            If _End = value Then Return
            _End = value
            NotifyPropertyChanged("End")
            NotifyPropertyChanged("Length")
        End Set
    End Property

    Private _Middle As TimeSpan
    <DataMember> Public Property Middle As TimeSpan
        Get
            Return _Middle
        End Get
        Set(value As TimeSpan)
            If _Middle = value Then Return
            _Middle = value
            NotifyPropertyChanged("Middle")
        End Set
    End Property

    ''' <summary>
    ''' For a timing made of other items' audio (a segment): the items its start, middle and end
    ''' are in; 0 for this item's own audio.
    ''' </summary>
    <DataMember> Public Property StartMediaId As Integer

    <DataMember> Public Property MiddleMediaId As Integer

    <DataMember> Public Property EndMediaId As Integer

    Public ReadOnly Property Duration As TimeSpan
        Get
            Return [End] - Start
        End Get
    End Property

    Public ReadOnly Property Length As TimeSpan
        Get
            Return Duration
        End Get
    End Property

    Public ReadOnly Property HasLength As Boolean
        Get
            Return [End] > Start
        End Get
    End Property

    Public Sub SetStartAndEnd(start As TimeSpan, [end] As TimeSpan)
        Me.Start = start
        Me.End = [end]
    End Sub

    Public Overrides Function ToString() As String
        Return $"{Start} to {[End]}"
    End Function

End Class
