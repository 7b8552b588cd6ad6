''' <summary>
''' The settings kept in a Myriad database ([Settings]), as texts by name.
''' </summary>
Public Class DatabaseSettings

    Private ReadOnly _Database As MyriadDatabase

    Friend Sub New(database As MyriadDatabase)
        _Database = database
        Media = New MediaSettings(Me)
    End Sub

    Public Class MediaSettings

        Private ReadOnly _Settings As DatabaseSettings

        Friend Sub New(settings As DatabaseSettings)
            _Settings = settings
        End Sub

        ''' <summary>
        ''' The highest media id: the setting "Media.MaxMediaId", 99999 when it is not set.
        ''' </summary>
        Public ReadOnly Property MaxMediaId As Integer
            Get
                Return Integer.Parse(_Settings.Setting("Media.MaxMediaId", "99999"), Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property

    End Class

    Public ReadOnly Property Media As MediaSettings

    ''' <summary>
    ''' The setting's value; defaultValue when it is not set or can't be read. Setting it
    ''' replaces the value kept (defaultValue is not read then).
    ''' </summary>
    Public Property Setting(name As String, defaultValue As String) As String
        Get
            Try
                Using connection As SqlConnection = _Database.GetNewDbConnection(),
                      command As New SqlCommand("SELECT [Value] FROM [Settings] WHERE [Name] = @Name", connection)
                    command.Parameters.AddWithValue("@Name", name)
                    Dim value As Object = command.ExecuteScalar()
                    Return If(value Is Nothing OrElse IsDBNull(value), defaultValue, CStr(value))
                End Using
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ReportError($"reading the setting '{name}'", ex)
                Return defaultValue
            End Try
        End Get
        Set(value As String)
            Try
                Using connection As SqlConnection = _Database.GetNewDbConnection(), transaction As SqlTransaction = connection.BeginTransaction(),
                      command As New SqlCommand("DELETE FROM [Settings] WHERE [Name] = @Name; INSERT INTO [Settings] ([Name], [Value]) VALUES (@Name, @Value)", connection, transaction)
                    command.Parameters.AddWithValue("@Name", name)
                    command.Parameters.AddWithValue("@Value", If(value, ""))
                    command.ExecuteNonQuery()
                    transaction.Commit()
                End Using
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ReportError($"writing the setting '{name}'", ex)
            End Try
        End Set
    End Property

End Class
