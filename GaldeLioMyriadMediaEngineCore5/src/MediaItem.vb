Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices

''' <summary>
''' One item a player can cue: its audio file, what it is, and its timings: the audio played
''' (MediaLength), the intro, hook and extro, and its loops.
''' </summary>
<DataContract>
Public Class MediaItem
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The title, artists, type, content type, a timing or the loops were replaced.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' A field of Copyright has changed.
    ''' </summary>
    Public Event CopyrightPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

    ''' <summary>
    ''' CustomFields was replaced.
    ''' </summary>
    Public Event CustomFieldsPropertyChanged(sender As Object, e As NotifyCollectionChangedEventArgs)

    Private Sub SetValue(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional name As String = "")
        If Equals(field, value) Then Return
        field = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public Enum ContentTypesEnum
        Audio = 0
        ''' <summary>
        ''' A stop point in a list: the list's next item is cued, not played.
        ''' </summary>
        Pause = 1
        Music = 2
        Speech = 3
        Voicetrack = 4
        Group = 5
        Command = 6
        ''' <summary>
        ''' The audio content type (Audio) under the name the media reports use.
        ''' </summary>
        MusicTrak = Audio
        ''' <summary>
        ''' Adverts: a spot and its live, referral and promotion kinds, and a recorded insert.
        ''' </summary>
        Spot = 8
        LiveSpot = 9
        ReferralSpot = 10
        PromoSpot = 11
        RecordedInsert = 12
        ''' <summary>
        ''' A song's hook, timed from its related song (a NonSmartHook likewise, but cut by hand).
        ''' </summary>
        Hook = 13
        NonSmartHook = 14
        SongSweeper = 15
        Imaging = 16
        Other = 17
    End Enum

    ''' <summary>
    ''' How much of an item the database reads or writes with it.
    ''' </summary>
    Public Enum AdditionalInfoEnum
        None = 0
        All = -1
    End Enum

    ''' <summary>
    ''' The state of an item whose id is held (MyriadMedia.ReserveItem) while it is made:
    ''' Incomplete, not yet whole; Imported, made by an import.
    ''' </summary>
    <Flags>
    Public Enum ItemStatusFlags
        None = 0
        Incomplete = 1
        Imported = 2
    End Enum

    ''' <summary>
    ''' The RIFF chunk in which WriteToFile keeps the item in its WAV file.
    ''' </summary>
    Private Const ItemChunkId As String = "glmi"

    ''' <summary>
    ''' A property of one of the item's timings (MediaLength, Intro, Hook, Extro) has changed.
    ''' </summary>
    Public Event MediaTimingPropertyChangedEvent(sender As MediaTiming, e As PropertyChangedEventArgs)

    ''' <summary>
    ''' A note was added to or removed from Notes.
    ''' </summary>
    Public Event NotesPropertyChanged(sender As Object, e As NotifyCollectionChangedEventArgs)

    Public Sub New()
        MediaLength = New MediaTiming
        Intro = New MediaTiming
        Hook = New MediaTiming
        Extro = New MediaTiming
        Copyright = New MediaCopyright
    End Sub

    Public Sub New(mediaId As Integer)
        Me.New()
        Me.MediaId = mediaId
    End Sub

    ''' <summary>
    ''' An item whose audio, totalLength long, is played whole.
    ''' </summary>
    Public Sub New(mediaId As Integer, itemTitle As String, totalLength As TimeSpan)
        Me.New()
        Me.MediaId = mediaId
        Me.ItemTitle = itemTitle
        Me.TotalLength = totalLength
        MediaLength.SetStartAndEnd(TimeSpan.Zero, totalLength)
    End Sub

    <DataMember> Public Property MediaId As Integer

    Private _ItemTitle As String = ""
    <DataMember> Public Property ItemTitle As String
        Get
            Return _ItemTitle
        End Get
        Set(value As String)
            SetValue(_ItemTitle, value)
        End Set
    End Property

    <DataMember> Public Property ItemDescription As String = ""

    Private _ContentType As ContentTypesEnum = ContentTypesEnum.Audio
    <DataMember> Public Property ContentType As ContentTypesEnum
        Get
            Return _ContentType
        End Get
        Set(value As ContentTypesEnum)
            SetValue(_ContentType, value)
        End Set
    End Property

    ''' <summary>
    ''' The audio file.
    ''' </summary>
    <DataMember> Public Property MediaLocation As String = ""

    ''' <summary>
    ''' The format of the audio file, as the item was recorded or imported.
    ''' </summary>
    <DataMember> Public Property AudioFormat As New Multimedia5.AudioFormat

    ''' <summary>
    ''' The length of the whole audio file.
    ''' </summary>
    <DataMember> Public Property TotalLength As TimeSpan

    Private _MediaLength As MediaTiming
    ''' <summary>
    ''' The audio played: from MediaLength.Start to MediaLength.End.
    ''' </summary>
    <DataMember> Public Property MediaLength As MediaTiming
        Get
            Return _MediaLength
        End Get
        Set(value As MediaTiming)
            WatchTiming(_MediaLength, value)
            SetValue(_MediaLength, value)
        End Set
    End Property

    Private _Intro As MediaTiming
    ''' <summary>
    ''' The intro, up to the vocal; Middle is a point within it.
    ''' </summary>
    <DataMember> Public Property Intro As MediaTiming
        Get
            Return _Intro
        End Get
        Set(value As MediaTiming)
            WatchTiming(_Intro, value)
            SetValue(_Intro, value)
        End Set
    End Property

    Private _Hook As MediaTiming
    <DataMember> Public Property Hook As MediaTiming
        Get
            Return _Hook
        End Get
        Set(value As MediaTiming)
            WatchTiming(_Hook, value)
            SetValue(_Hook, value)
        End Set
    End Property

    Private _Extro As MediaTiming
    ''' <summary>
    ''' The ending, from which the next item may start.
    ''' </summary>
    <DataMember> Public Property Extro As MediaTiming
        Get
            Return _Extro
        End Get
        Set(value As MediaTiming)
            WatchTiming(_Extro, value)
            SetValue(_Extro, value)
        End Set
    End Property

    Private _Loops As List(Of MediaLoopTiming) = New List(Of MediaLoopTiming)
    <DataMember> Public Property Loops As List(Of MediaLoopTiming)
        Get
            Return _Loops
        End Get
        Set(value As List(Of MediaLoopTiming))
            SetValue(_Loops, value)
        End Set
    End Property

    ''' <summary>
    ''' Set for an item (a recording) that is to be deleted.
    ''' </summary>
    <DataMember> Public Property MarkForDelete As Boolean

    ''' <summary>
    ''' The item's custom fields, by field number (from 1).
    ''' </summary>
    Private _CustomFields As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
    <DataMember> Public Property CustomFields As Dictionary(Of Integer, String)
        Get
            Return _CustomFields
        End Get
        Set(value As Dictionary(Of Integer, String))
            _CustomFields = value
            RaiseEvent CustomFieldsPropertyChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        End Set
    End Property

    ''' <summary>
    ''' When the item may be scheduled, by station id (0 for every station).
    ''' </summary>
    <DataMember> Public Property ItemScheduling As New Dictionary(Of Integer, MediaItemScheduling)

    ''' <summary>
    ''' The positions of the item's timing points (MediaItemTimingPointsEnum, loop n at
    ''' Loop00Start + n), as CreateMarkersFromTiming sets them for the editor's waveform.
    ''' </summary>
    <DataMember> Public Property Markers As New SortedDictionary(Of Integer, TimeSpan)

    ''' <summary>
    ''' The item's attributes (its categories and the like), each as station family id (0 for every
    ''' station), attribute type and value.
    ''' </summary>
    <DataMember> Public Property Attributes As New List(Of Integer())

    ''' <summary>
    ''' What the item is: a MyriadDatabaseCore5.MediaItemTypes value (song, link and so on).
    ''' </summary>
    Private _ItemType As Integer
    <DataMember> Public Property ItemType As Integer
        Get
            Return _ItemType
        End Get
        Set(value As Integer)
            SetValue(_ItemType, value)
        End Set
    End Property

    ''' <summary>
    ''' Set for a sweeper, whose ids come from the sweepers' media ranges.
    ''' </summary>
    <DataMember> Public Property IsSweeper As Boolean

    Private _Artists As List(Of ArtistInfo) = New List(Of ArtistInfo)
    <DataMember> Public Property Artists As List(Of ArtistInfo)
        Get
            Return _Artists
        End Get
        Set(value As List(Of ArtistInfo))
            SetValue(_Artists, value)
        End Set
    End Property

    ''' <summary>
    ''' Adds an artist after those the item has.
    ''' </summary>
    Public Sub AddArtist(artistId As Integer, artistName As String)
        Artists.Add(New ArtistInfo(artistId, artistName))
    End Sub

    ''' <summary>
    ''' The artists' names, as one line.
    ''' </summary>
    Public ReadOnly Property ArtistNames As String
        Get
            Return String.Join(" / ", Artists.Select(Function(a) a.ArtistName))
        End Get
    End Property

    <DataMember> Public Property AlbumTitle As String = ""

    ''' <summary>
    ''' The year the recording was first released; Nothing when it is not known.
    ''' </summary>
    <DataMember> Public Property FirstReleaseYear As Short?

    ''' <summary>
    ''' The item's own identity, which stays with it whatever its media id.
    ''' </summary>
    <DataMember> Public Property Guid As Guid

    ''' <summary>
    ''' When the item was made and last changed; Nothing when not known.
    ''' </summary>
    <DataMember> Public Property CreatedDateTime As Date?
    <DataMember> Public Property LastModifiedDateTime As Date?

    ''' <summary>
    ''' When the item may first and last be played, and when it is to be deleted; Nothing for no
    ''' such date.
    ''' </summary>
    <DataMember> Public Property StartDateTime As Date?
    <DataMember> Public Property EndDateTime As Date?
    <DataMember> Public Property DeleteDateTime As Date?

    ''' <summary>
    ''' The content type items are compared by when they are put together in one list: the
    ''' item's ContentType.
    ''' </summary>
    Public ReadOnly Property EffectiveContentType As ContentTypesEnum
        Get
            Return ContentType
        End Get
    End Property

    ''' <summary>
    ''' The item's images (the database reads them from the media folder).
    ''' </summary>
    <DataMember> Public Property ImageLocations As New List(Of MediaImage)

    ''' <summary>
    ''' Sets the item's images to those given.
    ''' </summary>
    Public Sub SetImageLocations(images As List(Of MediaImage))
        ImageLocations = images
    End Sub

    Private _Copyright As MediaCopyright

    Private Sub CopyrightChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent CopyrightPropertyChanged(sender, e)
    End Sub

    <DataMember> Public Property Copyright As MediaCopyright
        Get
            Return _Copyright
        End Get
        Set(value As MediaCopyright)
            If _Copyright IsNot Nothing Then RemoveHandler _Copyright.PropertyChanged, AddressOf CopyrightChanged
            _Copyright = value
            If value IsNot Nothing Then AddHandler value.PropertyChanged, AddressOf CopyrightChanged
        End Set
    End Property

    Private _Notes As ObservableCollection(Of MediaNote)
    ''' <summary>
    ''' The item's notes; adding or removing one raises NotesPropertyChanged.
    ''' </summary>
    <DataMember> Public Property Notes As ObservableCollection(Of MediaNote)
        Get
            If _Notes Is Nothing Then Me.Notes = New ObservableCollection(Of MediaNote)
            Return _Notes
        End Get
        Set(value As ObservableCollection(Of MediaNote))
            If _Notes IsNot Nothing Then RemoveHandler _Notes.CollectionChanged, AddressOf NotesChanged
            _Notes = value
            If value IsNot Nothing Then AddHandler value.CollectionChanged, AddressOf NotesChanged
        End Set
    End Property

    Private Sub NotesChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        RaiseEvent NotesPropertyChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Set when the item is shown in its own colours (BackColor, TextColor) rather than the
    ''' defaults.
    ''' </summary>
    <DataMember> Public Property UseCustomColors As Boolean

    Private _BackColor As String = ""
    ''' <summary>
    ''' The item's background colour as "#AARRGGBB" ("" for none). A colour given (a WPF Color,
    ''' whose text is that form, or an ARGB Integer) is kept as that text, so that this library
    ''' needs no WPF.
    ''' </summary>
    <DataMember> Public Property BackColor As Object
        Get
            Return _BackColor
        End Get
        Set(value As Object)
            _BackColor = ColorText(value)
        End Set
    End Property

    Private _TextColor As String = ""
    ''' <summary>
    ''' The item's text colour, kept as BackColor is.
    ''' </summary>
    <DataMember> Public Property TextColor As Object
        Get
            Return _TextColor
        End Get
        Set(value As Object)
            _TextColor = ColorText(value)
        End Set
    End Property

    ''' <summary>
    ''' A colour as "#AARRGGBB": an ARGB Integer formatted so, anything else (a WPF Color, text) as
    ''' its text; "" for Nothing.
    ''' </summary>
    Private Shared Function ColorText(value As Object) As String
        If value Is Nothing Then Return ""
        If TypeOf value Is Integer Then Return "#" & CInt(value).ToString("X8")
        Return value.ToString()
    End Function

    ''' <summary>
    ''' The colours items are shown in without their own, as the application's skin sets them
    ''' (WPF Colors, kept as given); Nothing until it does.
    ''' </summary>
    Public Shared Property DefaultBackColor As Object

    Public Shared Property DefaultTextColor As Object

    ''' <summary>
    ''' The first value of an attribute type for a station family, or 0 when there is none.
    ''' </summary>
    Public Function GetFirstAttribute(stationId As Integer, attributeType As Integer) As Integer
        Dim found = Attributes.FirstOrDefault(Function(a) a(0) = stationId AndAlso a(1) = attributeType)
        Return If(found Is Nothing, 0, found(2))
    End Function

    ''' <summary>
    ''' Sets the first value of an attribute type for a station family; 0 removes it.
    ''' </summary>
    Public Sub SetFirstAttribute(stationId As Integer, attributeType As Integer, value As Integer)
        Dim index = Attributes.FindIndex(Function(a) a(0) = stationId AndAlso a(1) = attributeType)
        If index >= 0 Then Attributes.RemoveAt(index)
        If value <> 0 Then Attributes.Insert(Math.Max(index, 0), {stationId, attributeType, value})
    End Sub

    Public ReadOnly Property HasLength As Boolean
        Get
            Return MediaLength.HasLength
        End Get
    End Property

    Public ReadOnly Property HasLoops As Boolean
        Get
            Return Loops.Count > 0
        End Get
    End Property

#Region "Timings"

    Private Sub WatchTiming(oldTiming As MediaTiming, newTiming As MediaTiming)
        If oldTiming IsNot Nothing Then RemoveHandler oldTiming.PropertyChanged, AddressOf TimingPropertyChanged
        If newTiming IsNot Nothing Then AddHandler newTiming.PropertyChanged, AddressOf TimingPropertyChanged
    End Sub

    Private Sub TimingPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent MediaTimingPropertyChangedEvent(DirectCast(sender, MediaTiming), e)
    End Sub

    ''' <summary>
    ''' Keeps the timings inside the audio: MediaLength within TotalLength, the intro, hook,
    ''' extro and loops within MediaLength, the intro's middle within the intro.
    ''' </summary>
    Public Sub CheckTimings()
        If TotalLength > TimeSpan.Zero Then MediaLength.SetStartAndEnd(Clamp(MediaLength.Start, TimeSpan.Zero, TotalLength), Clamp(MediaLength.End, TimeSpan.Zero, TotalLength))
        If MediaLength.End < MediaLength.Start Then MediaLength.End = MediaLength.Start
        For Each timing In {Intro, Hook, Extro}.Concat(Loops)
            timing.SetStartAndEnd(Clamp(timing.Start, MediaLength.Start, MediaLength.End), Clamp(timing.End, MediaLength.Start, MediaLength.End))
            If timing.End < timing.Start Then timing.End = timing.Start
        Next
        If Intro.Middle <> TimeSpan.Zero Then Intro.Middle = Clamp(Intro.Middle, Intro.Start, Intro.End)
    End Sub

    Private Shared Function Clamp(value As TimeSpan, low As TimeSpan, high As TimeSpan) As TimeSpan
        Return If(value < low, low, If(value > high, high, value))
    End Function

    ''' <summary>
    ''' Sets Markers from the timings: the start of the audio, the intro's start and middle, the
    ''' hook's and extro's starts, and the loops' starts.
    ''' </summary>
    Public Sub CreateMarkersFromTiming()
        Markers.Clear()
        Markers(MediaItemTimingPointsEnum.MediaLength) = MediaLength.Start
        If Intro.HasLength Then
            Markers(MediaItemTimingPointsEnum.IntroStart) = Intro.Start
            If Intro.Middle > Intro.Start Then Markers(MediaItemTimingPointsEnum.IntroMiddle) = Intro.Middle
        End If
        If Hook.HasLength Then Markers(MediaItemTimingPointsEnum.HookStart) = Hook.Start
        If Extro.HasLength Then Markers(MediaItemTimingPointsEnum.ExtroStart) = Extro.Start
        UpdateLoopMarkers()
    End Sub

    ''' <summary>
    ''' Sets the loops' markers afresh, after loops were added or removed.
    ''' </summary>
    Public Sub UpdateLoopMarkers()
        For Each key In Markers.Keys.Where(Function(k) k >= MediaItemTimingPointsEnum.Loop00Start).ToList()
            Markers.Remove(key)
        Next
        For i = 0 To Loops.Count - 1
            Markers(MediaItemTimingPointsEnum.Loop00Start + i) = Loops(i).Start
        Next
    End Sub

#End Region

    ''' <summary>
    ''' The title and artist shown in place of ItemTitle and ArtistNames, when not empty.
    ''' </summary>
    <DataMember> Public Property DisplayAs As String = ""
    <DataMember> Public Property DisplayBy As String = ""
    <DataMember> Public Property ItemSubTitle As String = ""

    ''' <summary>
    ''' The command a Command item carries out.
    ''' </summary>
    <DataMember> Public Property CommandText As String = ""

    <DataMember> Public Property IngestCategoryName As String = ""

    ''' <summary>
    ''' Set once the item has been written to (or read from) the database.
    ''' </summary>
    <DataMember> Public Property SavedInDatabase As Boolean

    Public Enum ContentExistsEnum
        Unknown = 0
        NotFound = 1
        Yes = 2
    End Enum

    Private _ContentExists As ContentExistsEnum
    ''' <summary>
    ''' Whether the item's audio exists: as set, else whether MediaLocation is a file.
    ''' </summary>
    Public Property ContentExists As ContentExistsEnum
        Get
            If _ContentExists <> ContentExistsEnum.Unknown Then Return _ContentExists
            Return If(File.Exists(MediaLocation), ContentExistsEnum.Yes, ContentExistsEnum.NotFound)
        End Get
        Set(value As ContentExistsEnum)
            _ContentExists = value
        End Set
    End Property

    ''' <summary>
    ''' The items a list (or an item made from others) plays, and the one it plays next (-1: none).
    ''' </summary>
    <DataMember> Public Property RelatedMediaItems As New List(Of MediaItem)
    <DataMember> Public Property SelectedRelatedMediaItemIndex As Integer = -1

    ''' <summary>
    ''' Takes the length and timings of the selected related item.
    ''' </summary>
    Public Sub UpdateTimingFromRelated()
        If SelectedRelatedMediaItemIndex < 0 OrElse SelectedRelatedMediaItemIndex >= RelatedMediaItems.Count Then Return
        Dim related = RelatedMediaItems(SelectedRelatedMediaItemIndex).DeepCopy()
        TotalLength = related.TotalLength
        MediaLength = related.MediaLength
        Intro = related.Intro
        Hook = related.Hook
        Extro = related.Extro
    End Sub

    ''' <summary>
    ''' The text with the item's tags ({MediaId}, {Title}, {Artist}, {Album}, {ISRC}) replaced by
    ''' its values, escaped for a web address.
    ''' </summary>
    Public Function ProcessTags(text As String) As String
        Dim tags = {"{MediaId}", MediaId.ToString(), "{Title}", ItemTitle, "{Artist}", ArtistNames, "{Album}", AlbumTitle, "{ISRC}", Copyright?.ISRC}
        For i = 0 To tags.Length - 1 Step 2
            text = text.Replace(tags(i), Uri.EscapeDataString(If(tags(i + 1), "")))
        Next
        Return text
    End Function

#Region "Files"

    ''' <summary>
    ''' Makes this the item of an audio file: its location and length and, when WriteToFile
    ''' kept an item in it, that item's information and timings. Without one, the whole audio is
    ''' played. False (and the reason in the debug log, or shown unless silentMode) when the file
    ''' can't be read.
    ''' </summary>
    Public Function ReadFromFile(fileName As String, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, fileName)
        Try
            Dim stored = ReadItemChunk(fileName)
            If stored IsNot Nothing Then
                For Each member In GetType(MediaItem).GetProperties().Where(Function(p) p.IsDefined(GetType(DataMemberAttribute), False))
                    member.SetValue(Me, member.GetValue(stored))
                Next
            End If
            MediaLocation = fileName
            TotalLength = Multimedia5.ReadAudioFileLength(fileName)
            If stored Is Nothing Then MediaLength.SetStartAndEnd(TimeSpan.Zero, TotalLength)
            ___BRDebug.ExitMethod2(DebugMode.Normal, If(stored Is Nothing, "audio only", "with item"))
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"reading the media item from '{fileName}'", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keeps the item (information and timings) in its WAV file, in a RIFF chunk of its own that
    ''' players skip, replacing one written before.
    ''' </summary>
    Public Function WriteToFile(fileName As String, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, fileName)
        Try
            Dim xml As Byte()
            Using buffer As New MemoryStream
                Call New DataContractSerializer(GetType(MediaItem)).WriteObject(buffer, Me)
                xml = buffer.ToArray()
            End Using
            Using stream As New FileStream(fileName, FileMode.Open, FileAccess.ReadWrite)
                Dim chunk = FindChunks(stream).FirstOrDefault(Function(c) c.Id = ItemChunkId)
                If chunk IsNot Nothing Then
                    If chunk.Offset + 8 + chunk.Size + (chunk.Size And 1) >= stream.Length Then
                        stream.SetLength(chunk.Offset)
                    Else
                        ' An earlier item chunk within the file is left as JUNK, which readers skip.
                        stream.Position = chunk.Offset
                        stream.Write(Text.Encoding.ASCII.GetBytes("JUNK"), 0, 4)
                    End If
                End If
                stream.Position = stream.Length
                Using writer As New BinaryWriter(stream, Text.Encoding.ASCII, True)
                    writer.Write(Text.Encoding.ASCII.GetBytes(ItemChunkId))
                    writer.Write(xml.Length)
                    writer.Write(xml)
                    If (xml.Length And 1) = 1 Then writer.Write(CByte(0))
                    writer.Seek(4, SeekOrigin.Begin)
                    writer.Write(CInt(stream.Length - 8))
                End Using
            End Using
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"writing the media item into '{fileName}'", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try
    End Function

    Private Class RiffChunk
        Public Property Id As String
        Public Property Offset As Long
        Public Property Size As Long
    End Class

    ''' <summary>
    ''' The chunks of a RIFF file; none when it isn't one.
    ''' </summary>
    Private Shared Function FindChunks(stream As Stream) As List(Of RiffChunk)
        Dim result As New List(Of RiffChunk)
        Dim reader As New BinaryReader(stream, Text.Encoding.ASCII, True)
        stream.Position = 0
        If stream.Length < 12 OrElse New String(reader.ReadChars(4)) <> "RIFF" Then Return result
        stream.Position = 12
        Do While stream.Position + 8 <= stream.Length
            Dim chunk As New RiffChunk With {.Offset = stream.Position, .Id = New String(reader.ReadChars(4)), .Size = reader.ReadUInt32()}
            result.Add(chunk)
            stream.Position = chunk.Offset + 8 + chunk.Size + (chunk.Size And 1)
        Loop
        Return result
    End Function

    Private Shared Function ReadItemChunk(fileName As String) As MediaItem
        Using stream = File.OpenRead(fileName)
            Dim chunk = FindChunks(stream).FirstOrDefault(Function(c) c.Id = ItemChunkId)
            If chunk Is Nothing Then Return Nothing
            stream.Position = chunk.Offset + 8
            Dim xml(CInt(chunk.Size) - 1) As Byte
            stream.Read(xml, 0, xml.Length)
            Using buffer As New MemoryStream(xml)
                Return DirectCast(New DataContractSerializer(GetType(MediaItem)).ReadObject(buffer), MediaItem)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A copy sharing nothing with this item.
    ''' </summary>
    Public Function DeepCopy() As MediaItem
        Dim serializer As New DataContractSerializer(GetType(MediaItem))
        Using buffer As New MemoryStream
            serializer.WriteObject(buffer, Me)
            buffer.Position = 0
            Return DirectCast(serializer.ReadObject(buffer), MediaItem)
        End Using
    End Function

#End Region

    ''' <summary>
    ''' The item in a few words, for messages: its id and title.
    ''' </summary>
    Public ReadOnly Property Summary As String
        Get
            Return $"{MediaId} '{ItemTitle}'"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return $"{MediaId} '{ItemTitle}' ({ContentType})"
    End Function

End Class
