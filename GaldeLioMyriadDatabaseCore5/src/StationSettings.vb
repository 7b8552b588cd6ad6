''' <summary>
''' A station's settings kept in the database: the log files its log imports.
''' </summary>
Public Class StationSettings

    Public Class LogImportSettings
        Public Property IsImportEnabled As Boolean
        ''' <summary>
        ''' The log file (<see cref="ScheduledLogFile"/>) to import from.
        ''' </summary>
        Public Property FilePath As String = ""

        Public ReadOnly Property HasFilePath As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(FilePath)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The main (music) log, read by MyriadLog.ImportLogAsync.
    ''' </summary>
    Public Property MainLogs As New LogImportSettings
    ''' <summary>
    ''' The advert log, read by MyriadLog.MergeAdvertLogAsync.
    ''' </summary>
    Public Property AdvertLogs As New LogImportSettings

End Class
