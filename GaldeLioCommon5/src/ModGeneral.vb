Imports System.Globalization
Imports System.Runtime.CompilerServices

''' <summary>
''' General helpers shared by the parts.
''' </summary>
Public Module ModGeneral

    ''' <summary>
    ''' Returns the text from startIndex (0-based) up to the next separator, or to the end when
    ''' there is none. position is set to the index just after that separator, so
    ''' Substring(position) or Mid(line, position + 1) is the rest of the line; it is 0 when no
    ''' separator follows.
    ''' </summary>
    <Extension>
    Public Function ParseLine(line As String, startIndex As Integer, separator As String, ByRef intPos As Integer,
                              Optional trimResult As Boolean = True, Optional ignoreCase As Boolean = False) As String
        intPos = 0
        If String.IsNullOrEmpty(line) OrElse startIndex >= line.Length Then Return ""
        startIndex = Math.Max(0, startIndex)

        Dim found As Integer = line.IndexOf(separator, startIndex, If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal))
        Dim result As String
        If found < 0 Then
            result = line.Substring(startIndex)
        Else
            result = line.Substring(startIndex, found - startIndex)
            intPos = found + separator.Length
        End If

        Return If(trimResult, result.Trim(), result)
    End Function

    ''' <summary>
    ''' Numbers and enums as text in the invariant culture. Generic, so that an unqualified call
    ''' inside a class binds to the argument and not to Me.
    ''' </summary>
    <Extension>
    Public Function ToInvariantString(Of T As IFormattable)(value As T) As String
        Return value.ToString(Nothing, CultureInfo.InvariantCulture)
    End Function

    Public Function ToRange(value As Double, min As Double, max As Double) As Double
        Return Math.Min(Math.Max(value, min), max)
    End Function

    Public Function Max(value1 As TimeSpan, value2 As TimeSpan) As TimeSpan
        Return If(value1 >= value2, value1, value2)
    End Function

    ''' <summary>
    ''' True when both endpoints have the same address and port.
    ''' </summary>
    Public Function CompareTo(endPoint1 As Net.IPEndPoint, endPoint2 As Net.IPEndPoint) As Boolean
        Return endPoint1 IsNot Nothing AndAlso endPoint1.Equals(endPoint2)
    End Function

    ''' <summary>
    ''' The date as text in one of the fixed layouts, whatever the culture.
    ''' </summary>
    Public Function ToFixedFormat(value As Date, format As DateFormatEnum) As String
        Select Case format
            Case DateFormatEnum.dfYYYYMMDDHHMMSSFFF
                Return value.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(format))
        End Select
    End Function

End Module
