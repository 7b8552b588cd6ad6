Imports System.Collections.ObjectModel

''' <summary>
''' The tasks running in the background that the main window lists (imports, downloads), each
''' shown by its progress.
''' </summary>
Public Class ActiveTasks

    Public ReadOnly Property CurrentActions As New ObservableCollection(Of ProgressClass)

End Class
