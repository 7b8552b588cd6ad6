' Records audio into a hosted ActiveX waveform editor, optionally trims, compresses and normalises
' it, and saves it to the database as a new media item. When the control loads, it creates the
' editor inside a WindowsFormsHost, applies device and temp-folder settings, and starts an empty
' document through ClearDetails. DoPrimaryAction then moves between record, stop and play, and the
' editor's events feed meter levels, length and progress back into bound properties. SaveMediaItem
' writes the audio and the item record, notifies listeners and resets for the next take. The
' edited flag, the recording flag, the auto-processed flag and the pre-process temp file together
' drive save prompts, undo and command availability, so UpdateButtons must follow every editor
' status change.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Xml.Linq
Imports AxPSqAUDIOEDITOR2Lib
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Directory5
Imports GaldeLio.Multimedia5
Imports GaldeLio.Multimedia5.MultimediaApi
Imports GaldeLio.Multimedia5.Multimedia5Shared
Imports GaldeLio.MyriadAXWrappers5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.SmoothStream5
Imports GongSolutions.Wpf.DragDrop
Imports Prism.Commands
Imports PSqAUDIOEDITOR2Lib
Imports stdole

''' <summary>
''' A dashboard tile: the host injects the user, database, engine and station through the tile
''' interfaces and saves its layout through SetXml and GetXml; as an IDropTarget it also accepts
''' audio files and media items dragged onto it.
''' </summary>
Public Class QuickRecorderView
    Inherits UserControl
    Implements INotifyPropertyChanged
    Implements IViewTileDatabase
    Implements IViewTileEditable
    Implements IViewTileEngine
    Implements IViewTileNotification
    Implements IDropTarget

#Region "IViewTile Implementation"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Property names are passed as literal strings, so renaming a bound property means updating
    ''' the string passed here as well.
    ''' </summary>
    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _CurrentUser As MyriadUser
    ''' <summary>
    ''' Equality guards the setter, but when the stored user is Nothing any assignment, even Nothing
    ''' again, passes the first test and raises the notification.
    ''' </summary>
    Public Property CurrentUser As MyriadUser Implements IViewTileDatabase.CurrentUser
        Set(value As MyriadUser)
            If _CurrentUser Is Nothing OrElse (Not _CurrentUser.Equals(value)) Then
                _CurrentUser = value

                If _CurrentUser IsNot Nothing Then
                    ' Copies the user's five quick-recorder preferences into the existing settings
                    ' object instead of replacing it, so anything bound to AutoProcessSettings
                    ' keeps pointing at the same instance; ProcessUserLoggingOut copies them back.
                    With _CurrentUser.Preferences.QuickRecorder
                        _AutoProcessSettings.AutoTop = .AutoTopRecordings
                        _AutoProcessSettings.AutoTail = .AutoTailRecordings
                        _AutoProcessSettings.Compand = .CompandRecordings
                        _AutoProcessSettings.Normalise = .NormaliseRecordings
                        _AutoProcessSettings.AutoExtro = .AutoExtroRecordings
                    End With
                End If

                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
        Get
            Return _CurrentUser
        End Get
    End Property

    ''' <summary>
    ''' Always True; no code here changes it.
    ''' </summary>
    Private _HasRibbon As Boolean = True

    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            Return _HasRibbon
        End Get
    End Property

    ''' <summary>
    ''' Set to true when the ribbon is minimised, and false if it is not
    ''' </summary>
    Private _IsRibbonMinimised As Boolean
    ''' <summary>
    ''' Only stored and notified; nothing else in this class reads it.
    ''' </summary>
    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
        Set(value As Boolean)
            If Not _IsRibbonMinimised.Equals(value) Then
                _IsRibbonMinimised = value
                NotifyPropertyChanged("IsRibbonMinimised")
            End If
        End Set
        Get
            Return _IsRibbonMinimised
        End Get
    End Property

    Private _LayoutEditingActive As Boolean
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
        Set(value As Boolean)
            If Not _LayoutEditingActive.Equals(value) Then
                _LayoutEditingActive = value
                NotifyPropertyChanged("LayoutEditingActive")
            End If
        End Set
        Get
            Return _LayoutEditingActive
        End Get
    End Property

    Private _TileTitle As String = "Quick Recorder"
    Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return _TileTitle
        End Get
    End Property

    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings

    ''' <summary>
    ''' Created with this control at construction; SaveMediaItem and AutoProcessRecording send their
    ''' TrackEvent calls through it.
    ''' </summary>
    Private _MetricsWatcher As ViewWatcher = New ViewWatcher(Me)
    Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property

    ''' <summary>
    ''' The reverse of the CurrentUser setter: writes the five auto-process flags back into the
    ''' user's preferences, so choices made in the settings window outlast the session; with no user
    ''' it does nothing.
    ''' </summary>
    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        If _CurrentUser Is Nothing Then Return
        With _CurrentUser.Preferences.QuickRecorder
            .AutoTopRecordings = _AutoProcessSettings.AutoTop
            .AutoTailRecordings = _AutoProcessSettings.AutoTail
            .CompandRecordings = _AutoProcessSettings.Compand
            .NormaliseRecordings = _AutoProcessSettings.Normalise
            .AutoExtroRecordings = _AutoProcessSettings.AutoExtro
        End With
    End Sub

#Region "IViewTileDatabase Implementation"

    Private _MyriadDatabase As MyriadDatabase
    ''' <summary>
    ''' Several methods return early while this is Nothing (FindNextEmptyMediaId, SaveMediaItem),
    ''' and the StationId setter only applies the station lock once a database is present.
    ''' </summary>
    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Set(value As MyriadDatabase)
            If _MyriadDatabase Is Nothing OrElse (Not _MyriadDatabase.Equals(value)) Then
                _MyriadDatabase = value
                NotifyPropertyChanged("MyriadDatabase")
            End If
        End Set
        Get
            Return _MyriadDatabase
        End Get
    End Property

    Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback

#End Region

#Region "IViewTileEditable Implementation"
    Public Event EditItem(sender As IViewTileEditable, e As IViewTileEditable.EditItemEventArgs) Implements IViewTileEditable.EditItem
    Public Event RecordItem(sender As IViewTileEditable, e As IViewTileEditable.RecordItemEventArgs) Implements IViewTileEditable.RecordItem
    Public Event ImportFiles(sender As IViewTileEditable, e As IViewTileEditable.ImportFilesEventArgs) Implements IViewTileEditable.ImportFiles
    Public Event PublishItem(sender As IViewTileEditable, e As IViewTileEditable.PublishItemEventArgs) Implements IViewTileEditable.PublishItem

#End Region

#Region "IViewTileEngine Implementation"

    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

#End Region

#Region "IViewTileNotification Implementation"

    Private _LockToStationId As Integer = -1
    ''' <summary>
    ''' -1 means unlocked. Setting a lock of 0 or more also pushes that value into StationId, and
    ''' from then on the StationId getter returns the lock; for example, setting 3 makes StationId
    ''' read 3.
    ''' </summary>
    Public Property LockToStationId As Integer Implements IViewTileNotification.LockToStationId
        Set(value As Integer)
            If Not _LockToStationId.Equals(value) Then
                _LockToStationId = value
                If _LockToStationId >= 0 Then StationId = _LockToStationId
                NotifyPropertyChanged("LockToStationId")
            End If
        End Set
        Get
            Return _LockToStationId
        End Get
    End Property

    Private _StationId As Integer = -1
    Public Property StationId As Integer Implements IViewTileNotification.StationId
        Set(value As Integer)
            ' The lock replaces the incoming value only when a database is attached, but the
            ' getter below honours the lock regardless; for example, with the lock at 2 and no
            ' database, setting 5 stores 5 in _StationId yet StationId still returns 2.
            If (MyriadDatabase IsNot Nothing) AndAlso (_LockToStationId >= 0) Then value = _LockToStationId
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
            End If
        End Set
        Get
            If _LockToStationId < 0 Then
                Return _StationId
            Else
                Return _LockToStationId
            End If
        End Get
    End Property

    Public Event SendEventNotification(sender As IViewTileNotification, e As EventNotificationStructure) Implements IViewTileNotification.SendEventNotification

    Private _EventSubscriber As New EventSubscriber
    Public ReadOnly Property EventSubscriber As EventSubscriber Implements IViewTileNotification.EventSubscriber
        Get
            Return _EventSubscriber
        End Get
    End Property

#End Region

    ''' <summary>
    ''' No start work happens here; the editor is built and configured in the Loaded handler.
    ''' </summary>
    Public Sub StartTile() Implements IViewTile.StartTile

    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile

    End Sub

    ''' <summary>
    ''' Only removes the undo temp file left by auto-processing; the editor document itself is left
    ''' as it is.
    ''' </summary>
    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        CleanupPreAutoProcessTempFile()
    End Sub

    ''' <summary>
    ''' A missing element resets CompactMode to False, and a missing compactMode value inside the
    ''' element also reads as False; the function reports success in every case.
    ''' </summary>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        If x Is Nothing Then
            CompactMode = False
        Else
            CompactMode = XmlFn.ReadXmlValue(x, "compactMode", False)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Mirror of SetXml: only compactMode goes into layout XML, because the auto-process flags are
    ''' stored in user preferences instead.
    ''' </summary>
    Public Function GetXml() As XElement Implements IViewTile.GetXml
        Dim xRtn As XElement
        xRtn = New XElement(XName.Get("quickRecorderSettings"))

        xRtn.Add(XmlFn.ToXElement(_CompactMode, "compactMode"))

        Return xRtn
    End Function

    Private _CompactMode As Boolean
    Public Property CompactMode As Boolean
        Get
            Return _CompactMode
        End Get
        Set(value As Boolean)
            If _CompactMode <> value Then
                _CompactMode = value
                NotifyPropertyChanged("CompactMode")
            End If
        End Set
    End Property

#End Region

#Region "Drag&Drop"

    Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        If dropInfo Is Nothing Then
            dropInfo.NotHandled = True
            Return
        End If

        ' Two kinds of drag data are accepted: a file drop list, or any object that DbCoreShared
        ' can turn into a media item. Setting NotHandled leaves the decision to the drag-drop
        ' library's default handling.
        If TypeOf dropInfo.Data Is DataObject AndAlso CType(dropInfo.Data, DataObject).ContainsFileDropList() Then
            'Check for file on disk
            Try
                ' A single audio path among several files is enough to show Copy; Drop later
                ' imports only the first path classified as audio. Any exception while reading the
                ' list marks the drop as not handled.
                dropInfo.Effects = If((CType(dropInfo.Data, DataObject).GetFileDropList.Cast(Of String)) _
                                          .Any(Function(item) (GetMediaTypeFromFileExtension(item) = MediaTypeEnum.Audio)),
                                      DragDropEffects.Copy, DragDropEffects.None)

            Catch ex As Exception
                dropInfo.NotHandled = True
            End Try
        Else
            ' Non-file data is accepted only when it converts to a media item whose content type
            ' is Audio.
            Dim oMedia As MediaItem = DbCoreShared.GetMediaItemFromObject(dropInfo.Data)

            If (oMedia Is Nothing) OrElse (oMedia.ContentType <> MediaItem.ContentTypesEnum.Audio) Then
                dropInfo.NotHandled = True
            Else
                dropInfo.Effects = DragDropEffects.Copy
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resolves one filename, rejects files that contain no audio, lets the user save or discard
    ''' the current edit, then pastes the file into a fresh editor document. For example, dropping
    ''' a.txt, b.mp3 and c.wav imports only b.mp3, provided its extension is classed as audio.
    ''' </summary>
    Public Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        Dim sNewFilename As String = ""

        If dropInfo Is Nothing Then
            dropInfo.NotHandled = True
            Return
        End If

        If TypeOf dropInfo.Data Is DataObject AndAlso CType(dropInfo.Data, DataObject).ContainsFileDropList() Then
            'Check for file on disk
            Try
                ' FirstOrDefault returns Nothing when no path has an audio extension, which
                ' rejects the whole drop.
                Dim sFilename = (CType(dropInfo.Data, DataObject).GetFileDropList.Cast(Of String)).FirstOrDefault(Function(item) (GetMediaTypeFromFileExtension(item) = MediaTypeEnum.Audio))

                If sFilename Is Nothing Then
                    dropInfo.Effects = DragDropEffects.None
                    Return
                End If

                sNewFilename = sFilename

            Catch ex As Exception
                dropInfo.Effects = DragDropEffects.None
                Return
            End Try
        Else
            Dim oMedia As MediaItem = DbCoreShared.GetMediaItemFromObject(dropInfo.Data)

            If (oMedia Is Nothing) OrElse (oMedia.ContentType <> MediaItem.ContentTypesEnum.Audio) Then
                dropInfo.Effects = DragDropEffects.None
                Return
            End If

            ' For a media item, the audio is read from its stored MediaLocation rather than from a
            ' copy.
            sNewFilename = oMedia.MediaLocation
        End If

        ' This runs before ClearDetails, so a zero-length or unreadable file is rejected without
        ' disturbing the current recording.
        If ReadAudioFileLength(sNewFilename) <= TimeSpan.Zero Then
            MessageBox.Show("That file does not contain any audio to be imported", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            dropInfo.Effects = DragDropEffects.None
            Return
        End If

        Using oWaitCursor = New WaitCursor
            'Check for unsaved edit
            If Not ClearDetails(DetailsFlagsEnum.[New]) Then
                dropInfo.Effects = DragDropEffects.None
                Return
            End If

            Try
                With _AxEditor
                    ' Pastes into the empty document that ClearDetails just created; ZoomFull then
                    ' fits the whole waveform on screen.
                    .Editor.PasteFromFile(sNewFilename)
                    .Editor.ZoomFull()

                    dropInfo.Effects = DragDropEffects.Copy
                    ' Marking the audio edited makes a later New or Drop ask to save it, and
                    ' setting HasRecording makes the primary action play the audio instead of
                    ' recording over it.
                    SetAudioEdited()
                    HasRecording = True
                End With
            Catch ex As Exception
                dropInfo.Effects = DragDropEffects.None
            End Try
        End Using
    End Sub

#End Region

#Region "Title"

    Private _ItemTitle As String = ""
    ''' <summary>
    ''' Any change marks the item edited, including the reset to "" in ClearDetails; ClearDetails
    ''' calls ClearEdits afterwards to undo that.
    ''' </summary>
    Public Property ItemTitle As String
        Set(value As String)
            If (_ItemTitle Is Nothing) OrElse (Not _ItemTitle.Equals(value)) Then
                _ItemTitle = value
                SetTextEdited()
                NotifyPropertyChanged("ItemTitle")
            End If
        End Set
        Get
            Return _ItemTitle
        End Get
    End Property

    ''' <summary>
    ''' Uses the current culture's "g" pattern (short date plus short time) for the default title,
    ''' applied when saving untitled work or when recording starts with an empty title box.
    ''' </summary>
    Private Function GetNewTitle() As String
        Return $"Recorded {Date.Now.ToString("g")}"
    End Function

    Private _MediaId As Integer?
    Public Property MediaId As Integer?
        Set(value As Integer?)
            ' The change test rests on Nullable.Equals: Nothing to Nothing is no change, while
            ' Nothing to 5 or 5 to 6 stores the value, marks the item edited and notifies.
            If (Not _MediaId.HasValue) AndAlso value.HasValue OrElse (Not _MediaId.Equals(value)) Then
                _MediaId = value
                SetTextEdited()
                NotifyPropertyChanged("MediaId")
            End If
        End Set
        Get
            Return _MediaId
        End Get
    End Property

    Public Property FindNextEmptyMediaIdCommand As New DelegateCommand(AddressOf FindNextEmptyMediaId)
    ''' <summary>
    ''' Asks the media table for the first free personal media id for the current user. A result of
    ''' 0 means none was found: the function then returns False and leaves MediaId unchanged.
    ''' Otherwise it assigns the id, which also marks the item edited.
    ''' </summary>
    Private Function FindNextEmptyMediaId() As Boolean
        If MyriadDatabase Is Nothing Then Return False
        If MyriadDatabase.Media Is Nothing Then Return False

        Dim iMediaId As Integer = MyriadDatabase.Media.FindFirstAvailablePersonalMediaId(_CurrentUser, False)
        If iMediaId = 0 Then Return False

        MediaId = iMediaId
        Return True
    End Function

    Private _TotalLength As TimeSpan
    ''' <summary>
    ''' TotalLengthString is derived from this value, so both notifications are raised together.
    ''' </summary>
    Public Property TotalLength As TimeSpan
        Set(value As TimeSpan)
            If Not _TotalLength.Equals(value) Then
                _TotalLength = value
                NotifyPropertyChanged("TotalLength")
                NotifyPropertyChanged("TotalLengthString")
            End If
        End Set
        Get
            Return _TotalLength
        End Get
    End Property

    ''' <summary>
    ''' Formats the length with hours, minutes, seconds and milliseconds through TrimmedTime; there
    ''' is no setter, since the value comes only from TotalLength.
    ''' </summary>
    Public ReadOnly Property TotalLengthString As String
        Get
            Return TrimmedTime(_TotalLength, TrimTimeParts.LHoursMinsSecsMilliseconds)
        End Get
    End Property

    ''' <summary>
    ''' Sets the total length to the current editor length
    ''' </summary>
    Private Sub CheckAndUpdateTimes()
        Dim ts As TimeSpan
        ' Called from the VU meter while recording, after Stop, from EndOperation and from
        ' ClearDetails, so the displayed length follows the editor document.
        ts = _AxEditor.GetTotalLength()

        TotalLength = ts
    End Sub

    Private _TemporaryPathOverride As String
    ''' <summary>
    ''' A Nothing or empty value counts as no override, because VB's string comparison treats
    ''' Nothing as "", so Nothing &gt; "" is False. A non-empty path is created straight away, and
    ''' creation failures are ignored. The override is read by GetAudioTempPath, LoadSettings and
    ''' the clipboard cleanup in ClearDetails.
    ''' </summary>
    Public Property TemporaryPathOverride As String
        Set(value As String)
            If (_TemporaryPathOverride Is Nothing) OrElse (Not _TemporaryPathOverride.Equals(value)) Then
                _TemporaryPathOverride = value
                NotifyPropertyChanged("TemporaryPathOverride")

                If _TemporaryPathOverride > "" Then
                    Try
                        Directory.CreateDirectory(_TemporaryPathOverride)
                    Catch ex As Exception
                    End Try
                End If
            End If
        End Set
        Get
            Return _TemporaryPathOverride
        End Get
    End Property

    ''' <summary>
    ''' Picks the folder for the undo WAV written before auto-processing. Unlike LoadSettings, it
    ''' does not consult the playout temporary-files setting, so that file can land in a different
    ''' folder from the editor's own temp files.
    ''' </summary>
    Private Function GetAudioTempPath() As String
        If _TemporaryPathOverride > "" Then Return _TemporaryPathOverride

        Return IO.Path.GetTempPath()
    End Function

#End Region

#Region "Create Editor"

    ''' <summary>
    ''' Set when the first Loaded pass completes.
    ''' </summary>
    Private _IsLoaded As Boolean

    ''' <summary>
    ''' WPF raises Loaded each time the control enters the visual tree. The _EditorHost check builds
    ''' the editor only once, but LoadSettings and ClearDetails run on every load, so reattaching
    ''' the control starts a new document and prompts first if there are unsaved edits.
    ''' </summary>
    Private Sub QuickRecorderView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Aligns the control's XAML language with the thread culture, so binding string formats
        ' follow regional settings.
        Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        'Create editor and add to form
        If _EditorHost Is Nothing Then
            _EditorHost = New System.Windows.Forms.Integration.WindowsFormsHost

            _AxEditor = New PSQAudioEditorAx()

            ' Colour values are handed straight to the ActiveX colour properties as integers.
            With _AxEditor.Editor.Colors
                .PlayCursor = 0

                .Cursor = 0

                .DigitalWaveform = &HD000
                .AnalogWaveform = &HD000
                ' Resets the override to "" before LoadSettings reads it, so on first load the
                ' editor's temp folder comes from the playout settings or the system temp path.
                TemporaryPathOverride = ""

                .SelectDigitalWaveform = &HFFFFFF
                .SelectAnalogWaveform = &HFFFFFF

                .Background = &HFFFFFF
                .SelectBackground = &HFF0000
                .RangeMarkerBackground = &HFFB0B0
            End With

            ' ClearDetails sets ScaleX.Type and ScaleY.Type back to 2 for every new document, so
            ' changing the value here alone does not last.
            With _AxEditor.Editor.ScaleX
                .Type = 2
                .Grid = False

                Dim a As New StdFont With {.Size = 14, .Name = "Arial"}
                .Font = a
            End With

            With _AxEditor.Editor.ScaleY
                .Type = 2
                .Grid = False
            End With

            ___BRDebug.Append("Disabling Mouse Marker Events", DebugMode.Normal, DebugIndent.None)
            ' Markers play no part in this recorder; SaveMediaItem also deletes any markers before
            ' writing the file.
            _AxEditor.Editor.MarkerMouseEventEnabled = False

            ___BRDebug.Append("Setting Transform Parameters", DebugMode.Normal, DebugIndent.None)
            With _AxEditor.Editor.Transform
                .SmoothEnabled = True
                .SmoothTime = 3
            End With

            ' The ActiveX control becomes the WinForms host's child, and the host is placed in
            ' EditorHostGrid from the markup; the later Focus calls rely on this order.
            _EditorHost.Child = _AxEditor
            EditorHostGrid.Children.Add(_EditorHost)
        End If

        LoadSettings()

        'Intially start a new recording
        ClearDetails(DetailsFlagsEnum.[New])

        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        _IsLoaded = True
    End Sub
    ''' <summary>
    ''' Maps the media engine's record and edit device settings onto the editor's device numbers,
    ''' which run one higher than the stored values, and sets the editor's temp folder. The function
    ''' always returns True.
    ''' </summary>
    Public Function LoadSettings() As Boolean
        ___BRDebug.EnterMethod()

        Dim oEditor = _AxEditor.Editor
        With oEditor

            ___BRDebug.Append("Settings Devices to " & My.Application.MediaEngine.Settings.MediaDevices.RecordAudio.ToInvariantString & ", " & My.Application.MediaEngine.Settings.MediaDevices.EditAudio.ToInvariantString, DebugMode.Normal, DebugIndent.None)
            ' The editor's input device number is the stored record device plus 1; for example,
            ' stored device 0 becomes Num 1.
            .DeviceInput.Num = My.Application.MediaEngine.Settings.MediaDevices.RecordAudio + 1

            If AudioPlayer.SMXVersion = AudioPlayer.SmxVersionEnum.V4 Then
                ' When AudioPlayer.SMXVersion reports V4, the edit device is translated through a
                ' wave-out match, and the result is offset by 1 like the input device.
                Dim iOutputDevice As Integer = PsStreamWas4.FindMatchingWaveOutDeviceWas(My.Application.MediaEngine.Settings.MediaDevices.EditAudio)
                .DeviceOutput.Num = iOutputDevice + 1
            Else
                Dim iTempDevice As Int16 = My.Application.MediaEngine.Settings.MediaDevices.EditAudio
                ' Values of 1000 or more are reduced by (value - 1000) \ 100 before lookup; for
                ' example, 1203 becomes 203 \ 100 = 2. A render device with WaveDeviceId 2 then
                ' sets DeviceOutput.Num to 3, and if no device matches, the output device is left
                ' unchanged.
                If iTempDevice >= 1000 Then iTempDevice = (iTempDevice - 1000) \ 100

                If (Smx5.SmxDeviceEnumerator.RenderDevices IsNot Nothing) AndAlso (Smx5.SmxDeviceEnumerator.RenderDevices.Count > 0) Then
                    Dim x = (From d In Smx5.SmxDeviceEnumerator.RenderDevices
                             Where d.WaveDeviceId = iTempDevice).FirstOrDefault

                    If x IsNot Nothing Then
                        .DeviceOutput.Num = x.WaveDeviceId + 1
                        If .DeviceOutput.Name = "" Then
                        End If
                    End If
                End If
            End If

            'Temporary directory
            Dim sTempPath As String = IO.Path.GetTempPath

            ' Temp folder priority: first the override, then the playout settings folder if
            ' UseTemporaryFilesPath is on, otherwise the system temp path.
            If _TemporaryPathOverride > "" Then
                sTempPath = _TemporaryPathOverride
            ElseIf My.Application.PlayoutSettings.AudioEditor.UseTemporaryFilesPath Then
                sTempPath = My.Application.PlayoutSettings.AudioEditor.TemporaryFilesPath
            End If

            ' Ensures a trailing backslash, so "C:\Temp" becomes "C:\Temp\"; an empty string
            ' becomes "\".
            If sTempPath.LastOrDefault <> "\" Then sTempPath = sTempPath & "\"

            ___BRDebug.Append("Setting Temporary Directory to " & sTempPath, DebugMode.Normal, DebugIndent.None)
            .TempDirectory = sTempPath
        End With

        ___BRDebug.ExitMethod()

        Return True
    End Function

#End Region

#Region "IsLoading"
    Private _IsLoading As Boolean

    ''' <summary>
    ''' A change refreshes every command's CanExecute twice: once through the helper, then again by
    ''' reflecting over public properties whose type derives from DelegateCommandBase.
    ''' </summary>
    Public Property IsLoading As Boolean
        Private Set(value As Boolean)
            If Not _IsLoading.Equals(value) Then
                _IsLoading = value
                NotifyPropertyChanged("IsLoading")

                HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
                ' ReSharper disable once UseObjectOrCollectionInitializer
                Dim oProperties As IList(Of System.Reflection.PropertyInfo) = New List(Of System.Reflection.PropertyInfo)(Me.GetType.GetProperties)

                For Each oProperty As System.Reflection.PropertyInfo In oProperties
                    ' DelegateCommand derives from DelegateCommandBase, so every command property
                    ' declared in this class matches; a property typed exactly as
                    ' DelegateCommandBase would not match IsSubclassOf.
                    If oProperty.PropertyType.IsSubclassOf(GetType(DelegateCommandBase)) Then
                        Dim oDelegate As DelegateCommandBase = CType(oProperty.GetValue(Me, Nothing), DelegateCommandBase)
                        oDelegate?.RaiseCanExecuteChanged()
                    End If

                Next

            End If
        End Set
        Get
            Return _IsLoading
        End Get
    End Property

    Private Function IsNotLoading() As Boolean
        Return Not _IsLoading
    End Function

#End Region

#Region "CleanupPreAutoProcessTempFile"

    ''' <summary>
    ''' Path of the WAV saved just before auto-processing, used to undo it; Nothing or "" means no
    ''' undo file exists.
    ''' </summary>
    Private _PreAutoProcessTempFilename As String

    ''' <summary>
    ''' Need to call this at several points as the user could cancel an edit etc.
    ''' </summary>
    Private Sub CleanupPreAutoProcessTempFile()
        ' The name is cleared only after a successful delete, so a failed delete keeps the path
        ' and a later call tries again.
        If (_PreAutoProcessTempFilename > "") AndAlso IO.File.Exists(_PreAutoProcessTempFilename) Then
            Try
                IO.File.Delete(_PreAutoProcessTempFilename)
                _PreAutoProcessTempFilename = ""
            Catch ex As Exception
            End Try
        End If
    End Sub


#End Region

#Region "IsEdited"
    Private _IsEdited As Boolean

    ''' <summary>
    ''' The save and new commands are refreshed through Dispatcher.BeginInvoke, so their CanExecute
    ''' runs after the current work on the UI thread rather than in the middle of it.
    ''' </summary>
    Public Property IsEdited As Boolean
        Private Set(value As Boolean)
            If Not _IsEdited.Equals(value) Then
                _IsEdited = value
                Application.Current.Dispatcher.BeginInvoke(
                                       Sub()
                                           SaveMediaItemCommand.RaiseCanExecuteChanged()
                                           NewItemCommand.RaiseCanExecuteChanged()
                                       End Sub)

                NotifyPropertyChanged("IsEdited")
            End If
        End Set
        Get
            Return _IsEdited
        End Get
    End Property

    ''' <summary>
    ''' Sets the same flag as SetAudioEdited; the two names only record where the change came from.
    ''' </summary>
    Public Sub SetTextEdited()
        IsEdited = True
    End Sub

    Public Sub SetAudioEdited()
        IsEdited = True
    End Sub

    ''' <summary>
    ''' Called after ClearDetails resets the title and id (whose setters mark the item edited) and
    ''' after a successful save, so no spurious save prompt follows.
    ''' </summary>
    Public Sub ClearEdits()
        ___BRDebug.EnterMethod()

        IsEdited = False

        ___BRDebug.ExitMethod()
    End Sub

#End Region

#Region "HasRecording"

    Private _HasRecording As Boolean

    ''' <summary>
    ''' Decides what DoPrimaryAction does when the editor is stopped: False starts a recording, True
    ''' plays the current audio. It becomes True when recording starts or a file is dropped, and
    ''' False in ClearDetails.
    ''' </summary>
    Public Property HasRecording As Boolean
        Set(value As Boolean)
            If Not _HasRecording.Equals(value) Then
                _HasRecording = value
                NotifyPropertyChanged("HasRecording")
            End If
        End Set
        Get
            Return _HasRecording
        End Get
    End Property

#End Region

#Region "NewItem"

    Public Property NewItemCommand As New DelegateCommand(AddressOf DoNewItem, AddressOf CanDoNewItem)

    ''' <summary>
    ''' When stopped, New is offered only if there are unsaved edits, so an untouched empty document
    ''' cannot be cleared again; it stays enabled during playback.
    ''' </summary>
    Private Function CanDoNewItem() As Boolean
        If _IsLoading Then
            Return False
        ElseIf _AxEditor Is Nothing Then
            Return False
        End If

        Select Case _AxEditor.Status
            Case PSQAudioEditorAx.PSQAudioEditorStatus.Recording
                Return False

            Case PSQAudioEditorAx.PSQAudioEditorStatus.Playing,
                 PSQAudioEditorAx.PSQAudioEditorStatus.PlayingPause
                Return True

            Case PSQAudioEditorAx.PSQAudioEditorStatus.Stopped
                'Can only save when playing, paused recording or stopped
                Return _IsEdited

            Case Else
                Return False
        End Select
    End Function

    Private Sub DoNewItem()
        ClearDetails(DetailsFlagsEnum.[New])
    End Sub

    ''' <summary>
    ''' Flag values combine bitwise, so New Or NoPrompt is 3. NoPrompt skips the save question and
    ''' throws away edits; every caller in this class passes only New.
    ''' </summary>
    <Flags>
    Public Enum DetailsFlagsEnum
        None = &H0
        [New] = &H1
        NoPrompt = &H2
    End Enum

    ''' <summary>
    ''' Returns False only when the user cancels the prompt or a chosen save fails. Otherwise it
    ''' closes the editor audio, drops the undo file and clipboard temp files, creates a new empty
    ''' document in the database's new-audio format, blanks the title and id, and clears the edited
    ''' flag.
    ''' </summary>
    Public Function ClearDetails(flags As DetailsFlagsEnum) As Boolean
        'Check for unsaved edit, prompt to save
        ___BRDebug.EnterMethod()

        If _IsEdited Then
            Dim msg = "Do you want to save the changes you made to the recording?"

            If (flags And DetailsFlagsEnum.NoPrompt) = DetailsFlagsEnum.None Then
                ' Choosing Yes runs SaveMediaItem, which itself ends by calling ClearDetails; the
                ' reset therefore runs once inside the save, with edits already cleared, and again
                ' here.
                Select Case MessageBox.Show(msg, GetApplicationTitle(), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                    Case MessageBoxResult.Yes
                        If Not SaveMediaItem() Then
                            ___BRDebug.ExitMethod("failed to save")
                            Return False
                        End If

                    Case MessageBoxResult.No

                    Case MessageBoxResult.Cancel
                        ___BRDebug.ExitMethod("User cancelled save changes dialog")
                        Return False

                End Select
            End If
        End If

        Try
            ' The document is closed only when it holds samples, and a failure is swallowed so the
            ' rest of the reset still runs.
            If _AxEditor.Editor.Position.TotalSamples > 0 Then _AxEditor.Editor.Close()
        Catch ex As Exception
        End Try

        HasRecording = False

        'Delete pre-auto-processfile
        CleanupPreAutoProcessTempFile()

        IsAutoProcessed = False

        'Delete any clipboards
        If _TemporaryPathOverride > "" Then
            Try
                For Each filename In Directory.GetFiles(_TemporaryPathOverride, "*.*", SearchOption.TopDirectoryOnly)
                    If filename.IndexOf("clipboard", StringComparison.InvariantCultureIgnoreCase) < 0 Then Continue For

                    Try
                        File.Delete(filename)
                    Catch ex As Exception
                    End Try
                Next

            Catch ex As Exception
            End Try
        End If

        ' Run synchronously through Dispatcher.Invoke. It creates the empty document using the
        ' sample rate and channel count copied from My.Application's database settings, not from
        ' this tile's MyriadDatabase property.
        Dim y As New Func(Of Boolean)(
            Function()
                Using oWaitCursor = New WaitCursor
                    With _AxEditor.Editor
                        ___BRDebug.Append("Setting Display Scale", DebugMode.Normal, DebugIndent.None)
                        .ScaleX.Type = 2
                        .ScaleY.Type = 2

                        Dim oFormat As New AudioFormat
                        oFormat.CopyFrom(My.Application.MyriadDatabase.DatabaseSettings.Media.NewAudioFormat)
                        .[New](oFormat.SampleRate, oFormat.Channels)
                    End With

                    UpdateButtons()
                    HideProgressBar()
                End Using
                Return True
            End Function)

        CheckAndUpdateTimes()

        ' Both setters mark the item edited; ClearEdits further down resets the flag after the new
        ' document is in place.
        ItemTitle = ""
        MediaId = Nothing

        Application.Current.Dispatcher.Invoke(y)

        'Set focus on ItemTitle textbox (so that keyboard shortcuts work)
        Try
            ' The title box gets focus first, then the editor host takes it when visible; the
            ' Catch retries the same editor focus once.
            ItemTitleTextBox.Focus()
        Catch ex As Exception
        End Try

        'Set focus on editor
        Try
            If _EditorHost.Visibility = Visibility.Visible Then _EditorHost.Focus()
        Catch ex As Exception
            If _EditorHost.Visibility = Visibility.Visible Then _EditorHost.Focus()
        End Try

        ClearEdits()

        'Reset buttons
        UpdateButtons()

        ___BRDebug.ExitMethod()

        Return True
    End Function

#End Region

#Region "SaveMediaItem"

    ''' <summary>
    ''' Declared WithEvents, so assigning a new CopyAudioFile in SaveMediaItem rewires the scan and
    ''' add handlers below to that instance's progress.
    ''' </summary>
    Private WithEvents _CopyAudioFile As CopyAudioFile
#Region "Copy Audio Event Handlers"
    Private Sub _CopyAudio_AddAudioEnd() Handles _CopyAudioFile.AddAudioEndEvent
        DisplayProgressBar("")
    End Sub

    ''' <summary>
    ''' Progress is copied straight through; cancel is never set, so copy and scan operations run to
    ''' the end.
    ''' </summary>
    Private Sub _CopyAudioFile_AddAudioProgress(percentComplete As Single, ByRef cancel As Boolean) Handles _CopyAudioFile.AddAudioProgressEvent
        Progress.CurrentActionProgress = percentComplete
    End Sub

    Private Sub _CopyAudioFile_AddAudioStart(ByRef cancel As Boolean) Handles _CopyAudioFile.AddAudioStartEvent
        ' The caption comes from the CopyDescription set before the operation, such as "Finding
        ' Extro...".
        DisplayProgressBar(_CopyAudioFile.CopyDescription)
    End Sub

    Private Sub _CopyAudioFile_ScanAudioProgress(percentComplete As Single, ByRef cancel As Boolean) Handles _CopyAudioFile.ScanAudioProgressEvent
        Progress.CurrentActionProgress = percentComplete
    End Sub

    Private Sub _CopyAudio_ScanAudioStart(ByRef cancel As Boolean) Handles _CopyAudioFile.ScanAudioStartEvent
        DisplayProgressBar(_CopyAudioFile.CopyDescription & " (Scan)")
    End Sub

#End Region

    ''' <summary>
    ''' Blocks a second save from starting while one is already running. It is set after the id and
    ''' permission checks, and cleared on WriteItem failure or at the end.
    ''' </summary>
    Private _IsSaving As Boolean = False
    Public Property SaveMediaItemCommand As New DelegateCommand(AddressOf SaveMediaItem, AddressOf CanSaveMediaItem)
    ''' <summary>
    ''' Saving is only allowed while stopped and with unsaved edits, so it is never offered during
    ''' recording or playback.
    ''' </summary>
    Private Function CanSaveMediaItem() As Boolean
        If _IsLoading Then
            Return False
        ElseIf _AxEditor Is Nothing Then
            Return False
        ElseIf _AxEditor.Status <> PSQAudioEditorAx.PSQAudioEditorStatus.Stopped Then
            Return False
        Else
            Return _IsEdited
        End If

    End Function

    ''' <summary>
    ''' Ensures a usable media id, checks write permission, fills in a default title, writes the
    ''' audio file when there are edits and samples, builds timings with an optional auto extro,
    ''' writes the item record, logs and notifies, then resets for the next recording. Each failure
    ''' point returns False, leaving the edits in place.
    ''' </summary>
    Private Function SaveMediaItem() As Boolean
        If MyriadDatabase Is Nothing Then Return False
        Dim oMediaItem As New MediaItem

        ' An unset or invalid id is replaced by the first free personal id; if none exists the
        ' save stops without a message.
        If (Not _MediaId.HasValue) OrElse (Not MyriadDatabase.Media.IsMediaIdValid(_MediaId.Value)) Then
            If Not FindNextEmptyMediaId() Then Return False
        End If
        With oMediaItem
            ' The check above guarantees _MediaId has a value here; the audio format is a copy of
            ' the database's new-audio format, so changing it does not alter the shared settings.
            .MediaId = _MediaId.Value
            .AudioFormat = (MyriadDatabase.DatabaseSettings.Media.NewAudioFormat.GetCopy)


            'Check Permissions
            If Not DbCoreShared.CanEditMediaItem(.MediaId, _CurrentUser) Then
                ' A permission refusal is shown to the user and recorded in the media history as a
                ' failed write before returning.
                MessageBox.Show($"You do not have the correct permissions to save to Media Id {.MediaId.ToString()}",
                                GetApplicationTitle(),
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)

                _MyriadDatabase.Media.LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.NoWritePermissionsToMediaItem,
                                                         .MediaId,
                                                         "",
                                                         "Does Not have write permissions to the media item",
                                                         EventItem.DirectoryEventStatusEnum.Failed)

                Return False
            End If

            ' An empty title is replaced with the generated "Recorded ..." title and copied onto
            ' the item.
            If ItemTitle = "" Then ItemTitle = GetNewTitle()
            .ItemTitle = ItemTitle
        End With

        If _IsSaving Then Return False
        _IsSaving = True

        Using oWaitCursor = New WaitCursor
            Dim cm As MediaItem.ContentTypesEnum
            With oMediaItem

                ' The file location is derived from the media id and format type only when the new
                ' item reports Audio content and has no location yet.
                cm = oMediaItem.ContentType
                If cm = MediaItem.ContentTypesEnum.Audio AndAlso .MediaLocation = "" Then
                    .MediaLocation = _MyriadDatabase.Media.GetItemFilename(.MediaId, .AudioFormat.FormatType)
                End If
            End With

            'Only save the audio if edited
            If _IsEdited And (_AxEditor.Editor.Position.TotalSamples > 0) Then
                'Save Audio file to server
                DisplayProgressBar("Saving Item...")

                ' Any playback or recording is stopped first, so the file is written from a
                ' settled document.
                Using oSaveWaitCursor = New WaitCursor
                    If _AxEditor.Status <> PSQAudioEditorAx.PSQAudioEditorStatus.Stopped Then _AxEditor.Stop()

                    'Delete all markers

                    For n = _AxEditor.Editor.Markers.Count To 1 Step -1
                        ' Markers are removed from the last index down to 1, so deleting one never
                        ' shifts the index of a marker still to be visited; with 3 markers the
                        ' order is 3, 2, 1.
                        _AxEditor.Editor.Markers.Num = n
                        _AxEditor.Editor.Markers.Delete()
                    Next n

                    'Determine the format from the media type

                    _AxEditor.Editor.FileInfo.SaveExtraInfoEnabled = False

                    ' The target encoding follows the database's new-audio format type. MP3 uses a
                    ' LAME settings object holding bitrate, channels and frequency; MP2 and Ogg
                    ' use FileFormat setters; PCM WAV is written at 16 bits.
                    Select Case oMediaItem.AudioFormat.FormatType
                        Case AudioFormat.FormatTypeEnum.Mp3
                            Dim oMp3Format As New AudioEditor2LameEnc
                            oMp3Format.Bitrate = oMediaItem.AudioFormat.BitRate

                            oMp3Format.Channels = oMediaItem.AudioFormat.Channels
                            oMp3Format.Frequency = oMediaItem.AudioFormat.SampleRate
                            _AxEditor.Editor.FileFormat.SetFormatMP3Ex(oMp3Format)
                            _AxEditor.Editor.Save(oMediaItem.MediaLocation, False, FormatTypeConstants.MP3)
                        Case AudioFormat.FormatTypeEnum.TWOLAME
                            _AxEditor.Editor.FileFormat.SetFormatMP2(oMediaItem.AudioFormat.SampleRate, oMediaItem.AudioFormat.BitRate, oMediaItem.AudioFormat.Channels)
                            _AxEditor.Editor.Save(oMediaItem.MediaLocation, False, FormatTypeConstants.MP2)
                        Case AudioFormat.FormatTypeEnum.Ogg
                            _AxEditor.Editor.FileFormat.SetFormatOggVorbis(oMediaItem.AudioFormat.SampleRate,
                                                                           oMediaItem.AudioFormat.Channels,
                                                                           oMediaItem.AudioFormat.BitRate,
                                                                           0,
                                                                           0,
                                                                           -1)
                            _AxEditor.Editor.Save(oMediaItem.MediaLocation, False, FormatTypeConstants.OggVorbis)
                        Case AudioFormat.FormatTypeEnum.Wav
                            Select Case oMediaItem.AudioFormat.WavFormatTag
                                Case AudioFormat.WavFormatTagsEnum.Pcm
                                    _AxEditor.Editor.FileFormat.SetFormatPCM(oMediaItem.AudioFormat.SampleRate,
                                                                             oMediaItem.AudioFormat.Channels,
                                                                             BitsPerSampleConstants.bps16)
                                Case Else
                                    ' For non-PCM WAV tags, a temporary file is created in the
                                    ' target format to serve as a format template, then deleted; a
                                    ' failed delete is ignored.
                                    Dim tempfile = GetTempFilename("wav")
                                    CreateAudioFile(tempfile, oMediaItem.AudioFormat, False)
                                    _AxEditor.Editor.FileFormat.SetFormatLikeSample(tempfile)
                                    Try
                                        IO.File.Delete(tempfile)
                                    Catch ex As Exception
                                    End Try
                            End Select

                            _AxEditor.Editor.Save(oMediaItem.MediaLocation, False, FormatTypeConstants.WAV)
                    End Select

                    ' A peak file is built only when the database enables peak files, with its own
                    ' progress action when a progress object exists.
                    If _MyriadDatabase.DatabaseSettings.Media.PeakFilesEnabled Then
                        Dim oProgressItem As ProgressItem = Nothing
                        If Progress IsNot Nothing Then
                            oProgressItem = New ProgressItem("Scanning recording")
                            Progress.AddAction(oProgressItem)
                        End If

                        MyriadMedia.CreatePeakFile(oMediaItem, oProgressItem, False)
                    End If
                End Using

                '...dont save if there is an empty file
            ElseIf _AxEditor.Editor.Position.TotalSamples = 0 Then
                ' An empty editor means any file already at the item's location is removed,
                ' through the DFS-aware delete when DbCoreShared asks for it; errors are ignored.
                If GetFileLength(oMediaItem.MediaLocation) >= 0 Then
                    Try
                        If DbCoreShared.UseDFSCompatibility Then
                            DFSDelete(oMediaItem.MediaLocation)
                        Else
                            File.Delete(oMediaItem.MediaLocation)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If

            With oMediaItem
                ' Timings are set to the whole file: for a 30 s recording, MediaLength runs 0 to
                ' 30 s, Extro is the empty range 30 to 30 s, and Intro is 0 to 0.
                .TotalLength = _AxEditor.GetTotalLength()

                .MediaLength.SetStartAndEnd(New TimeSpan(0), .TotalLength)
                .Extro.SetStartAndEnd(.MediaLength.End, .MediaLength.End)
                .Intro.SetStartAndEnd(TimeSpan.Zero, TimeSpan.Zero)

                'Auto Extro
                If _AutoProcessSettings.AutoExtro Then
                    ' AutoFindExtro scans the file just written, up to MediaLength.End, with the
                    ' database's threshold percent. Only a successful result with a positive time
                    ' moves the extro; for example, a find at 27.5 s sets Extro to 27.5 to 30 s
                    ' before CheckTimings runs.
                    Dim fTemp As Single = _MyriadDatabase.DatabaseSettings.Media.AutoExtroThresholdPercent
                    Dim tsExtro As TimeSpan

                    _CopyAudioFile = New CopyAudioFile()
                    With _CopyAudioFile
                        .CopyDescription = "Finding Extro..."

                        Dim x = .AutoFindExtro(oMediaItem.MediaLocation, oMediaItem.MediaLength.End, fTemp, tsExtro)
                        If x = CopyAudioFile.CopyResultEnum.Success AndAlso tsExtro > TimeSpan.Zero Then
                            Dim oNewExtro = oMediaItem.Extro
                            oNewExtro.SetStartAndEnd(tsExtro, oMediaItem.MediaLength.End)

                            oMediaItem.CheckTimings()
                        End If
                    End With

                    ' Hides the progress bar that the extro scan's start events showed.
                    HideProgressBar()
                End If
            End With

            ' Sends the saved duration in milliseconds with the metrics event; a 30 s recording
            ' reports 30000.
            Dim dictMetrics As New Dictionary(Of String, Double)
            dictMetrics("recordingDuration") = oMediaItem.TotalLength.TotalMilliseconds
            Me.MetricsWatcher.TrackEvent("SaveMediaItem", Nothing, dictMetrics)

            Dim oFlags As MyriadMedia.WriteMediaItemFlags = MyriadMedia.WriteMediaItemFlags.SaveApplicationDirectory
            ' If the record cannot be written, _IsSaving is released and the error reported, and
            ' the edited flag stays set, so the next New or Drop asks to save again.
            If Not _MyriadDatabase.Media.WriteItem(oMediaItem, MediaItem.AdditionalInfoEnum.All, oFlags) Then
                _IsSaving = False
                ___BRDebug.ReportError("saving the media Item " & oMediaItem.ToString, Nothing, False)
                Return False
            End If
        End Using

        ' Remembers the id as the user's most recent new item, logs a successful save to history,
        ' and broadcasts RecordingSavedNotificationMessage so other tiles learn about the new id.
        If CurrentUser IsNot Nothing Then CurrentUser.Preferences.MediaItems.MostRecentNewMediaItemId = oMediaItem.MediaId
        Me._MyriadDatabase.Media.LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.NewRecorderItemSaved,
                                                    oMediaItem.MediaId,
                                                    "",
                                                    "",
                                                    EventItem.DirectoryEventStatusEnum.Successful)

        RaiseEvent SendEventNotification(Me, New EventNotificationStructure(EventNotificationStructure.SourceEnum.QuickRecorder, New RecordingSavedNotificationMessage(oMediaItem.MediaId)))


        ' Edits are cleared before ClearDetails, so the reset below does not ask to save what was
        ' just saved.
        ClearEdits()

        ClearDetails(DetailsFlagsEnum.[New])

        ' Released only after the reset, so nothing can start a second save while ClearDetails
        ' runs.
        _IsSaving = False

        Return True
    End Function

#End Region

#Region "ProgressBar"

    ''' <summary>
    ''' Created with the control; the private Progress setter can swap it, and WithEvents then moves
    ''' the change handler to the new instance.
    ''' </summary>
    Private WithEvents _Progress As New ProgressClass

    Private _LastProgressPercent As Double = 0
    ''' <summary>
    ''' Changes within 0.5 of the last handled value are ignored, so the bar is refreshed at most
    ''' once per half step; with a last value of 10, a new 10.3 is skipped while 10.6 triggers a
    ''' refresh.
    ''' </summary>
    Private Sub _Progress_CurrentProgressChangedEvent(sender As ProgressClass, e As ProgressClass.ProgressChangedEventArgs) Handles _Progress.CurrentProgressChangedEvent
        If e Is Nothing Then Return
        If IsNumberNear(e.NewValue, _LastProgressPercent, 0.5) Then Return

        _LastProgressPercent = e.NewValue
        HelperWpf.Refresh(ProgressProgressBar)
    End Sub

    Public Property Progress As ProgressClass
        Private Set(value As ProgressClass)
            If (_Progress Is Nothing) OrElse (Not _Progress.Equals(value)) Then
                _Progress = value
                NotifyPropertyChanged("Progress")
            End If
        End Set
        Get
            Return _Progress
        End Get
    End Property

    Private _ProgressVisible As Boolean
    ''' <summary>
    ''' Calls UpdateLayout straight after notifying, so a shown or hidden bar is laid out at once,
    ''' even inside long synchronous editor operations.
    ''' </summary>
    Public Property ProgressVisible As Boolean
        Private Set(value As Boolean)
            If Not _ProgressVisible.Equals(value) Then
                _ProgressVisible = value
                NotifyPropertyChanged("ProgressVisible")
                Me.UpdateLayout()
            End If
        End Set
        Get
            Return _ProgressVisible
        End Get
    End Property

    'Uses progress action 0

    Private Sub DisplayProgressBar(progressCaption As String)
        ' An empty caption becomes "Updating". Every call resets the bar to 0, so each
        ' auto-process stage restarts it from empty.
        If progressCaption = "" Then progressCaption = "Updating"

        Progress.CurrentActionProgress = 0
        Progress.CurrentActionCaption = progressCaption

        ProgressVisible = True
    End Sub

    ''' <summary>
    ''' Clears the progress value and caption as well as hiding the bar, so the next
    ''' DisplayProgressBar starts from a blank state.
    ''' </summary>
    Private Sub HideProgressBar()
        ProgressVisible = False
        Progress.CurrentActionProgress = 0
        Progress.CurrentActionCaption = ""
    End Sub


#End Region

#Region "DisplaySettings"

    Public Property DisplaySettingsCommand As New DelegateCommand(AddressOf DisplaySettings, AddressOf CanDisplaySettings)
    ''' <summary>
    ''' The settings window is only available while the editor is stopped.
    ''' </summary>
    Private Function CanDisplaySettings() As Boolean
        If _AxEditor Is Nothing Then Return False
        If _AxEditor.Status <> PSQAudioEditorAx.PSQAudioEditorStatus.Stopped Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Passes this control and the live AutoProcessSettings object, the same one that
    ''' ProcessUserLoggingOut writes back to preferences.
    ''' </summary>
    Private Sub DisplaySettings()
        Dim win As New QuickRecorderSettingsWindow

        win.DisplaySettings(Me, _AutoProcessSettings)
    End Sub

#End Region

#Region "SmoothEdit"

    Public Property SmoothEditCommand As New DelegateCommand(AddressOf DoSmoothEditAction, AddressOf CanDoSmoothEditAction)

    ''' <summary>
    ''' Enabled only while stopped and with audio, because the action may save before handing the
    ''' item to the full editor.
    ''' </summary>
    Private Function CanDoSmoothEditAction() As Boolean
        If _AxEditor Is Nothing Then
            Return False
        ElseIf _AxEditor.Status <> PSQAudioEditorAx.PSQAudioEditorStatus.Stopped Then
            Return False
        Else
            Return (_AxEditor.GetTotalLength > TimeSpan.Zero)
        End If
    End Function

    ''' <summary>
    ''' Ensures a media id, saves if there are edits, then raises EditItem with that id so the host
    ''' opens the full editor. iTemp is captured before saving because SaveMediaItem ends with
    ''' ClearDetails, which blanks MediaId. For example, with no edits and MediaId 500,
    ''' EditItem(500) is raised without saving; if the save fails, no event is raised.
    ''' </summary>
    Private Sub DoSmoothEditAction()
        Dim iTemp As Integer

        If MediaId.HasValue OrElse FindNextEmptyMediaId() Then
            If _IsEdited AndAlso (MyriadDatabase IsNot Nothing) AndAlso (Not MyriadDatabase.Media.IsMediaIdValid(MediaId.Value)) AndAlso (Not FindNextEmptyMediaId()) Then Return
            iTemp = MediaId.Value
            'save current work
            If Not _IsEdited OrElse SaveMediaItem() Then RaiseEvent EditItem(Me, New IViewTileEditable.EditMediaIdEventArgs(iTemp))
        End If
    End Sub

#End Region

#Region "SmxEditor"

    Private WithEvents _EditorHost As System.Windows.Forms.Integration.WindowsFormsHost
    Private WithEvents _AxEditor As PSQAudioEditorAx

    ''' <summary>
    ''' The editor reports block operation progress in percent; the bar is shown on the first report
    ''' if it is hidden, and EndOperation hides it again.
    ''' </summary>
    Private Sub _AxEditor_BlockOperation(sender As Object, e As _IAudioEditor2Events_BlockOperationEvent) Handles _AxEditor.BlockOperation
        If Not _ProgressVisible Then DisplayProgressBar("")

        Progress.CurrentActionProgress = e.percent
    End Sub

    'Reset the zoom level so the whole thing fits onto the screen
    Private Sub _AxEditor_EditorDoubleClick(sender As Object, e As EventArgs) Handles _AxEditor.EditorDoubleClick
        With _AxEditor.Editor
            .ZoomFull()
            .Position.Selected = False

        End With
    End Sub

    Private _ProcessingEndOperation As Boolean
    ''' <summary>
    ''' The flag is cleared at the end, so a later EndOperation is handled normally; each handled
    ''' one hides the progress bar, refreshes the length and re-evaluates the commands.
    ''' </summary>
    Private Sub _AxEditor_EndOperation(sender As Object, e As EventArgs) Handles _AxEditor.EndOperation
        'Only want to process ONE EndOperation trigger at a time
        If _ProcessingEndOperation Then Return
        _ProcessingEndOperation = True

        HideProgressBar()
        CheckAndUpdateTimes()

        UpdateButtons()

        _ProcessingEndOperation = False
    End Sub

    ''' <summary>
    ''' When playback reaches the end by itself, StopPlayback never runs, so the meters and
    ''' transport status are reset here instead.
    ''' </summary>
    Private Sub _AxEditor_EndPlay(sender As Object, e As EventArgs) Handles _AxEditor.EndPlay
        CurrentLevels = New LevelsStructure(0, 0)
        TransportStatus = QuickRecorderTransportStatusEnum.Stopped

        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Converts each level from decibels to a percentage of 16-bit full scale: 100 * 10^(level/20)
    ''' / 32768. A reading of about 90.3 maps to 100 and about 84.3 to roughly 50.
    ''' </summary>
    Private Sub _AxEditor_VUMeter(sender As Object, e As _IAudioEditor2Events_MeterEvent) Handles _AxEditor.VUMeter
        Dim levels As LevelsStructure
        With _AxEditor
            If .Status = PSQAudioEditorAx.PSQAudioEditorStatus.Stopped Then
                ' When stopped, the levels are forced to 0, which the formula turns into about
                ' 0.003 rather than exactly 0.
                e.levelLeft = 0
                e.levelRight = 0

            End If

            Dim fLeft As Double = 100 * ((Math.Pow(10, e.levelLeft / 20)) / 32768)
            Dim fRight As Double = 100 * ((Math.Pow(10, e.levelRight / 20)) / 32768)
            levels = New LevelsStructure(fLeft, fRight)

            CurrentLevels = levels

            ' Update duration while recording
            If .Status = PSQAudioEditorAx.PSQAudioEditorStatus.Recording Then CheckAndUpdateTimes()
        End With
    End Sub

    Private _CurrentLevels As LevelsStructure
    Public Property CurrentLevels As LevelsStructure
        Set(value As LevelsStructure)
            ' LevelsStructure is compared by value, so meter ticks that repeat the same levels
            ' raise no notification.
            If Not _CurrentLevels.Equals(value) Then
                _CurrentLevels = value
                NotifyPropertyChanged("CurrentLevels")
            End If
        End Set

        Get
            Return _CurrentLevels
        End Get
    End Property

    Private _TransportStatus As QuickRecorderTransportStatusEnum
    ''' <summary>
    ''' Kept separately from the editor's Status; PlayStopToggle switches on this value, and it only
    ''' changes through the handlers in this class.
    ''' </summary>
    Public Property TransportStatus As QuickRecorderTransportStatusEnum
        Private Set(value As QuickRecorderTransportStatusEnum)
            If Not _TransportStatus.Equals(value) Then
                _TransportStatus = value
                NotifyPropertyChanged("TransportStatus")
            End If
        End Set

        Get
            Return _TransportStatus
        End Get
    End Property

    Public Property PlayPauseCommand As New DelegateCommand(AddressOf PlayPauseToggle, AddressOf CanPlayPauseSeek)

    ''' <summary>
    ''' Shared by PlayPauseCommand and PlayStopCommand: both need at least one sample in the
    ''' document.
    ''' </summary>
    Private Function CanPlayPauseSeek() As Boolean
        If _AxEditor Is Nothing Then Return False

        Return _AxEditor.Editor.Position.TotalSamples > 0
    End Function

    ''' <summary>
    ''' Playing pauses, paused continues, and otherwise playback starts again. TransportStatus is
    ''' set only after the editor call succeeds, so a swallowed exception leaves it unchanged.
    ''' </summary>
    Private Sub PlayPauseToggle()
        With _AxEditor.Editor.Position
            ' Does nothing, not even pause or continue, when there is no audio.
            If .TotalSamples <= 0 Then Return

            Select Case _AxEditor.Status
                Case PSQAudioEditorAx.PSQAudioEditorStatus.Playing
                    Try
                        _AxEditor.Pause()
                        TransportStatus = QuickRecorderTransportStatusEnum.Paused
                    Catch ex As Exception
                    End Try
                Case PSQAudioEditorAx.PSQAudioEditorStatus.PlayingPause
                    Try
                        _AxEditor.Continue()
                        TransportStatus = QuickRecorderTransportStatusEnum.Playing
                    Catch ex As Exception
                    End Try
                Case Else
                    ' From stopped, playback restarts at 0 when the cursor is at or past the end,
                    ' otherwise it starts at the selection start.
                    If .CurrentPosition >= .TotalSamples Then .CurrentPosition = 0 Else .CurrentPosition = .StartSelect

                    Try
                        _AxEditor.Play(PlayTypeConstants.PlayNormal)
                        TransportStatus = QuickRecorderTransportStatusEnum.Playing
                    Catch ex As Exception
                    End Try
            End Select
        End With

        UpdateButtons()

        Try
            _AxEditor.Focus()
        Catch ex As Exception
        End Try
    End Sub

    Public Property StopPlaybackCommand As New DelegateCommand(AddressOf StopPlayback, AddressOf CanStopPlayback)

    ''' <summary>
    ''' Stop is offered while recording, and during playback or pause when TotalSamples is not
    ''' negative; when stopped it is never offered.
    ''' </summary>
    Private Function CanStopPlayback() As Boolean
        If Me._AxEditor Is Nothing Then Return False

        With _AxEditor.Editor
            Select Case _AxEditor.Status
                Case PSQAudioEditorAx.PSQAudioEditorStatus.Playing, PSQAudioEditorAx.PSQAudioEditorStatus.PlayingPause
                    If .Position.TotalSamples < 0 Then
                        Return False
                    Else
                        Return True
                    End If

                Case PSQAudioEditorAx.PSQAudioEditorStatus.Recording
                    Return True

            End Select
        End With
        Return False
    End Function

    Private Sub StopPlayback()
        ' The status is captured before Stop, because afterwards the editor no longer reports
        ' Recording and the length refresh would be skipped.
        Dim s = _AxEditor.Status

        _AxEditor.Stop()
        TransportStatus = QuickRecorderTransportStatusEnum.Stopped

        'If recording then update duration
        If s = PSQAudioEditorAx.PSQAudioEditorStatus.Recording Then CheckAndUpdateTimes()

        UpdateButtons()
        Try
            _AxEditor.Focus()
        Catch ex As Exception
        End Try
    End Sub

    Public Property PlayStopCommand As New DelegateCommand(AddressOf PlayStopToggle, AddressOf CanPlayPauseSeek)
    ''' <summary>
    ''' Switches on TransportStatus rather than the editor status; in the Recording state it does
    ''' nothing.
    ''' </summary>
    Private Sub PlayStopToggle()
        Select Case _TransportStatus
            Case QuickRecorderTransportStatusEnum.Paused, QuickRecorderTransportStatusEnum.Stopped
                PlayPauseToggle()
            Case QuickRecorderTransportStatusEnum.Playing
                StopPlayback()
            Case Else
        End Select
    End Sub

    Public Property PrimaryActionCommand As New DelegateCommand(AddressOf DoPrimaryAction, AddressOf CanDoPrimaryAction)

    ''' <summary>
    ''' Enabled for playing, paused, recording and stopped; any other editor status disables the
    ''' primary button.
    ''' </summary>
    Private Function CanDoPrimaryAction() As Boolean
        If _IsLoading Then
            Return False
        ElseIf _AxEditor Is Nothing Then
            Return False
        End If

        Select Case _AxEditor.Status
            Case PSQAudioEditorAx.PSQAudioEditorStatus.Playing,
                 PSQAudioEditorAx.PSQAudioEditorStatus.PlayingPause
                Return True

            Case PSQAudioEditorAx.PSQAudioEditorStatus.Recording
                Return True

            Case PSQAudioEditorAx.PSQAudioEditorStatus.Stopped
                Return True

            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' When stopped, an existing recording is played and an empty document starts recording.
    ''' Playing stops playback, and recording stops and refreshes the length; in the paused state
    ''' only the focus call runs.
    ''' </summary>
    Private Sub DoPrimaryAction()
        Select Case _AxEditor.Status
            Case PSQAudioEditorAx.PSQAudioEditorStatus.Stopped
                If HasRecording Then
                    PlayStopToggle()
                Else

                    '******************************************************************************************
                    'Leaving all audio editors the same ***including radio stations
                    '******************************************************************************************

                    Dim fTemp As Short
                    fTemp = 0

                    If fTemp > 0 Then
                        _AxEditor.Editor.Recorder.AccuEnabled = True
                        _AxEditor.Editor.Recorder.AccuAttackTime = 10
                        _AxEditor.Editor.Recorder.AccuAttackLevel = ToRange(ConvertPercentageToDecibels(fTemp), -92, 0)
                        _AxEditor.Editor.Recorder.AccuReleaseLevel = -92
                        _AxEditor.Editor.Recorder.AccuReleaseTime = 86400000
                    Else
                        _AxEditor.Editor.Recorder.AccuEnabled = False
                    End If

                    Try

                        ' The title box is filled only when empty, and the recording flags and
                        ' edited state are set only after Record succeeds. A failure is reported
                        ' through the debug error path and changes no state.
                        _AxEditor.Editor.Record(RecordTypeConstants.RecordNormal)

                        If ItemTitleTextBox.Text = "" Then ItemTitleTextBox.Text = GetNewTitle()
                        TransportStatus = QuickRecorderTransportStatusEnum.Recording
                        HasRecording = True
                        SetAudioEdited()
                        UpdateButtons()

                    Catch ex As Exception
                        ___BRDebug.ReportError("starting recording because of a problem with your soundcard or the configuration of the software", ex, False)
                    End Try
                End If

            Case PSQAudioEditorAx.PSQAudioEditorStatus.Playing
                PlayStopToggle()

            Case PSQAudioEditorAx.PSQAudioEditorStatus.Recording
                Try
                    ' A failing Stop is ignored, and the transport is still shown as stopped, with
                    ' the final length refreshed.
                    _AxEditor.Stop()
                Catch ex As Exception
                End Try
                TransportStatus = QuickRecorderTransportStatusEnum.Stopped

                CheckAndUpdateTimes()

                UpdateButtons()

        End Select

        Try
            _AxEditor.Focus()
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Update Buttons"

    ''' <summary>
    ''' Queues CanExecute refreshes for the eight main commands through BeginInvoke, so it can be
    ''' called safely from inside editor event handlers; the refresh runs after the current handler
    ''' returns.
    ''' </summary>
    Public Sub UpdateButtons()
        Dim eAxStatus = _AxEditor.Status

        Application.Current.Dispatcher.BeginInvoke(
        Sub()
            NewItemCommand.RaiseCanExecuteChanged()
            AutoProcessRecordingCommand.RaiseCanExecuteChanged()
            SaveMediaItemCommand.RaiseCanExecuteChanged()
            SmoothEditCommand.RaiseCanExecuteChanged()
            DisplaySettingsCommand.RaiseCanExecuteChanged()
            PlayPauseCommand.RaiseCanExecuteChanged()
            StopPlaybackCommand.RaiseCanExecuteChanged()
            PrimaryActionCommand.RaiseCanExecuteChanged()

        End Sub)

    End Sub

#End Region


#Region "Auto-Process"

    ''' <summary>
    ''' Holds the auto-process options. The five on/off flags are synchronised with user
    ''' preferences, the trim thresholds are fixed at 0.25, and the compressor values are plain
    ''' public fields that raise no change notifications.
    ''' </summary>
    Public Class AutoProcessParams
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Private _AutoTop As Boolean = True
        Public Property AutoTop As Boolean
            Set(value As Boolean)
                If Not _AutoTop.Equals(value) Then
                    _AutoTop = value
                    NotifyPropertyChanged("AutoTop")
                End If
            End Set
            Get
                Return _AutoTop
            End Get
        End Property

        ''' <summary>
        ''' A percentage converted with PercentToDB into the head-trim level; the tail threshold
        ''' below is used the same way.
        ''' </summary>
        Private ReadOnly _AutoTopThreshold As Single = 0.25
        Public ReadOnly Property AutoTopThreshold As Single
            Get
                Return _AutoTopThreshold
            End Get
        End Property

        Private _AutoTail As Boolean = True
        Public Property AutoTail As Boolean
            Set(value As Boolean)
                If Not _AutoTail.Equals(value) Then
                    _AutoTail = value
                    NotifyPropertyChanged("AutoTail")
                End If
            End Set
            Get
                Return _AutoTail
            End Get
        End Property

        Private ReadOnly _AutoTailThreshold As Single = 0.25
        Public ReadOnly Property AutoTailThreshold As Single
            Get
                Return _AutoTailThreshold
            End Get
        End Property

        Private _Normalise As Boolean = True
        Public Property Normalise As Boolean
            Set(value As Boolean)
                If Not _Normalise.Equals(value) Then
                    _Normalise = value
                    NotifyPropertyChanged("Normalise")
                End If
            End Set
            Get
                Return _Normalise
            End Get
        End Property

        ''' <summary>
        ''' Used both by the normalise step and by the pre-compression normalise; a value of 0 or
        ''' less skips both.
        ''' </summary>
        Private _NormaliseLevelPeak As Single = 63
        Public Property NormaliseLevelPeak As Single
            Set(value As Single)
                If Not _NormaliseLevelPeak.Equals(value) Then
                    _NormaliseLevelPeak = value
                    NotifyPropertyChanged("NormaliseLevelPeak")
                End If
            End Set
            Get
                Return _NormaliseLevelPeak
            End Get
        End Property

        Private _Compand As Boolean = True
        Public Property Compand As Boolean
            Set(value As Boolean)
                If Not _Compand.Equals(value) Then
                    _Compand = value
                    NotifyPropertyChanged("Compand")
                End If
            End Set
            Get
                Return _Compand
            End Get
        End Property

        ''' <summary>
        ''' CompressThreshold is a percentage converted to decibels before use; CompressPercent and
        ''' CompressAttackMs go to the compressor unchanged.
        ''' </summary>
        Public CompressThreshold As Integer = 15
        Public CompressPercent As Integer = 80
        Public CompressAttackMs As Integer = 100


        Private _AutoExtro As Boolean = True
        Public Property AutoExtro As Boolean
            Set(value As Boolean)
                If Not _AutoExtro.Equals(value) Then
                    _AutoExtro = value
                    NotifyPropertyChanged("AutoExtro")
                End If
            End Set
            Get
                Return _AutoExtro
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The instance the CurrentUser setter fills and ProcessUserLoggingOut reads back; if the
    ''' setter replaces it, the replacement is what gets written to preferences.
    ''' </summary>
    Private _AutoProcessSettings As New AutoProcessParams
    Public Property AutoProcessSettings As AutoProcessParams
        Set(value As AutoProcessParams)
            If _AutoProcessSettings Is Nothing OrElse (Not _AutoProcessSettings.Equals(value)) Then
                _AutoProcessSettings = value
                NotifyPropertyChanged("AutoProcessSettings")
            End If
        End Set
        Get
            Return _AutoProcessSettings
        End Get
    End Property


    Private _IsAutoProcessed As Boolean
    ''' <summary>
    ''' Decides what the auto-process command does: False applies processing, True undoes it from
    ''' the saved WAV. ClearDetails resets it to False.
    ''' </summary>
    Public Property IsAutoProcessed As Boolean
        Set(value As Boolean)
            If Not _IsAutoProcessed.Equals(value) Then
                _IsAutoProcessed = value
                NotifyPropertyChanged("IsAutoProcessed")
            End If
        End Set
        Get
            Return _IsAutoProcessed
        End Get
    End Property

    Public Property AutoProcessRecordingCommand As New DelegateCommand(AddressOf AutoProcessRecording, AddressOf CanAutoProcessRecording)
    ''' <summary>
    ''' Requires a stopped editor, no auto-process run in progress and a non-empty document.
    ''' </summary>
    Private Function CanAutoProcessRecording() As Boolean
        If _AxEditor Is Nothing Then Return False
        If _AxEditor.Status <> PSQAudioEditorAx.PSQAudioEditorStatus.Stopped Then Return False
        If _AutoProcessingActive Then Return False

        Return (_AxEditor.GetTotalLength > TimeSpan.Zero)
    End Function


    Private _AutoProcessingActive As Boolean = False
    Private Sub AutoProcessRecording()
        ' Repeats the CanExecute conditions, so a direct call while playing or mid-process does
        ' nothing.
        If Me.CanAutoProcessRecording = False Then Return

        _AutoProcessingActive = True
        AutoProcessRecordingCommand.RaiseCanExecuteChanged()

        If _IsAutoProcessed Then
            Dim x = _AxEditor
            ' The undo path replaces all audio with the saved WAV and deletes it. The flag is
            ' cleared and the item marked edited even when the file no longer exists, in which
            ' case the audio stays processed.
            If IO.File.Exists(_PreAutoProcessTempFilename) Then
                DisplayProgressBar("Undo Auto-process...")
                x.SelectAll()
                x.Editor.DeleteSelect()
                x.Editor.PasteFromFile(_PreAutoProcessTempFilename)
                CleanupPreAutoProcessTempFile()
                HideProgressBar()
            End If

            IsAutoProcessed = False
            SetAudioEdited()

            _AutoProcessingActive = False
            AutoProcessRecordingCommand.RaiseCanExecuteChanged()

            Me.MetricsWatcher.TrackEvent("UndoAutoProcessRecording")
        Else
            Dim cntEffects As New Dictionary(Of String, Double)

            Using oWaitCursor = New WaitCursor
                DisplayProgressBar("Auto-processing...")

                'Save current to temp file so it can be undone
                _PreAutoProcessTempFilename = GetTempFilename(GetAudioTempPath(), "WAV")
                ' The undo copy is written as 16-bit PCM at the document's current frequency and
                ' channels. This changes the editor's FileFormat, which SaveMediaItem sets again
                ' before its own save.
                With _AxEditor
                    .Editor.FileFormat.SetFormatPCM(.Editor.FileInfo.Frequency, .Editor.FileInfo.Channels, BitsPerSampleConstants.bps16)
                    .Editor.Save(_PreAutoProcessTempFilename, False, FormatTypeConstants.WAV)
                End With

                With _AutoProcessSettings
                    Dim oAudioTransform = New PSqAUDIOTRANSFORM2Lib.AudioTransform2

                    ' Each stage selects the whole recording first, so it applies to all of it.
                    ' With the defaults, the order is: trim head, trim tail, normalise, compress,
                    ' then normalise again.
                    If .AutoTop Then
                        cntEffects("autoTopThreshold") = .AutoTopThreshold
                        DisplayProgressBar("Auto-Top...")
                        Dim dbTemp As Single = oAudioTransform.PercentToDB(.AutoTopThreshold)
                        _AxEditor.SelectAll()
                        _AxEditor.Editor.Transform.Trim(dbTemp, 0, TrimConstants.TrimHead)
                    End If

                    If .AutoTail Then
                        cntEffects("autoTailThreshold") = .AutoTailThreshold
                        DisplayProgressBar("Auto-Tail...")
                        Dim dbTemp As Single = oAudioTransform.PercentToDB(.AutoTailThreshold)
                        _AxEditor.SelectAll()
                        _AxEditor.Editor.Transform.Trim(dbTemp, 0, TrimConstants.TrimTail)
                    End If

                    If .Compand Then
                        cntEffects("compressThreshold") = .CompressThreshold

                        DisplayProgressBar("Pre-Processing...")
                        ' Compand normalises before compressing when the peak is above 0; the
                        ' separate Normalise step below may normalise the result a second time.
                        If .NormaliseLevelPeak > 0 Then
                            _AxEditor.SelectAll()
                            _AxEditor.Editor.Transform.Normalize(.NormaliseLevelPeak, True)
                        End If

                        DisplayProgressBar("Processing...")
                        _AxEditor.SelectAll()
                        _AxEditor.Editor.Transform.Compressor(oAudioTransform.PercentToDB(.CompressThreshold), .CompressPercent, .CompressAttackMs)
                    End If

                    If .Normalise And .NormaliseLevelPeak > 0 Then
                        cntEffects("normaliseLevelPeak") = .NormaliseLevelPeak
                        DisplayProgressBar("Normalising...")
                        _AxEditor.SelectAll()
                        _AxEditor.Editor.Transform.Normalize(.NormaliseLevelPeak, True)
                    End If

                End With

                HideProgressBar()
            End Using

            ' The metrics include only the stages that ran, for example autoTopThreshold 0.25 when
            ' Auto-Top was on.
            Me.MetricsWatcher.TrackEvent("AutoProcessRecording", Nothing, cntEffects)

            _AutoProcessingActive = False
            ' Set after processing so the next run of the command undoes it; the processed audio
            ' counts as an unsaved edit.
            IsAutoProcessed = True
            AutoProcessRecordingCommand.RaiseCanExecuteChanged()
            SetAudioEdited()
        End If
    End Sub

#End Region

#Region "Ribbon"

    ''' <summary>
    ''' Casts the sender to the ribbon type and passes it to the shared ribbon setup helper; with no
    ''' Handles clause, this handler is attached from markup.
    ''' </summary>
    Private Sub Ribbon_Loaded(sender As Object, e As RoutedEventArgs)
        Dim oRibbon = DirectCast(sender, DevComponents.WpfRibbon.Ribbon)

        DevCompRibbon.SetupRibbon(oRibbon, True)
    End Sub

    Private Sub Ribbon_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' A right-button release on the ribbon is marked handled, so it goes no further up the
        ' visual tree.
        If e.ChangedButton = Input.MouseButton.Right And e.ButtonState = Input.MouseButtonState.Released Then e.Handled = True
    End Sub

#End Region

End Class
