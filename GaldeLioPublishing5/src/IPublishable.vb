Imports System.Windows

''' <summary>
''' An item that an IPublisher can publish.
''' </summary>
Public Interface IPublishable

    ''' <summary>
    ''' The element the item's windows are placed over.
    ''' </summary>
    Property ParentElement As FrameworkElement

End Interface
