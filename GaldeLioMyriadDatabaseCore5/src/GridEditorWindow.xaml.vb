Imports System.Windows

''' <summary>
''' Edits rows of a table (their properties are the columns); rows can be added and removed.
''' ShowDialog is True when the user clicks OK.
''' </summary>
Partial Public Class GridEditorWindow

    ''' <summary>
    ''' A setting kept by name.
    ''' </summary>
    Public Class NameValueRow
        Public Property Name As String = ""
        Public Property Value As String = ""
    End Class

    ''' <summary>
    ''' rows: a List(Of T) whose T has a constructor without parameters, for the rows added.
    ''' </summary>
    Public Sub New(title As String, rows As IList)
        InitializeComponent()
        Me.Title = title
        Me.Rows = rows
        RowsGrid.ItemsSource = rows
    End Sub

    ''' <summary>
    ''' The rows as edited.
    ''' </summary>
    Public ReadOnly Property Rows As IList

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        RowsGrid.CommitEdit(Controls.DataGridEditingUnit.Row, True)
        DialogResult = True
    End Sub

End Class
