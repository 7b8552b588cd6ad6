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

    <Extension>
    Public Function ToRange(value As Integer, min As Integer, max As Integer) As Integer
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

    ''' <summary>
    ''' True when value lies from min to max, both included.
    ''' </summary>
    <Extension>
    Public Function IsInRange(Of T As IComparable(Of T))(value As T, min As T, max As T) As Boolean
        Return value.CompareTo(min) >= 0 AndAlso value.CompareTo(max) <= 0
    End Function

    ''' <summary>
    ''' The same for values of mixed or unknown types (text is read as a number).
    ''' </summary>
    Public Function IsInRange(value As Double, min As Double, max As Double) As Boolean
        Return value >= min AndAlso value <= max
    End Function

    Public Function IsNumberNear(value1 As Double, value2 As Double, tolerance As Double) As Boolean
        Return Math.Abs(value1 - value2) <= tolerance
    End Function

    ''' <summary>
    ''' True when the two times are no more than toleranceSeconds apart.
    ''' </summary>
    Public Function IsTimeNear(value1 As TimeSpan, value2 As TimeSpan, toleranceSeconds As Double) As Boolean
        Return Math.Abs((value1 - value2).TotalSeconds) <= toleranceSeconds
    End Function

    ''' <summary>
    ''' True when both dates fall in the same hour of the same day.
    ''' </summary>
    Public Function IsSameHour(value1 As Date, value2 As Date) As Boolean
        Return value1.Date = value2.Date AndAlso value1.Hour = value2.Hour
    End Function

    Public Function Min(value1 As TimeSpan, value2 As TimeSpan) As TimeSpan
        Return If(value1 <= value2, value1, value2)
    End Function

    Public Function ToRange(value As TimeSpan, min As TimeSpan, max As TimeSpan) As TimeSpan
        Return If(value < min, min, If(value > max, max, value))
    End Function

    Public Function RoundUpToSecond(value As TimeSpan) As TimeSpan
        Return TimeSpan.FromSeconds(Math.Ceiling(value.TotalSeconds))
    End Function

    ''' <summary>
    ''' The quarter of the year (1 to 4) as text.
    ''' </summary>
    Public Function ToQuarter(value As Date) As String
        Return ((value.Month - 1) \ 3 + 1).ToInvariantString()
    End Function

    ''' <summary>
    ''' The parts TrimmedTime shows. The "L" forms leave out leading parts that are zero and the
    ''' leading zero of the first part shown.
    ''' </summary>
    Public Enum TrimTimeParts
        ''' <summary>
        ''' 00:03:25
        ''' </summary>
        HoursMinsSecs
        ''' <summary>
        ''' 3:25
        ''' </summary>
        LMinsSecs
        ''' <summary>
        ''' 3:25.120, or 1:03:25.120 from an hour up
        ''' </summary>
        LHoursMinsSecsMilliseconds
    End Enum

    ''' <summary>
    ''' The time as text with the parts given (hours include whole days).
    ''' </summary>
    Public Function TrimmedTime(value As TimeSpan, parts As TrimTimeParts) As String
        Dim hours As Integer = CInt(Math.Floor(value.TotalHours))
        Select Case parts
            Case TrimTimeParts.HoursMinsSecs
                Return $"{hours:00}:{value:mm\:ss}"
            Case TrimTimeParts.LMinsSecs
                Return $"{CInt(Math.Floor(value.TotalMinutes))}:{value:ss}"
            Case Else
                Return If(hours > 0, $"{hours}:{value:mm\:ss\.fff}", $"{value.Minutes}:{value:ss\.fff}")
        End Select
    End Function

    ''' <summary>
    ''' The text with its escaped characters restored ("\t" a tab, "\n" a new line, "\\" a
    ''' backslash), so that a separator kept in a settings file as "\t" is a tab.
    ''' </summary>
    Public Function RestoreTypographics2(text As String) As String
        Return System.Text.RegularExpressions.Regex.Unescape(If(text, ""))
    End Function

    ''' <summary>
    ''' The text with every character that a file name may not hold replaced.
    ''' </summary>
    Public Function SanitiseFilename(text As String, replacement As String) As String
        Return String.Join(replacement, If(text, "").Split(IO.Path.GetInvalidFileNameChars()))
    End Function

    ''' <summary>
    ''' A new file name, not yet used, in the temporary folder with the extension given ("wav"
    ''' or ".wav"). The file is not created.
    ''' </summary>
    Public Function GetTempFilename(extension As String) As String
        Return GetTempFilename(IO.Path.GetTempPath(), extension)
    End Function

    Public Function GetTempFilename(directory As String, extension As String) As String
        Return IO.Path.Combine(directory, $"{Guid.NewGuid():N}.{extension.TrimStart("."c)}")
    End Function

    <Extension>
    Public Function HasItems(Of T)(items As IEnumerable(Of T)) As Boolean
        Return items IsNot Nothing AndAlso items.Any()
    End Function

    ''' <summary>
    ''' Adds the items at the end, in order (an ObservableCollection has no AddRange of its own);
    ''' no items (Nothing) adds none.
    ''' </summary>
    <Extension>
    Public Sub AddRange(Of T)(collection As ObjectModel.Collection(Of T), items As IEnumerable(Of T))
        If items Is Nothing Then Return
        For Each item In items
            collection.Add(item)
        Next
    End Sub

    Public Enum MediaTypeEnum
        Unknown
        Audio
    End Enum

    ''' <summary>
    ''' Audio for the extensions of the audio files the programs read (.wav, .mp3, .mp2, .ogg,
    ''' .opus, .wma, .flac, .m4a, .aac); Unknown for any other.
    ''' </summary>
    Public Function GetMediaTypeFromFileExtension(fileName As String) As MediaTypeEnum
        Dim audioExtensions As String() = {".wav", ".mp3", ".mp2", ".ogg", ".opus", ".wma", ".flac", ".m4a", ".aac"}
        Return If(audioExtensions.Contains(IO.Path.GetExtension(If(fileName, "")).ToLowerInvariant()), MediaTypeEnum.Audio, MediaTypeEnum.Unknown)
    End Function

End Module
