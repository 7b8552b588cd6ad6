Public Class CopyrightReports
    Public Class CopyrightReportResult
        Private _Values As List(Of String)
        Public Property Values() As List(Of String)
            Get
                Return _Values
            End Get
            Set(value As List(Of String))
                ' Replaces the list the constructor created; assigning Nothing here leaves Values
                ' as Nothing for later readers.
                _Values = value
            End Set
        End Property

        ''' <summary>
        ''' Not set by the constructor, so it stays Nothing until assigned.
        ''' </summary>
        Private _PlayLog As MyriadMediaEngineCore5.PlayLogItemViewModel
        Public Property PlayLog() As MyriadMediaEngineCore5.PlayLogItemViewModel
            Get
                Return _PlayLog
            End Get
            Set(value As MyriadMediaEngineCore5.PlayLogItemViewModel)
                _PlayLog = value
            End Set
        End Property

        Public Sub New()
            Values = New List(Of String)
        End Sub

    End Class
    ''' <summary>
    ''' Every property is a plain backing field with no defaults: the strings start as Nothing, and
    ''' Position and Width start at 0.
    ''' </summary>
    Public Class CopyrightReportColumn
        Private _Key As String
        Public Property Key() As String
            Get
                Return _Key
            End Get
            Set(value As String)
                _Key = value
            End Set
        End Property

        Private _Title As String
        Public Property Title() As String
            Get
                Return _Title
            End Get
            Set(value As String)
                _Title = value
            End Set
        End Property

        ''' <summary>
        ''' No range check is made, so negative or duplicate positions are stored as given.
        ''' </summary>
        Private _Position As Integer
        Public Property Position() As Integer
            Get
                Return _Position
            End Get
            Set(value As Integer)
                _Position = value
            End Set
        End Property

        Private _Width As Integer
        Public Property Width() As Integer
            Get
                Return _Width
            End Get
            Set(value As Integer)
                _Width = value
            End Set
        End Property

        Private _FieldSource As String
        Public Property FieldSource() As String
            Get
                Return _FieldSource
            End Get
            Set(value As String)
                _FieldSource = value
            End Set
        End Property
        Private _FieldName As String
        Public Property FieldName() As String
            Get
                Return _FieldName
            End Get
            Set(value As String)
                _FieldName = value
            End Set
        End Property
        Private _FieldFormat As String
        Public Property FieldFormat() As String
            Get
                Return _FieldFormat
            End Get
            Set(value As String)
                _FieldFormat = value
            End Set
        End Property
    End Class

    Public Class PlayLogReportItem
        Private _PlayLogs As List(Of MyriadMediaEngineCore5.PlayLogItemViewModel)
        Public Property PlayLogs() As List(Of MyriadMediaEngineCore5.PlayLogItemViewModel)
            Get
                Return _PlayLogs
            End Get
            Set(value As List(Of MyriadMediaEngineCore5.PlayLogItemViewModel))
                _PlayLogs = value
            End Set
        End Property

        ''' <summary>
        ''' Starts empty so items can be appended at once; the PlayLogs setter may still replace it
        ''' with Nothing.
        ''' </summary>
        Public Sub New()
            PlayLogs = New List(Of MyriadMediaEngineCore5.PlayLogItemViewModel)
        End Sub

    End Class
End Class
