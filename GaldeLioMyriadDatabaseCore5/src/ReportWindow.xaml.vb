Imports System.Windows

''' <summary>
''' A report: a line for each finding, each about a place it refers to (an hour of the log, an
''' item of it). Double-clicking a line hands it to OpenReportItemDelegate, which opens the place.
''' </summary>
Partial Public Class ReportWindow

    Public Delegate Sub OpenReportItemFunction(sender As ReportWindow, e As OpenResultItemEventArgs)

    ''' <summary>
    ''' A line of the report.
    ''' </summary>
    Public Class ReportItem
        Public Property Caption As String = ""
        Public Property Text As String = ""
        ''' <summary>
        ''' What the line is about: an hour of the log (its start, a UTC Date) or a log item (its
        ''' LogItemSequence).
        ''' </summary>
        Public Property Reference As Object
    End Class

    Public Class OpenResultItemEventArgs
        Inherits EventArgs

        Public Sub New(item As ReportItem)
            Me.Item = item
        End Sub

        Public ReadOnly Property Item As ReportItem
    End Class

    Public Sub New(title As String, items As List(Of ReportItem))
        InitializeComponent()
        Me.Title = title
        ItemsGrid.ItemsSource = items
    End Sub

    Public Property OpenReportItemDelegate As OpenReportItemFunction

    Private Sub ItemsGrid_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles ItemsGrid.MouseDoubleClick
        Dim item = TryCast(ItemsGrid.SelectedItem, ReportItem)
        If item IsNot Nothing AndAlso OpenReportItemDelegate IsNot Nothing Then OpenReportItemDelegate.Invoke(Me, New OpenResultItemEventArgs(item))
    End Sub

End Class
