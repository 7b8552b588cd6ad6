Imports System.ComponentModel

Public Class CopyrightReportFile
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Protected Friend, so other code in the assembly and derived classes can raise the event too;
    ''' propName must match the property's name exactly, because the setters below pass it as a
    ''' literal string.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _Filename As String
    Public Property Filename() As String
        Get
            Return _Filename
        End Get
        Set(value As String)
            ' A stored Nothing always counts as a change, so assigning Nothing twice raises the
            ' event each time; assigning Nothing over a value also notifies, because
            ' String.Equals(Nothing) is False.
            If _Filename Is Nothing OrElse Not _Filename.Equals(value) Then
                _Filename = value
                NotifyPropertyChanged("Filename")
            End If
        End Set
    End Property

    Private _Version As Version
    Public Property Version() As Version
        Get
            Return _Version
        End Get
        Set(value As Version)
            If _Version Is Nothing OrElse Not _Version.Equals(value) Then
                _Version = value
                NotifyPropertyChanged("Version")
            End If
        End Set
    End Property

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            If _Name Is Nothing OrElse Not _Name.Equals(value) Then
                _Name = value
                NotifyPropertyChanged("Name")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as a comma, so an instance whose separator is never assigned still reads back a
    ''' usable separator.
    ''' </summary>
    Private _CsvExportSeparator As String = ","
    Public Property CsvExportSeparator() As String
        Get
            Return _CsvExportSeparator
        End Get
        Set(value As String)
            If _CsvExportSeparator Is Nothing OrElse Not _CsvExportSeparator.Equals(value) Then
                _CsvExportSeparator = value
                NotifyPropertyChanged("CsvExportSeparator")
            End If
        End Set
    End Property

    Private _CollateResults As Boolean
    Public Property CollateResults() As Boolean
        Get
            Return _CollateResults
        End Get
        Set(value As Boolean)
            ' Boolean Equals compares by value, so setting the same flag again raises nothing.
            If Not _CollateResults.Equals(value) Then
                _CollateResults = value
                NotifyPropertyChanged("CollateResults")
            End If
        End Set
    End Property

    Private _IncludePreview As Boolean
    Public Property IncludePreview() As Boolean
        Get
            Return _IncludePreview
        End Get
        Set(value As Boolean)
            If Not _IncludePreview.Equals(value) Then
                _IncludePreview = value
                NotifyPropertyChanged("IncludePreview")
            End If
        End Set
    End Property

    Private _Columns As New List(Of CopyrightReports.CopyrightReportColumn)
    Public Property Columns() As List(Of CopyrightReports.CopyrightReportColumn)
        Get
            Return _Columns
        End Get
        Set(value As List(Of CopyrightReports.CopyrightReportColumn))
            ' List.Equals compares references, so a new list with identical contents still
            ' notifies, while adding or removing items in the current list raises no event.
            If _Columns Is Nothing OrElse Not _Columns.Equals(value) Then
                _Columns = value
                NotifyPropertyChanged("Columns")
            End If
        End Set
    End Property

End Class
