Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Multimedia5
Imports Prism.Commands

''' <summary>
''' The media items a media tile shows: the items found by a search of the library, or a page of
''' ids, as FilteredDisplayItems.
''' </summary>
Public Class MediaLibraryViewModel

    ''' <summary>
    ''' A search: titles holding SearchText over all ids; in AdvancedMode over FromMediaId to
    ''' ToMediaId (0: the highest id), SearchText optional, and with TimingDiscrepancy only the
    ''' music items whose length is not their audio file's.
    ''' </summary>
    Public Class MediaSearchParams
        Public Property SearchText As String = ""
        Public Property AdvancedMode As Boolean
        Public Property FromMediaId As Integer = 1
        Public Property ToMediaId As Integer
        Public Property TimingDiscrepancy As Boolean
    End Class

    Private _SearchMediaCommand As DelegateCommand

    Public Property MyriadDatabaseBasic As MyriadDatabaseBase
    Public Property StationId As Integer
    ''' <summary>
    ''' The list shows the items' extra columns (length, file).
    ''' </summary>
    Public Property ShowExtraFields As Boolean
    Public Property IsBusy As Boolean
    Public ReadOnly Property DidSearchForTimingDiscrepancy As Boolean
    Public ReadOnly Property SearchMediaParams As New MediaSearchParams
    Public ReadOnly Property FilteredDisplayItems As New ObservableCollection(Of MediaItemViewModel)

    Public ReadOnly Property MyriadMedia As MyriadMedia
        Get
            Return TryCast(MyriadDatabaseBasic, MyriadDatabase)?.Media
        End Get
    End Property

    Public ReadOnly Property SearchMediaCommand As DelegateCommand
        Get
            If _SearchMediaCommand Is Nothing Then _SearchMediaCommand = New DelegateCommand(AddressOf Search, Function() MyriadMedia IsNot Nothing AndAlso Not IsBusy AndAlso (SearchMediaParams.AdvancedMode OrElse SearchMediaParams.SearchText.Trim() <> ""))
            Return _SearchMediaCommand
        End Get
    End Property

    ''' <summary>
    ''' Shows the items the search finds (none when the ids can't be read).
    ''' </summary>
    Public Sub Search()
        Dim p = SearchMediaParams
        Dim filter As String = ""
        Dim parameters As New List(Of SqlParameter)
        If p.SearchText.Trim() <> "" Then
            filter = " AND [ItemTitle] LIKE @SearchText"
            parameters.Add(New SqlParameter("@SearchText", "%" & p.SearchText.Trim() & "%"))
        End If
        Dim maxId As Integer = DirectCast(MyriadDatabaseBasic, MyriadDatabase).MaxMediaId
        Dim toId As Integer = If(p.AdvancedMode AndAlso p.ToMediaId > 0, p.ToMediaId, maxId)
        Dim timing As Boolean = p.AdvancedMode AndAlso p.TimingDiscrepancy
        Show(MyriadMedia.ReadIdsInUse(If(p.AdvancedMode, p.FromMediaId, 1), toId, False, filter, parameters, True), timing)
        _DidSearchForTimingDiscrepancy = timing
    End Sub

    ''' <summary>
    ''' Shows the items from fromMediaId to toMediaId.
    ''' </summary>
    Public Sub ShowRange(fromMediaId As Integer, toMediaId As Integer)
        Show(MyriadMedia?.ReadIdsInUse(fromMediaId, toMediaId, False, True), False)
        _DidSearchForTimingDiscrepancy = False
    End Sub

    Private Sub Show(ids As List(Of Integer), timingDiscrepancy As Boolean)
        FilteredDisplayItems.Clear()
        For Each id In If(ids, New List(Of Integer))
            Dim item As MediaItem = MyriadMedia.ReadItem(id)
            If item Is Nothing OrElse (timingDiscrepancy AndAlso Not HasTimingDiscrepancy(item)) Then Continue For
            Dim vm As New MediaItemViewModel(item)
            DbCoreShared.SetMediaItemViewModelFromDatabase(vm, MyriadDatabaseBasic, StationId)
            FilteredDisplayItems.Add(vm)
        Next
    End Sub

    ''' <summary>
    ''' A music item whose length is more than 10 ms from its audio file's (that can be read).
    ''' </summary>
    Public Shared Function HasTimingDiscrepancy(item As MediaItem) As Boolean
        If item.ContentType <> MediaItem.ContentTypesEnum.MusicTrak OrElse Not IO.File.Exists(item.MediaLocation) Then Return False
        Dim fileLength As TimeSpan
        Try
            fileLength = Multimedia5Shared.ReadAudioFileLength(item.MediaLocation)
        Catch ex As Exception
            Return False
        End Try
        Return fileLength >= TimeSpan.Zero AndAlso Not IsTimeNear(fileLength, item.TotalLength, 0.01)
    End Function

End Class
