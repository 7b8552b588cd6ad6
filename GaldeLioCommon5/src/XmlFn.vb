Imports System.Xml

''' <summary>
''' Settings values to and from XML elements. Values are written with XmlConvert, so they read
''' back the same whatever the culture.
''' </summary>
Public Module XmlFn

    Public Function ToXElement(Of T)(value As T, name As XName) As XElement
        Return New XElement(name, ToXmlText(value))
    End Function

    Public Function ToXElementCData(value As String, name As XName) As XElement
        Return New XElement(name, New XCData(If(value, "")))
    End Function

    ''' <summary>
    ''' Returns defaultValue when the element is missing or its text does not convert to T.
    ''' </summary>
    Public Function ReadXmlValue(Of T)(parent As XElement, name As XName, defaultValue As T) As T
        Dim element As XElement = parent?.Element(name)
        If element Is Nothing Then Return defaultValue
        Try
            Return CType(FromXmlText(element.Value, GetType(T)), T)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is NotSupportedException
            Return defaultValue
        End Try
    End Function

    Private Function ToXmlText(value As Object) As String
        Select Case True
            Case value Is Nothing : Return ""
            Case TypeOf value Is TimeSpan : Return XmlConvert.ToString(DirectCast(value, TimeSpan))
            Case TypeOf value Is Boolean : Return XmlConvert.ToString(DirectCast(value, Boolean))
            Case TypeOf value Is Double : Return XmlConvert.ToString(DirectCast(value, Double))
            Case TypeOf value Is IFormattable : Return DirectCast(value, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
            Case Else : Return value.ToString()
        End Select
    End Function

    Private Function FromXmlText(text As String, type As Type) As Object
        Select Case type
            Case GetType(String) : Return text
            Case GetType(TimeSpan) : Return XmlConvert.ToTimeSpan(text)
            Case GetType(Boolean) : Return XmlConvert.ToBoolean(text)
            Case GetType(Double) : Return XmlConvert.ToDouble(text)
            Case Else
                ' Types that are not IConvertible (a WPF Color, say) are read by their TypeConverter.
                If Not GetType(IConvertible).IsAssignableFrom(type) Then Return ComponentModel.TypeDescriptor.GetConverter(type).ConvertFromInvariantString(text)
                Return Convert.ChangeType(text, type, Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>
    ''' The text of the element the XPath finds from the document's root, as T (an enum by its
    ''' name); defaultValue when there is none or it does not convert.
    ''' </summary>
    Public Function ReadSettingFromXml(Of T)(doc As XDocument, xpath As String, defaultValue As T) As T
        Return ReadSettingFromXml(doc?.Root, xpath, defaultValue)
    End Function

    ''' <summary>
    ''' The same from an element: "fillWith" is its child of that name.
    ''' </summary>
    Public Function ReadSettingFromXml(Of T)(parent As XElement, xpath As String, defaultValue As T) As T
        If parent Is Nothing Then Return defaultValue
        Dim element As XElement = System.Xml.XPath.Extensions.XPathSelectElement(parent, xpath)
        If element Is Nothing Then Return defaultValue
        Try
            If GetType(T).IsEnum Then Return CType([Enum].Parse(GetType(T), element.Value, True), T)
            Return CType(FromXmlText(element.Value, GetType(T)), T)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            Return defaultValue
        End Try
    End Function

    Public Function GetOrCreateElement(parent As XElement, name As XName) As XElement
        Dim element As XElement = parent.Element(name)
        If element Is Nothing Then
            element = New XElement(name)
            parent.Add(element)
        End If
        Return element
    End Function

End Module
