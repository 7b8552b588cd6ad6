' Provides a XAML markup extension that turns an enum type into an array of EnumerationMember
' objects, each a value with display text, suitable as a list source. The constructor checks the
' type through the EnumType setter. ProvideValue lists the distinct values, and GetDescription
' takes each value's DescriptionAttribute text, falling back to the value's name.
Imports System.Windows.Markup
Imports GaldeLio.Common5


Public Class EnumerationExtension
    Inherits MarkupExtension

    Public Sub New(ByVal newEnumType As Type)
        If newEnumType Is Nothing Then
            Throw New ArgumentNullException("newEnumType")
        End If
        EnumType = newEnumType
    End Sub

    Private _enumType As Type
    Public Property EnumType() As Type
        Get
            Return _enumType
        End Get
        Private Set(ByVal value As Type)
            ' Setting the same type again does nothing.
            If (_enumType <> value) Then
                ' Nullable(Of T) is unwrapped only for the enum check; the type stored is the one
                ' passed in.
                Dim enumType__1 = Nullable.GetUnderlyingType(value)
                If (enumType__1 Is Nothing) Then
                    enumType__1 = value
                End If
                If (enumType__1.IsEnum = False) Then
                    Throw New ArgumentException("Type must be an Enum.")
                Else
                    _enumType = value
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Each value once, though the enum may give it more than one name.
    ''' </summary>
    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Return (From enumValue As Object In [Enum].GetValues(EnumType).Cast(Of Object)().Distinct() Select New EnumerationMember With {.Value = enumValue, .Description = GetDescription(enumValue)}).ToArray()
    End Function


    Protected Function GetDescription(ByVal enumValue As Object) As String
        ' The value's ToString name selects the field whose attributes are read; for a value with
        ' several names this is the single name ToString returns.
        Dim attribute = (EnumType.GetField(enumValue.ToString()).GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False).FirstOrDefault())
        If attribute Is Nothing Then
            Return enumValue.ToString()
        Else
            Return DirectCast(attribute, System.ComponentModel.DescriptionAttribute).Description
        End If
    End Function


    ''' <summary>
    ''' ProvideValue uses the parameterless constructor with an object initializer; the other
    ''' constructor gets its text from EnumFunctions.GetEnumDescription instead.
    ''' </summary>
    Public Class EnumerationMember
        Public Property Description() As String
        Public Property Value() As Object
        Public Sub New(ByVal enumValue As Object)
            Value = enumValue
            Description = EnumFunctions.GetEnumDescription(Value)
        End Sub
        Public Sub New()
        End Sub
    End Class
End Class
