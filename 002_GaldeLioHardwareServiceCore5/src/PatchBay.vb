Imports System.Runtime.Serialization

''' <summary>
''' The links that route line changes from one device to another. It is stored as the patchBay
''' element of the configuration file.
''' </summary>
<DataContract>
Public Class PatchBay

    <DataMember> Public Property Links As New List(Of PatchBayLink)

    Public Function ToXElement() As XElement
        Return New XElement(XName.Get("patchBay", ""),
                            From link In Links
                            Select New XElement(XName.Get("link", ""),
                                                New XElement(XName.Get("direction", ""), CInt(link.Direction)),
                                                New XElement(XName.Get("device1Reference", ""), link.Device1Reference),
                                                New XElement(XName.Get("line1Reference", ""), link.Line1Reference),
                                                New XElement(XName.Get("device2Reference", ""), link.Device2Reference),
                                                New XElement(XName.Get("line2Reference", ""), link.Line2Reference)))
    End Function

    ''' <summary>
    ''' Replaces the links with those of the element. A link is dropped when an end names a device
    ''' or line that is not in devices, or a value does not read as a number. Nothing (no patchBay
    ''' element) leaves no links.
    ''' </summary>
    Public Sub LoadFromXElement(node As XElement, devices As List(Of DeviceBase))
        Links.Clear()
        If node Is Nothing Then Exit Sub
        For Each xLink In node.Elements(XName.Get("link", ""))
            Dim values As New List(Of Integer)
            For Each name In {"direction", "device1Reference", "line1Reference", "device2Reference", "line2Reference"}
                Dim value As Integer
                If Not Integer.TryParse(xLink.Element(XName.Get(name, ""))?.Value, value) Then Exit For
                values.Add(value)
            Next
            If values.Count < 5 OrElse Not HasLine(devices, values(1), values(2)) OrElse Not HasLine(devices, values(3), values(4)) Then
                ___BRDebug.Append("Patch bay link dropped: " & xLink.ToString(SaveOptions.DisableFormatting))
                Continue For
            End If
            Links.Add(New PatchBayLink With {.Direction = CType(values(0), PatchBayLink.DirectionEnum),
                                             .Device1Reference = values(1), .Line1Reference = values(2),
                                             .Device2Reference = values(3), .Line2Reference = values(4)})
        Next
    End Sub

    Private Shared Function HasLine(devices As List(Of DeviceBase), deviceReference As Integer, lineIndex As Integer) As Boolean
        Return devices.Any(Function(d) d IsNot Nothing AndAlso d.DeviceReference = deviceReference AndAlso d.Lines.Any(Function(l) l.LineIndex = lineIndex))
    End Function

End Class
