''' <summary>
''' An enum value as a combo box item: shown by its description, sorted by it.
''' </summary>
Public Class EnumComboItem
    Implements IComparable

    Public Sub New(enumValue As Object)
        Me.EnumValue = enumValue
    End Sub

    Public ReadOnly Property EnumValue As Object

    Public ReadOnly Property Description As String
        Get
            Return GetEnumDescription(EnumValue)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Description
    End Function

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Return String.Compare(Description, TryCast(obj, EnumComboItem)?.Description, StringComparison.CurrentCulture)
    End Function

End Class
