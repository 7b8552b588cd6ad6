Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' How a favourite is played.
''' </summary>
Public Class FavouritesPreferences

    ''' <summary>
    ''' PlayMediaSelection: played from the start. Mix: played over what is playing.
    ''' Audition: cued and played for listening. Loop: played round its loop.
    ''' </summary>
    Public Enum PlayModeEnum
        PlayMediaSelection
        Mix
        Audition
        [Loop]
    End Enum

End Class

''' <summary>
''' One favourite of a set: a media item on a numbered key.
''' </summary>
<DataContract>
Public Class FavouriteItemViewModel

#Region "Properties"

    ''' <summary>
    ''' The favourite's key number in its set, from 1.
    ''' </summary>
    <DataMember>
    Public Property Index As Integer

    ''' <summary>
    ''' The same number as Index (006 reads it under both names).
    ''' </summary>
    Public ReadOnly Property ListIndex As Integer
        Get
            Return Index
        End Get
    End Property

    <DataMember>
    Public Property MediaId As Integer

    ''' <summary>
    ''' The text on the favourite's key.
    ''' </summary>
    <DataMember>
    Public Property Caption As String = ""

#End Region

End Class

''' <summary>
''' A set of favourites, kept in an XML file of its own.
''' </summary>
<DataContract>
Public Class FavouritesSet

#Region "Fields"

    Private _MyriadDatabase As MyriadDatabase
    Private _FavouritesList As List(Of FavouriteItemViewModel)

#End Region

#Region "Constructors"

    Public Sub New(setsType As DbCoreShared.FavouritesTypeEnum, database As MyriadDatabase, stationId As Integer)
        Me.SetsType = setsType
        _MyriadDatabase = database
        Me.StationId = stationId
    End Sub

#End Region

#Region "Properties"

    <DataMember>
    Public Property Title As String = ""

    <DataMember>
    Public Property SetsType As DbCoreShared.FavouritesTypeEnum

    Public Property StationId As Integer

    ''' <summary>
    ''' The file the set was loaded from or saved to.
    ''' </summary>
    Public Property Filename As String = ""

    <DataMember>
    Public Property FavouritesList As List(Of FavouriteItemViewModel)
        Get
            If _FavouritesList Is Nothing Then _FavouritesList = New List(Of FavouriteItemViewModel)
            Return _FavouritesList
        End Get
        Set(value As List(Of FavouriteItemViewModel))
            _FavouritesList = value
        End Set
    End Property

#End Region

#Region "Load"

    ''' <summary>
    ''' Reads the set's title and favourites from the file; False when it can't be read.
    ''' </summary>
    Public Function LoadFromFile(filename As String) As Boolean
        EnterMethod2(DebugMode.Normal, filename)
        Try
            Dim loaded As FavouritesSet
            Using stream As New IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
                loaded = CType(New DataContractSerializer(GetType(FavouritesSet)).ReadObject(stream), FavouritesSet)
            End Using
            Title = loaded.Title
            FavouritesList = loaded.FavouritesList
            Me.Filename = filename
        Catch ex As Exception
            ReportError($"loading the favourites set '{filename}'", ex, True)
            ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try
        ExitMethod2(DebugMode.Normal, $"{FavouritesList.Count} favourites")
        Return True
    End Function

#End Region

End Class

''' <summary>
''' A set's entry in a list of sets.
''' </summary>
<DataContract>
Public Class FavouritesSetListItem
    <DataMember> Public Property Title As String = ""
    <DataMember> Public Property Filename As String = ""
End Class

''' <summary>
''' The sets of one type: the files in a folder.
''' </summary>
<DataContract>
Public Class FavouritesSetList

    <DataMember>
    Public Property SetsType As DbCoreShared.FavouritesTypeEnum

    <DataMember>
    Public Property Items As New List(Of FavouritesSetListItem)

    ''' <summary>
    ''' Lists the set files (*.xml) in the folder, by the titles in them.
    ''' </summary>
    Public Shared Function ReadFromFolder(setsType As DbCoreShared.FavouritesTypeEnum, folder As String) As FavouritesSetList
        Dim retval As New FavouritesSetList With {.SetsType = setsType}
        If String.IsNullOrEmpty(folder) OrElse Not IO.Directory.Exists(folder) Then Return retval
        For Each filename In IO.Directory.GetFiles(folder, "*.xml").OrderBy(Function(f) f)
            Dim s As New FavouritesSet(setsType, Nothing, 0)
            If s.LoadFromFile(filename) Then retval.Items.Add(New FavouritesSetListItem With {.Title = s.Title, .Filename = filename})
        Next
        Return retval
    End Function

End Class
