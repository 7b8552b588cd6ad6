' Exposes the playout host's settings, application version, media item and image reads, and
' favourites lookup and playback as service operations. Each operation follows one pattern: it
' logs entry, records a metrics event, checks that the database or favourites model exists, then
' hands off to the database media layer or the application-level favourites model, logging exit on
' each return path. The shared state is the host's _MyriadDatabase and StationId plus
' My.Application.Favourites, all read at call time. Calls made before these exist get Nothing, 0
' or a fault, depending on the operation. Two image operations serve two contracts: the simple
' HTTP one returns a stream with a content type, and the duplex one returns a byte array.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Net

Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.Common5

Partial Public Class PlayoutSvcHost

#Region "Web Service Contracts"

#Region "Settings"

    ''' <summary>
    ''' Returns the settings object held by the open database. Any exception is reported through
    ''' ReportError and turned into Nothing, so the client never sees a fault from this call.
    ''' </summary>
    Public Function SettingsGetDatabaseSettings() As DatabaseSettings Implements RemoteMyriadPlayoutService.IPlayoutDuplexSvc.SettingsGetDatabaseSettings
        Const MethodName As String = "SettingsGetDatabaseSettings"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", MethodName)
        MetricsWatcher.TrackEvent(MethodName)
        Try
            ' The null-conditional lets one test cover both a missing database and a database
            ' without settings.
            If _MyriadDatabase?.DatabaseSettings Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "no object to return", MethodName)
                Return Nothing
            End If
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", MethodName)
            Return _MyriadDatabase?.DatabaseSettings
        Catch ex As Exception
            ___BRDebug.ReportError("failed to return settings", ex, True)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", MethodName)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the settings for this host's StationId from the database on every call rather than
    ''' caching them. The True flag is passed as it stands, and failures come back as Nothing.
    ''' </summary>
    Public Function SettingsGetStationSettings() As StationSettings Implements RemoteMyriadPlayoutService.IPlayoutDuplexSvc.SettingsGetStationSettings
        Const MethodName As String = "SettingsGetStationSettings"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", MethodName)
        MetricsWatcher.TrackEvent(MethodName)
        Try
            If _MyriadDatabase Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "no object to return", MethodName)
                Return Nothing
            End If
            Dim retval = _MyriadDatabase.GetStationSettings(StationId, True)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", MethodName)
            Return retval
        Catch ex As Exception
            ___BRDebug.ReportError("failed to return settings", ex, True)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", MethodName)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Application"

    ''' <summary>
    ''' Builds the version from two sources: AssemblyVersion from My.Application.Info, and
    ''' ProductVersion and FileVersion from the file version resource of the WPF resource assembly
    ''' on disk. Any exception while reading them yields Nothing.
    ''' </summary>
    Public Function ApplicationGetVersion() As RemoteMyriadPlayoutService.IPlayoutSvcBase.ApplicationVersion Implements RemoteMyriadPlayoutService.IPlayoutDuplexSvc.ApplicationGetVersion
        Const MethodName As String = "ApplicationGetVersion"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", MethodName)
        MetricsWatcher.TrackEvent(MethodName)
        Try
            Dim vi As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Windows.Application.ResourceAssembly.Location)
            Dim retval As New RemoteMyriadPlayoutService.IPlayoutSvcBase.ApplicationVersion() With {
                .AssemblyVersion = My.Application.Info.Version.ToString,
                .InformationVersion = vi.ProductVersion,
                .FileVersion = vi.FileVersion
            }
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", MethodName)
            Return retval
        Catch ex As Exception
            ___BRDebug.ReportError("failed to return version", ex, True)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", MethodName)
            Return Nothing
        End Try
    End Function


#End Region

#Region "Media"

    ''' <summary>
    ''' A missing database becomes a WebFaultException with HTTP 409 Conflict and ErrorData rather
    ''' than Nothing. There is no Try, so exceptions from ReadItem propagate unchanged, and an
    ''' unknown id returns whatever ReadItem returns.
    ''' </summary>
    Public Function MediaReadItem(mediaId As Integer) As MediaItem Implements RemoteMyriadPlayoutService.IPlayoutDuplexSvc.MediaReadItem
        Const MethodName As String = "MediaReadItem"
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"mediaId: {mediaId}", MethodName)
        MetricsWatcher.TrackEvent(MethodName)
        If _MyriadDatabase Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No database", MethodName)
            Throw New WebFaultException(Of RemoteMyriadPlayoutService.ErrorData)(New RemoteMyriadPlayoutService.ErrorData("no database open"), HttpStatusCode.Conflict)
        End If
        ' The second argument is left empty so ReadItem uses its default value for it.
        Dim retval = _MyriadDatabase.Media.ReadItem(mediaId, , False, True)
        ' The exit log records only whether an item was found, as True or False.
        ___BRDebug.ExitMethod2(DebugMode.Normal, $"returning item {retval IsNot Nothing}", MethodName)
        Return retval
    End Function

    ''' <summary>
    ''' The HTTP service's MediaReadImage. Its failures reach the client as HTTP 409 with
    ''' ErrorData, while a missing image filename returns Nothing.
    ''' </summary>
    Public Function MediaReadImageStream(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As IO.Stream Implements RemoteMyriadPlayoutService.IPlayoutSimpleSvc.MediaReadImage
        Const MethodName As String = "MediaReadImageStream"
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"mediaId: {mediaId}, imageType: {imageType.ToString}", MethodName)
        ' The metric uses the contract name MediaReadImage, so this method and the duplex
        ' MediaReadImage are counted under one event name.
        MetricsWatcher.TrackEvent("MediaReadImage")
        If _MyriadDatabase Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No database", MethodName)
            Throw New WebFaultException(Of RemoteMyriadPlayoutService.ErrorData)(New RemoteMyriadPlayoutService.ErrorData("no database open"), HttpStatusCode.Conflict)
        End If
        ' The lookup always treats the id as an AudioTrack, whatever the id refers to.
        Dim fileName As String = _MyriadDatabase.Media.GetMediaItemImageFilename(mediaId, MediaType.AudioTrack, imageType)
        If String.IsNullOrWhiteSpace(fileName) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "no image", MethodName)
            Return Nothing
        End If
        Try
            ' The whole file is buffered in memory. There is no existence check here, so a missing
            ' or locked file throws, and the catch turns that into a 409 carrying the exception
            ' message.
            Dim imageBytes As Byte() = IO.File.ReadAllBytes(fileName)
            Dim retval As New IO.MemoryStream(imageBytes)
            ' The extension is lower-cased before matching, so "cover.JPG" gives ".jpg" and
            ' "image/jpeg". Extensions outside the four listed, ".jpeg" included, leave
            ' ContentType unchanged.
            Select Case IO.Path.GetExtension(fileName).ToLower
                Case ".bmp"
                    WebOperationContext.Current.OutgoingResponse.ContentType = "image/bmp"
                Case ".png"
                    WebOperationContext.Current.OutgoingResponse.ContentType = "image/png"
                Case ".jpg"
                    WebOperationContext.Current.OutgoingResponse.ContentType = "image/jpeg"
                Case ".gif"
                    WebOperationContext.Current.OutgoingResponse.ContentType = "image/gif"
            End Select
            ' Because the entire file sits in the MemoryStream, its Length equals the file size
            ' and can be sent as ContentLength up front.
            WebOperationContext.Current.OutgoingResponse.ContentLength = retval.Length
            ___BRDebug.ExitMethod2(DebugMode.Normal, "returning image", MethodName)
            Return retval
        Catch ex As Exception
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to read image", MethodName)
            Throw New WebFaultException(Of RemoteMyriadPlayoutService.ErrorData)(
                New RemoteMyriadPlayoutService.ErrorData("failed to read image", ex.Message), HttpStatusCode.Conflict)
        End Try
    End Function

    ''' <summary>
    ''' Duplex counterpart of the stream version. It returns raw bytes and reports errors as plain
    ''' FaultException text rather than as HTTP status codes.
    ''' </summary>
    Public Function MediaReadImage(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As Byte() Implements RemoteMyriadPlayoutService.IPlayoutDuplexSvc.MediaReadImage
        Const MethodName As String = "MediaReadImage"
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"mediaId: {mediaId}, imageType: {imageType.ToString}", MethodName)
        MetricsWatcher.TrackEvent(MethodName)
        If _MyriadDatabase Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No database", MethodName)
            Throw New FaultException("no database open")
        End If
        Dim fileName As String = _MyriadDatabase.Media.GetMediaItemImageFilename(mediaId, MediaType.AudioTrack, imageType)
        If String.IsNullOrWhiteSpace(fileName) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "no image", MethodName)
            Return Nothing
        End If
        ' A file that CheckFileExists rejects is treated like a missing filename and returns
        ' Nothing instead of faulting.
        If Not CheckFileExists(fileName) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "no image", MethodName)
            Return Nothing
        End If
        Try
            Dim retval As Byte() = IO.File.ReadAllBytes(fileName)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "returning image", MethodName)
            Return retval
        Catch ex As Exception
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to read image", MethodName)
            ' The exception message is appended to the fault text so the client can see the cause.
            Throw New FaultException($"failed to read image- {ex.Message}")
        End Try
    End Function


#End Region

#Region "Favourites"

    ''' <summary>
    ''' Returns the favourites model's current set object itself. The result is Nothing when there
    ''' is no model or no current set.
    ''' </summary>
    Public Function FavouritesGetCurrentSet() As FavouritesSet Implements RemoteMyriadPlayoutService.IPlayoutDuplexSvc.FavouritesGetCurrentSet
        Const MethodName As String = "FavouritesGetCurrentSet"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", MethodName)
        MetricsWatcher.TrackEvent(MethodName)
        If My.Application.Favourites Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "no Favourites model", MethodName)
            Return Nothing
        End If
        ___BRDebug.ExitMethod2(DebugMode.Normal, "", MethodName)
        Return My.Application.Favourites.CurrentSet
    End Function

    ''' <summary>
    ''' Finds a list entry whose Title equals the given title, then builds a new FavouritesSet bound
    ''' to the host database and StationId and loads it from that entry's file. The caller therefore
    ''' gets a fresh object read from disk, not the model's own set object.
    ''' </summary>
    Public Function FavouritesGetSet(setsType As DbCoreShared.FavouritesTypeEnum, title As String) As FavouritesSet Implements RemoteMyriadPlayoutService.IPlayoutDuplexSvc.FavouritesGetSet
        Const MethodName As String = "FavouritesGetSet"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", MethodName)
        ' The event is recorded under the name "FavouritesGetSetsList" with setsType as a
        ' property, so it shares a metric name with the list operation below.
        MetricsWatcher.TrackEvent("FavouritesGetSetsList", Metrics.GetPropertiesFromPairsArray("setsType", setsType.ToString), Nothing)
        If My.Application.Favourites Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "no Favourites model", MethodName)
            Return Nothing
        End If
        Dim favModel = My.Application.Favourites
        Dim retvar As FavouritesSetListItem
        Select Case setsType
            Case DbCoreShared.FavouritesTypeEnum.PersonalType
                retvar = favModel.PersonalSets.Items.FirstOrDefault(Function(s) s.Title = title)
            Case DbCoreShared.FavouritesTypeEnum.SharedType
                retvar = favModel.SharedSets.Items.FirstOrDefault(Function(s) s.Title = title)
            Case DbCoreShared.FavouritesTypeEnum.StationNetworkType
                ' Only the network list is checked for Nothing here; the personal and shared lists
                ' are dereferenced directly.
                If favModel.NetworkSets Is Nothing Then
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "No Network Sets", MethodName)
                    Return Nothing
                End If
                retvar = favModel.NetworkSets.Items.FirstOrDefault(Function(s) s.Title = title)
            Case Else
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Unknown Set Type", MethodName)
                Return Nothing
        End Select
        ' No title match, for example an empty title against titled sets, returns Nothing.
        If retvar Is Nothing Then
            Return Nothing
        End If
        Dim retval As New FavouritesSet(setsType, _MyriadDatabase, StationId)
        ' There is no Try, so any exception from LoadFromFile reaches the caller.
        retval.LoadFromFile(retvar.Filename)
        ___BRDebug.ExitMethod2(DebugMode.Normal, "Returning  Sets", MethodName)
        Return retval
    End Function

    ''' <summary>
    ''' Returns the model's own list object for the requested type. The network result can be
    ''' Nothing, since that list is optional in the model.
    ''' </summary>
    Public Function FavouritesGetSetsList(setsType As DbCoreShared.FavouritesTypeEnum) As FavouritesSetList Implements RemoteMyriadPlayoutService.IPlayoutDuplexSvc.FavouritesGetSetsList
        Const MethodName As String = "FavouritesGetSetsList"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", MethodName)
        MetricsWatcher.TrackEvent("FavouritesGetSetsList", Metrics.GetPropertiesFromPairsArray("setsType", setsType.ToString), Nothing)
        If My.Application.Favourites Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "no Favourites model", MethodName)
            Return Nothing
        End If

        Dim favModel = My.Application.Favourites
        Select Case setsType
            Case DbCoreShared.FavouritesTypeEnum.PersonalType
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Returning Personal Sets", MethodName)
                Return favModel.PersonalSets
            Case DbCoreShared.FavouritesTypeEnum.SharedType
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Returning Shared Sets", MethodName)
                Return favModel.SharedSets
            Case DbCoreShared.FavouritesTypeEnum.StationNetworkType
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Returning Network Sets", MethodName)
                Return favModel.NetworkSets
        End Select

        ' Reached only for setsType values outside the three handled cases.
        ___BRDebug.ExitMethod2(DebugMode.Normal, "Unknown Set Type", MethodName)
        Return Nothing

    End Function

    ''' <summary>
    ''' Plays an entry from the current set and returns the Reference of the player it went to; 0
    ''' means nothing was played. favouriteIndex takes priority: when it is above 0, the entry is
    ''' chosen by ListIndex and mediaId is ignored. Otherwise, a mediaId above 0 picks the first
    ''' entry with that MediaId. For example, (3, 42) looks only for ListIndex 3, (0, 42) takes the
    ''' first entry with MediaId 42, and (0, 0) returns 0.
    ''' </summary>
    Public Function FavouritesPlayItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Integer Implements RemoteMyriadPlayoutService.IPlayoutDuplexSvc.FavouritesPlayItem
        Const MethodName As String = "FavouritesPlayItem"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", MethodName)
        MetricsWatcher.TrackEvent("FavouritesPlayItem", Metrics.GetPropertiesFromPairsArray("mediaId", mediaId.ToString), Nothing)
        If My.Application.Favourites Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "no Favourites model", MethodName)
            Return 0
        End If
        Dim favModel = My.Application.Favourites
        Dim favourite As FavouriteItemViewModel = Nothing
        ' With no current set, favourite stays Nothing and the call returns 0 below.
        If favModel.CurrentSet IsNot Nothing Then
            If favouriteIndex > 0 Then
                favourite = favModel.CurrentSet.FavouritesList.FirstOrDefault(Function(f) f.ListIndex = favouriteIndex)
            ElseIf mediaId > 0 Then
                favourite = favModel.CurrentSet.FavouritesList.FirstOrDefault(Function(f) f.MediaId = mediaId)
            End If
        End If
        If favourite Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "favourite/mediaid not found", MethodName)
            Return 0
        End If
        ' PlayFavourite decides where the item plays and returns that player, or Nothing if it
        ' could not play. The True flag is passed as it stands.
        Dim item As MediaPlayerBase = favModel.PlayFavourite(favourite, playMode, True)
        If item Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to play", MethodName)
            Return 0
        End If
        ___BRDebug.ExitMethod2(DebugMode.Normal, "played in " & item.Reference, MethodName)
        ' The player's Reference is returned so the client can tell which player took the
        ' favourite.
        Return item.Reference
    End Function

#End Region

#End Region

End Class
