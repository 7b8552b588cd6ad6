''' <summary>
''' A named set of settings (Newtonsoft JSON) that can be applied again, such as an item's hour
''' restrictions.
''' </summary>
Public Class PresetItem

    Public Property PresetName As String = ""

    Public Property PresetSettings As String = ""

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, PresetItem)
        Return other IsNot Nothing AndAlso other.PresetName = PresetName AndAlso other.PresetSettings = PresetSettings
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(PresetName, "").GetHashCode()
    End Function

    Public Overrides Function ToString() As String
        Return PresetName
    End Function

End Class

''' <summary>
''' The presets kept in a Myriad database, by type and name: each is the setting
''' "Presets.{type number}.{name}" of [Settings], its value the preset's settings.
''' </summary>
Public NotInheritable Class Presets

    ''' <summary>
    ''' The kinds of preset. MediaHourRestrictionsPreset is another name for HourRestrictionsPreset.
    ''' </summary>
    Public Enum PresetTypeEnum
        HourRestrictionsPreset = 0
        MediaHourRestrictionsPreset = HourRestrictionsPreset
    End Enum

    Private Sub New()
    End Sub

    Private Shared Function SettingName(presetType As PresetTypeEnum, presetName As String) As String
        Return $"Presets.{CInt(presetType)}.{presetName}"
    End Function

    ''' <summary>
    ''' The presets of that type, by name; none when they can't be read (reported unless silent).
    ''' </summary>
    Public Shared Function ReadPresets(database As MyriadDatabaseBase, presetType As PresetTypeEnum, silent As Boolean) As List(Of PresetItem)
        Dim result As New List(Of PresetItem)
        Dim prefix = SettingName(presetType, "")
        Try
            Using connection As SqlConnection = database.GetNewDbConnection(silent),
                  command As New SqlCommand("SELECT [Name], [Value] FROM [Settings] WHERE [Name] LIKE @Prefix ORDER BY [Name]", connection)
                command.Parameters.AddWithValue("@Prefix", prefix & "%")
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(New PresetItem With {.PresetName = reader.GetString(0).Substring(prefix.Length), .PresetSettings = reader.GetString(1)})
                    End While
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"reading the presets of type {presetType}", ex, silent)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Keeps the preset, replacing one of that type and name. False when it can't be written.
    ''' </summary>
    Public Shared Function SavePreset(database As MyriadDatabaseBase, presetType As PresetTypeEnum, preset As PresetItem) As Boolean
        Return Execute(database, "DELETE FROM [Settings] WHERE [Name] = @Name; INSERT INTO [Settings] ([Name], [Value]) VALUES (@Name, @Value)",
                       SettingName(presetType, preset.PresetName), If(preset.PresetSettings, ""), False, $"saving the preset '{preset.PresetName}'")
    End Function

    ''' <summary>
    ''' Removes the preset of that type and name; False when there is none or it can't be removed.
    ''' </summary>
    Public Shared Function DeletePreset(database As MyriadDatabaseBase, presetType As PresetTypeEnum, presetName As String, silent As Boolean) As Boolean
        Return Execute(database, "DELETE FROM [Settings] WHERE [Name] = @Name", SettingName(presetType, presetName), Nothing, silent, $"deleting the preset '{presetName}'")
    End Function

    Private Shared Function Execute(database As MyriadDatabaseBase, sql As String, name As String, value As String, silent As Boolean, what As String) As Boolean
        Try
            Using connection As SqlConnection = database.GetNewDbConnection(silent), transaction As SqlTransaction = connection.BeginTransaction(),
                  command As New SqlCommand(sql, connection, transaction)
                command.Parameters.AddWithValue("@Name", name)
                If value IsNot Nothing Then command.Parameters.AddWithValue("@Value", value)
                Dim count = command.ExecuteNonQuery()
                transaction.Commit()
                Return count > 0
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError(what, ex, silent)
            Return False
        End Try
    End Function

End Class
