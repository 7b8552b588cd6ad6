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
    ''' Reads the value of an option such as "/key=value" from a command line. The key must be
    ''' followed by the separator, so "/start" does not find "/startMediaId=". The value runs to
    ''' the terminator; with handleQuotes a value in quotes ("/key="a b"") or a whole option in
    ''' quotes (""/key=a b"", as Mono rebuilds Environment.CommandLine) runs to the closing quote.
    ''' Returns "" when the key is not there.
    ''' </summary>
    Public Function GetStringSection2(source As String, key As String, Optional separator As String = "=", Optional caseSensitive As Boolean = False,
                                      Optional terminator As String = " ", Optional handleQuotes As Boolean = True) As String
        If String.IsNullOrEmpty(source) Then Return ""
        Dim found As Integer = source.IndexOf(key & separator, If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase))
        If found < 0 Then Return ""
        Dim start As Integer = found + key.Length + separator.Length
        If handleQuotes AndAlso start < source.Length AndAlso source(start) = """"c Then
            start += 1
            terminator = """"
        ElseIf handleQuotes AndAlso found > 0 AndAlso source(found - 1) = """"c Then
            terminator = """"
        End If
        Dim finish As Integer = source.IndexOf(terminator, start, StringComparison.Ordinal)
        Dim value As String = If(finish < 0, source.Substring(start), source.Substring(start, finish - start))
        Return If(terminator = """", value, value.Trim())
    End Function

    ''' <summary>
    ''' Reads a date as ISO text ("2018-01-30T00:00:00", kept Unspecified, or with "Z" as Utc) or
    ''' relative to now: "nowday" is today at 00:00, "nowday+1" tomorrow, followed (after an
    ''' optional "T") by "nowhour" for the current hour, "nowhour+3" three hours on, or a time
    ''' such as "11:59:59". For example "nowdayTnowhour+1" or "NowDay+1NowHour+3". Returns Nothing
    ''' (Date.MinValue) when the text is neither.
    ''' </summary>
    Public Function ParseDate(text As String) As Date
        Dim relative As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(If(text, "").Trim(), "^nowday(?<days>[+-]\d+)?T?(?:(?<hour>nowhour)(?<hours>[+-]\d+)?|(?<time>\d{1,2}:\d{2}(?::\d{2})?))?$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If relative.Success Then
            Dim result As Date = Date.Today.AddDays(Val(relative.Groups("days").Value))
            If relative.Groups("hour").Success Then Return result.AddHours(Date.Now.Hour + Val(relative.Groups("hours").Value))
            If relative.Groups("time").Success Then Return result.Add(TimeSpan.Parse(relative.Groups("time").Value, CultureInfo.InvariantCulture))
            Return result
        End If
        Dim parsed As Date
        If Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, parsed) Then Return parsed
        Return Nothing
    End Function

    ''' <summary>
    ''' The text of the value's Description attribute, or its name when it has none.
    ''' </summary>
    Public Function EnumDescription(value As [Enum]) As String
        Dim field As Reflection.FieldInfo = value.GetType().GetField(value.ToString())
        Dim description = field?.GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False).Cast(Of ComponentModel.DescriptionAttribute).FirstOrDefault()
        Return If(description?.Description, value.ToString())
    End Function

End Module
