Imports System.Windows

''' <summary>
''' A service that items can be published to. The host creates the publisher with its settings,
''' lets the user edit the item, checks the authorisation and then publishes the item.
''' </summary>
Public Interface IPublisher

    ''' <summary>
    ''' Whether the user may change the publisher's settings.
    ''' </summary>
    Property CanEditSettings As Boolean

    ''' <summary>
    ''' When set, nothing is shown to the user: whatever would need the user fails instead.
    ''' </summary>
    Property SilentMode As Boolean

    ''' <summary>
    ''' The settings the publisher was created with; the host saves them when IsEdited is set.
    ''' </summary>
    ReadOnly Property Settings As PublishSettingsBase

    ''' <summary>
    ''' The element the publisher's windows are placed over, unless ParentRect is set.
    ''' </summary>
    Property ParentElement As FrameworkElement

    ''' <summary>
    ''' The screen area the publisher's windows are centred over; Rect.Empty for none.
    ''' </summary>
    Property ParentRect As Rect

    ''' <summary>
    ''' Where PublishItemAsync reports its progress; may be Nothing.
    ''' </summary>
    Property Progress As ProgressClass

    ''' <summary>
    ''' Lets the user edit the item; a new item is created when item is Nothing. True when the
    ''' user accepted it.
    ''' </summary>
    Function EditItem(ByRef item As IPublishable) As Boolean

    ''' <summary>
    ''' Publishes the item. Throws when it fails.
    ''' </summary>
    Function PublishItemAsync(item As IPublishable) As Task(Of Boolean)

    ''' <summary>
    ''' True when the stored authorisation is valid, or the user has just signed in.
    ''' </summary>
    Function CheckIsAuthorisedAsync(silent As Boolean) As Task(Of Boolean)

    ''' <summary>
    ''' The name of the account the stored authorisation belongs to.
    ''' </summary>
    Function GetAccountNameFromTokenAsync() As Task(Of String)

End Interface
