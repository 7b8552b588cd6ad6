Imports System.Runtime.Serialization

''' <summary>
''' Joins line 1 of device 1 to line 2 of device 2: a change of line 1 is copied to line 2, and
''' with TwoWay a change of line 2 is copied to line 1 as well. Devices are given by their
''' DeviceReference, lines by their LineIndex.
''' </summary>
<DataContract>
Public Class PatchBayLink

    Public Enum DirectionEnum
        OneWay = 0
        TwoWay = 1
    End Enum

    <DataMember> Public Property Direction As DirectionEnum
    <DataMember> Public Property Device1Reference As Integer
    <DataMember> Public Property Line1Reference As Integer
    <DataMember> Public Property Device2Reference As Integer
    <DataMember> Public Property Line2Reference As Integer

End Class
