Imports System.ComponentModel

''' <summary>
''' An artist of a media item: the artist's id (0 for one not in the artists list) and name.
''' </summary>
<DataContract>
Public Class ArtistInfo
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
    End Sub

    Public Sub New(artistId As Integer, artistName As String)
        Me.ArtistId = artistId
        Me.ArtistName = artistName
    End Sub

    ''' <summary>
    ''' A copy of another artist.
    ''' </summary>
    Public Sub New(other As ArtistInfo)
        Me.New(other.ArtistId, other.ArtistName)
        Verified = other.Verified
    End Sub

    Private _ArtistId As Integer
    <DataMember> Public Property ArtistId As Integer
        Get
            Return _ArtistId
        End Get
        Set(value As Integer)
            If _ArtistId = value Then Return
            _ArtistId = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ArtistId"))
        End Set
    End Property

    Private _ArtistName As String = ""
    <DataMember> Public Property ArtistName As String
        Get
            Return _ArtistName
        End Get
        Set(value As String)
            If _ArtistName = value Then Return
            _ArtistName = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ArtistName"))
        End Set
    End Property

    ''' <summary>
    ''' Above 0 when the name has been confirmed as one artist's (not to be split into several);
    ''' Nothing when not known.
    ''' </summary>
    <DataMember> Public Property Verified As Integer?

    Public Overrides Function ToString() As String
        Return ArtistName
    End Function

End Class
