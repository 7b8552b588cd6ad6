Imports System.Collections.ObjectModel

''' <summary>
''' The kinds of station attribute.
''' </summary>
Public Class AttributeTypeInfo

    ''' <summary>
    ''' Category: the categories that items of an item type are put in, for scheduling.
    ''' </summary>
    Public Enum AttributesTypeEnum
        Category = 0
    End Enum

End Class

''' <summary>
''' A station attribute ([StationAttributes]): a numbered value of a kind, for an item type, that
''' the stations of a family (StationInfo.FamilyStationId) share.
''' </summary>
Public Class StationAttribute

    Public Sub New()
    End Sub

    Public Sub New(familyStationId As Integer, itemType As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer, description As String)
        Me.FamilyStationId = familyStationId
        Me.ItemType = itemType
        Me.AttributeType = attributeType
        Me.AttributeNumber = attributeNumber
        Me.Description = description
    End Sub

    Public Property FamilyStationId As Integer
    Public Property ItemType As Integer
    Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum
    Public Property AttributeNumber As Integer
    Public Property Description As String = ""

End Class

Partial Public Class MyriadDatabaseBase

    ''' <summary>
    ''' The station attributes of a family, item type and kind, each -1 for all, in that order
    ''' and by number; Nothing when they can't be read.
    ''' </summary>
    Public Function ReadStationAttributes(familyStationId As Integer, itemType As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, silent As Boolean) As ObservableCollection(Of StationAttribute)
        Dim result As New ObservableCollection(Of StationAttribute)
        Try
            Using connection As SqlConnection = GetNewDbConnection(),
                  command As New SqlCommand("SELECT [FamilyStationId], [ItemType], [AttributeType], [AttributeNumber], [Description] FROM [StationAttributes] " &
                                            "WHERE (@FamilyStationId = -1 OR [FamilyStationId] = @FamilyStationId) AND (@ItemType = -1 OR [ItemType] = @ItemType) AND (@AttributeType = -1 OR [AttributeType] = @AttributeType) " &
                                            "ORDER BY [FamilyStationId], [ItemType], [AttributeType], [AttributeNumber]", connection)
                command.Parameters.AddWithValue("@FamilyStationId", familyStationId)
                command.Parameters.AddWithValue("@ItemType", itemType)
                command.Parameters.AddWithValue("@AttributeType", CInt(attributeType))
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(New StationAttribute(reader.GetInt32(0), reader.GetInt32(1), CType(reader.GetInt32(2), AttributeTypeInfo.AttributesTypeEnum), reader.GetInt32(3), reader.GetString(4)))
                    End While
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError("reading the station attributes", ex, silent)
            Return Nothing
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Puts these in place of every station attribute; False when they can't be written.
    ''' </summary>
    Friend Function WriteStationAttributes(attributes As List(Of StationAttribute), silent As Boolean) As Boolean
        Try
            Using connection As SqlConnection = GetNewDbConnection(), transaction As SqlTransaction = connection.BeginTransaction()
                Using command As New SqlCommand("DELETE FROM [StationAttributes]", connection, transaction)
                    command.ExecuteNonQuery()
                End Using
                For Each attribute As StationAttribute In attributes
                    Using command As New SqlCommand("INSERT INTO [StationAttributes] ([FamilyStationId], [AttributeType], [ItemType], [AttributeNumber], [Description]) VALUES (@FamilyStationId, @AttributeType, @ItemType, @AttributeNumber, @Description)", connection, transaction)
                        command.Parameters.AddWithValue("@FamilyStationId", attribute.FamilyStationId)
                        command.Parameters.AddWithValue("@AttributeType", CInt(attribute.AttributeType))
                        command.Parameters.AddWithValue("@ItemType", attribute.ItemType)
                        command.Parameters.AddWithValue("@AttributeNumber", attribute.AttributeNumber)
                        command.Parameters.AddWithValue("@Description", If(attribute.Description, ""))
                        command.ExecuteNonQuery()
                    End Using
                Next
                transaction.Commit()
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError("writing the station attributes", ex, silent)
            Return False
        End Try
        Return True
    End Function

End Class

''' <summary>
''' What the scheduling of a station family reads from the database and keeps: its station
''' attributes.
''' </summary>
Public Class ScheduleStorage

    Private ReadOnly _Database As MyriadDatabaseBase

    Friend Sub New(database As MyriadDatabaseBase)
        _Database = database
    End Sub

    ''' <summary>
    ''' The station attributes last read, of the family last read.
    ''' </summary>
    Public ReadOnly Property Attributes As New List(Of StationAttribute)

    ''' <summary>
    ''' Reads the family's station attributes into Attributes; False (they stay as they were)
    ''' when they can't be read.
    ''' </summary>
    Public Function ReadAttributes(familyStationId As Integer, silent As Boolean) As Boolean
        Dim attributes = _Database.ReadStationAttributes(familyStationId, -1, CType(-1, AttributeTypeInfo.AttributesTypeEnum), silent)
        If attributes Is Nothing Then Return False
        Me.Attributes.Clear()
        Me.Attributes.AddRange(attributes)
        Return True
    End Function

End Class
