Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' A media item's copyright information, for the copyright (royalty) reports: the work's title and
''' the people and bodies behind it, four fields of the station's own, and the music and total
''' durations to report when they are not the item's own length (zero: not overridden).
''' </summary>
<DataContract>
Public Class MediaCopyright
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only by SetValue, and only when the stored value actually changes; the name passed is
    ''' the property's own name.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' Not initialised where declared: the serializer creates the object without running initialisers.
    Private _Values As Dictionary(Of String, Object)

    ''' <summary>
    ''' Looks the value up under the calling property's name, which CallerMemberName supplies. A
    ''' property that was never set, including on an object whose dictionary is still Nothing, reads
    ''' as defaultValue.
    ''' </summary>
    Private Function GetValue(Of T)(defaultValue As T, <CallerMemberName> Optional name As String = "") As T
        Dim value As Object = Nothing
        ' Each key is written only by the setter of the property with that name, so the stored
        ' object is always of that property's type and DirectCast does not fail.
        Return If(_Values IsNot Nothing AndAlso _Values.TryGetValue(name, value), DirectCast(value, T), defaultValue)
    End Function

    Private Sub SetValue(value As Object, <CallerMemberName> Optional name As String = "")
        ' The current value is read with Nothing as its default, so an unset property compares as
        ' Nothing. Setting it to "" therefore still stores "" and raises PropertyChanged, even
        ' though the getter already returned "". Boxed TimeSpans compare by value, so setting an
        ' equal duration returns here.
        If Equals(GetValue(Of Object)(Nothing, name), value) Then Return
        ' Created on first store, because the field is not initialised at its declaration.
        If _Values Is Nothing Then _Values = New Dictionary(Of String, Object)
        _Values(name) = value
        ' Raised after the store, so a handler that reads the property sees the new value.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    <DataMember> Public Property CopyrightTitle As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property Performer As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property Composer As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property Lyricist As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property Publisher As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property Promoter As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property RecordLabel As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property RecordingNumber As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property ISRC As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property License As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property PRS As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property Address As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Custom1 to Custom4 are the station's own four fields, stored and defaulted like the others.
    ''' </summary>
    <DataMember> Public Property Custom1 As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property Custom2 As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property Custom3 As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property Custom4 As String
        Get
            Return GetValue("")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Stored boxed as Object and unboxed by GetValue. An unset duration reads as TimeSpan.Zero,
    ''' meaning the item's own length is reported.
    ''' </summary>
    <DataMember> Public Property MusicDuration As TimeSpan
        Get
            Return GetValue(TimeSpan.Zero)
        End Get
        Set(value As TimeSpan)
            SetValue(value)
        End Set
    End Property
    <DataMember> Public Property TotalDuration As TimeSpan
        Get
            Return GetValue(TimeSpan.Zero)
        End Get
        Set(value As TimeSpan)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Only a positive duration counts as an override. For example, 00:03:30 gives True, while
    ''' zero, an unset value or a negative one gives False.
    ''' </summary>
    Public ReadOnly Property HasMusicDurationOverride As Boolean
        Get
            Return MusicDuration > TimeSpan.Zero
        End Get
    End Property

    ''' <summary>
    ''' Same rule as HasMusicDurationOverride, applied to TotalDuration.
    ''' </summary>
    Public ReadOnly Property HasTotalDurationOverride As Boolean
        Get
            Return TotalDuration > TimeSpan.Zero
        End Get
    End Property

End Class
