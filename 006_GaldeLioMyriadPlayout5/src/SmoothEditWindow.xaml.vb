Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms.Integration

Imports GaldeLio.Common5
Imports GaldeLio.Common5.Languages
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.Metrics

Imports GaldeLio.Licensing.WPF
Imports GaldeLio.Multimedia5

Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadAXWrappers5
Imports GaldeLio.Controls5

Imports DevComponents.WPF.Controls
Imports DevComponents.WpfRibbon

Imports Newtonsoft.Json

Imports Prism.Commands

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class SmoothEditWindow
    Inherits RibbonWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Declared Private, so outside code can subscribe only through the INotifyPropertyChanged
    ''' interface, which is how WPF bindings attach. The class itself raises it with RaiseEvent.
    ''' </summary>
    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    Private Const NEW_MEDIA_STRING As String = "New Media"


    ''' <summary>
    ''' WithEvents: assigning a new item moves every Handles _MediaItem handler from the old
    ''' instance to the new one, and assigning Nothing detaches them. The same holds for every
    ''' WithEvents field in this class.
    ''' </summary>
    Private WithEvents _MediaItem As MediaItem
    Private WithEvents _MediaItemScheduling As MediaItemScheduling
    Private _MyriadDatabase As MyriadDatabase


    'Temporary Path - When passed a MediaItem, this is a temporary path to load the audio from, to allow us to import an item to the library
    'and then display it from there
    Private _TemporaryPathOverride As String

    ''' <summary>
    ''' Flag for use with the files to play list, to signify the system is waiting for a media insert to complete before moving onto the next item
    ''' This helps the system from trying to extract a file that isn't fully copied before the transfer is complete
    ''' </summary>
    Private _PadInsertInsertInProgress As Boolean

    'Audio Editor Commands


#Region " Artist Properties and Commands "


#End Region


#Region " AutoFix Album names command "

#End Region

#Region " Visibility Related Properties "

#End Region

#Region " Timing Editor Definitions "

    ''' <summary>
    ''' Not WithEvents, so pointing this at one of the editors above attaches no extra handlers.
    ''' Their events still arrive only through the WithEvents fields.
    ''' </summary>
    Private _SelectedTimingEditor As MediaTimingEditor
    Private _InhibitUpdatingMarkers As Boolean

    ''' <summary>
    ''' Until assigned this holds the enum's zero value, whether or not that value is a named
    ''' member.
    ''' </summary>
    Private _EditorUpdatingTiming As MediaItemTimingPointsEnum
    Private _EditorMarkersBeingUpdated As Boolean

#End Region

    ''' <summary>
    ''' Command to select the external editor's Content Type
    ''' </summary>
    Private _SelectContentTypeCommand As DelegateCommand(Of MediaItem.ContentTypesEnum?)


#Region " Categories "

    ''' <summary>
    ''' All the possible categories for all item types
    ''' </summary>
    Private _AllCategories As ObservableCollection(Of StationAttribute)

    ''' <summary>
    ''' This holds all the categories for each type, and is then broken down in _
    ''' the CategoriesByItemType property
    ''' </summary>
    Private ReadOnly _CategoriesByItemType As Dictionary(Of MediaItemTypes, ObservableCollection(Of StationAttribute))

#End Region


#Region " Secondary Version Properties and Commands "


    Private WithEvents _RelatedMediaItemsViewModel As MediaItemsViewModel


    Private _RemoveMediaListItemCommand As DelegateCommand(Of MediaItemViewModel)
    Private _AddMediaListItemCommand As DelegateCommand

#End Region

    Private _HasCommands As Boolean

    Private _AvailableCommands As List(Of SmoothEditCommandCategory)

#Region " Audio Editor "

    ''' <summary>
    ''' Content inside a WindowsFormsHost is drawn by Win32 above all WPF content in its area, so no
    ''' WPF element in this window can appear over the hosted editor.
    ''' </summary>
    Private WithEvents _EditorHost As WindowsFormsHost
    Private _ProcessingEndOperation As Boolean
    Private _OpenFullEditCommand As DelegateCommand
    Private _ScanningWaveform As Boolean
    Private _ScanWaveformCommand As DelegateCommand
    Private WithEvents _Player As MediaPlayerLocal
    Private _CurrentLevels As LevelsStructure
    Private _ZoomCommand As DelegateCommand(Of SmoothEditZoomModeEnum?)

#End Region

#Region " Progress and Window State "

    Private _LastProgressPercent As Double
    Private WithEvents _Progress As ProgressClass
    Private _ProgressVisible As Boolean
    Private _WindowCaption As String
    Private _IsLoaded As Boolean
    Private _IsLoading As Boolean
    Private _SaveCloseCommand As DelegateCommand
    Private _IsSaving As Boolean
    Private _SaveMediaItemCommand As DelegateCommand
    Private _DeleteMediaItemCommand As DelegateCommand
    ''' <summary>
    ''' Brushes are DispatcherObjects, so one created off the UI thread must be frozen before WPF
    ''' controls can use it.
    ''' </summary>
    Private _TextColorBrush As Brush

#End Region

#Region " Images and Notes "

    Private _NoteTypes As ObservableCollection(Of NoteType)

#End Region

    Private _MediaDevices As MediaDevicesSettings
    ''' <summary>
    ''' Public, unlike the other state fields, so code outside this class can set it directly, and
    ''' doing so raises no PropertyChanged.
    ''' </summary>
    Public _InhibitUnloading As Boolean
    ''' <summary>
    ''' Invoking this while it is Nothing throws NullReferenceException, so calls need a Nothing
    ''' check.
    ''' </summary>
    Private _CloseDelegate As HandleCloseDelegate
    Private _PreviousMediaItemCommand As DelegateCommand
    Private _NextMediaItemCommand As DelegateCommand

#Region " Position and Selection "

    Private _SelectedLength As TimeSpan
    Private _CurrentPosition As TimeSpan
    Private _CurrentPositionProgress As Single
    Private _CurrentPositionSection As MediaPlayerState.CurrentSectionEnum

#End Region

#Region " Import and Export "

    Private WithEvents _CopyAudioFile As CopyAudioFile
    Private WithEvents _PeakFile As PeakFile
    Private _IsEdited As Boolean
    Private _IsAudioEdited As Boolean
    Private _ImportFileCommand As DelegateCommand
    Private _ExportTransportFileCommand As DelegateCommand
    Private _ExportMediaFileCommand As DelegateCommand
    Private _ExportSectionToMediaItemCommand As DelegateCommand

#End Region

#Region " Transport "

    Private _PlayMode As PSQAudioEditorAx.PlayModeEnum
    Private _TransportStatus As SmoothEditTransportStatusEnum

#End Region

#Region " External Editor "

    ''' <summary>
    ''' Process raises Exited only when EnableRaisingEvents is True. It raises it on a thread pool
    ''' thread unless SynchronizingObject is set, so handlers that touch WPF controls need the
    ''' Dispatcher.
    ''' </summary>
    Private WithEvents _ExternalEditorProcess As Process

#End Region

#Region " Information and Rights "

    Private _AvailableComposers As List(Of String)
    Private _AvailableLyricists As List(Of String)
    Private _AvailablePublishers As List(Of String)
    Private _AvailablePromoters As List(Of String)
    Private _AvailableAddresss As List(Of String)
    Private _AvailablePRSs As List(Of String)
    Private _AvailableCopyrightCustom1s As List(Of String)
    Private _AvailableCopyrightCustom2s As List(Of String)
    Private _AvailableCopyrightCustom3s As List(Of String)
    Private _AvailableCopyrightCustom4s As List(Of String)

#End Region

#Region " Loops "

    Private WithEvents _Loops As TrulyObservableCollection(Of MediaLoopTiming)

#End Region

#Region " Hour Restrictions "

    ''' <summary>
    ''' Has three states and starts as Nothing. In VB a comparison against Nothing yields Nothing,
    ''' which an If treats as False, so test HasValue before comparing.
    ''' </summary>
    Private _HourRestrictionsCellDownValue As Boolean?
    Private _HourRestrictionsPresets As ObservableCollection(Of PresetItem)
    Private _SelectedHourRestrictionPreset As PresetItem

#End Region

    ''' <summary>
    ''' ReadOnly, so it can be assigned only here or in a constructor.
    ''' </summary>
    Public ReadOnly Property ShowKeyboardShortcutsCommand As DelegateCommand


End Class
