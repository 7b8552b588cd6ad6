Imports System.Windows.Markup


''' <summary>
''' Builds an array of EnumerationMember items for the enum type given to the constructor, keeping
''' only members whose value is non-negative, each paired with its description.
''' </summary>
Public Class EnumerationExtensionNonNegative
    Inherits EnumerationExtension

    Public Sub New(ByVal newEnumType As Type)
        MyBase.New(newEnumType)
    End Sub

    ''' <summary>
    ''' Order follows Enum.GetValues, which sorts by unsigned underlying value; for members valued
    ''' -1, 0 and 2 the array holds 0 then 2.
    ''' </summary>
    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        ' The late-bound comparison drops members whose underlying value is negative.
        Return (From enumValue As Object In [Enum].GetValues(EnumType) Where enumValue >= 0 Select New EnumerationMember With {.Value = enumValue, .Description = GetDescription(enumValue)}).ToArray()
    End Function

End Class
