' Holds the state for editing one media item: the item and its database, artists, note types,
' information and custom fields, commands, transport status and display flags. The class contains
' no logic of its own beyond raising change notifications, which are never raised automatically.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5

Public Class SmoothEditDummyVM
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Raises PropertyChanged for the given name. None of the auto-properties call it, so any code
	''' that sets a property must call this with that property's exact name, or bound views keep
	''' showing the old value.
	''' </summary>
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	Public Property MyriadDatabase As MyriadDatabase

	Public Property MediaItem As MediaItem
	Public Property IsLoading As Boolean
	Public Property HasPeakFile As Boolean
	Public Property ShowDescriptions As Boolean
	Public Property ShowTimings As Boolean

	Public Property Progress As ProgressClass
	Public Property ProgressVisible As Boolean

	Public Property NoteTypes As ObservableCollection(Of NoteType)

	Public Property FirstArtist As String
	Public Property HasAdditionalArtists As Boolean
	Public Property AdditionalArtists As ObservableCollection(Of ArtistInfo)

	Public Property MediaInfos As TrulyObservableCollection(Of MediaItemInfo)
	Public Property CommandText As String

	Public Property RelatedMediaItemsViewModel As MediaItemsViewModel

	Public Property OpenEditorMode As EditMediaTypeEnum

	Public Property ShowMediaLength As Boolean
	Public Property ShowTriggerItems As Boolean
	Public Property ShowLoops As Boolean

	Public Property AllowEditInformation As Boolean
	Public Property ExternalEditorActive As Boolean
	Public Property WindowCaption As String
	Public Property CurrentPositionSection As MediaPlayerState.CurrentSectionEnum

	Public Property TransportStatus As SmoothEditTransportStatusEnum

	Public Property TemporaryPathOverride As String

	Public Property CurrentYear As Integer

	Public Property HasMediaSelection As Boolean

	Public Property PlayMode As MyriadAXWrappers5.PSQAudioEditorAx.PlayModeEnum

	Public Property CustomFieldsDisplay As TrulyObservableCollection(Of SmoothEditCustomFieldClass)

	''' <summary>
	''' Set to True at construction, with no setter, so it never changes afterwards.
	''' </summary>
	Public ReadOnly Property HasCommands As Boolean = True
	''' <summary>
	''' Created once with the instance and never replaced, so callers add categories to it; the
	''' collection itself announces each addition.
	''' </summary>
	Public ReadOnly Property AvailableCommands As New ObservableCollection(Of SmoothEditCommandCategory)

End Class
