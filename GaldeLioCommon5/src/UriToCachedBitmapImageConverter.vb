Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

''' <summary>
''' A file path or Uri to its image, read whole when converted so the file is not kept open.
''' Nothing for an empty value.
''' </summary>
Public Class UriToCachedBitmapImageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse value.ToString() = "" Then Return Nothing
        Dim image As New BitmapImage
        image.BeginInit()
        image.CacheOption = BitmapCacheOption.OnLoad
        image.UriSource = If(TryCast(value, Uri), New Uri(value.ToString(), UriKind.RelativeOrAbsolute))
        image.EndInit()
        Return image
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
