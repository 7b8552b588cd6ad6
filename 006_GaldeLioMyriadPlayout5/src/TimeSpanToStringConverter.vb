Imports System.Globalization

''' <summary>
''' Shows a TimeSpan as text; the binding's ConverterParameter, if any, is the TimeSpan format.
''' </summary>
Public Class TimeSpanToStringConverter
    Implements IValueConverter

    ''' <summary>
    ''' Any value that isn't a TimeSpan, Nothing included, shows as an empty string. Without a
    ''' format, the TimeSpan's own text is used (such as 01:02:03); with one, the format and the
    ''' binding's culture are used.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not TypeOf value Is TimeSpan Then Return ""
        Dim format = TryCast(parameter, String)
        Return If(String.IsNullOrEmpty(format), DirectCast(value, TimeSpan).ToString(), DirectCast(value, TimeSpan).ToString(format, culture))
    End Function

    ''' <summary>
    ''' Text the culture can't parse, or a value that isn't a string, gives
    ''' DependencyProperty.UnsetValue, so the binding writes nothing back.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim result As TimeSpan
        Return If(TimeSpan.TryParse(TryCast(value, String), culture, result), result, DependencyProperty.UnsetValue)
    End Function

End Class
