Imports System.ComponentModel

''' <summary>
''' Helpers for enum values.
''' </summary>
Public Module EnumFunctions

    ''' <summary>
    ''' The value's DescriptionAttribute text, else its name.
    ''' </summary>
    Public Function GetEnumDescription(value As Object) As String
        Dim field = value.GetType().GetField(value.ToString())
        Dim attribute = TryCast(field?.GetCustomAttributes(GetType(DescriptionAttribute), False).FirstOrDefault(), DescriptionAttribute)
        Return If(attribute Is Nothing, value.ToString(), attribute.Description)
    End Function

End Module
