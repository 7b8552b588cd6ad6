Imports System.Runtime.Serialization

''' <summary>
''' One line of a device. LineIndex counts from 1 within the device. A new line's State is Invalid
''' until it is first read or set.
''' </summary>
<DataContract>
Public Class Line

    Public Sub New()
        State = HardwareLineStateEnum.Invalid
        PreviousState = HardwareLineStateEnum.Invalid
    End Sub

    <DataMember> Public Property LineIndex As Integer
    <DataMember> Public Property LineType As HardwareLineTypeEnum
    ''' <summary>
    ''' ARGB, for the configuration tools.
    ''' </summary>
    <DataMember> Public Property Color As Integer
    ''' <summary>
    ''' The line is on when its signal is low.
    ''' </summary>
    <DataMember> Public Property ActiveLow As Boolean
    <DataMember> Public Property Description As String = ""
    <DataMember> Public Property Available As Boolean
    <DataMember> Public Property State As HardwareLineStateEnum
    <DataMember> Public Property PreviousState As HardwareLineStateEnum
    <DataMember> Public Property IsOn As Boolean
    <DataMember> Public Property WasOn As Boolean
    <DataMember> Public Property PulseDuration As TimeSpan
    <DataMember> Public Property PulseEnd As Date

    ''' <summary>
    ''' Whatever the device keeps with the line, such as the socket that last changed it.
    ''' </summary>
    Public Property Tag As Object

    ''' <summary>
    ''' Moves the end of a pulse; returns False when it already ends then.
    ''' </summary>
    Public Function ChangePulseEnd(newEnd As Date) As Boolean
        If PulseEnd = newEnd Then Return False
        PulseEnd = newEnd
        Return True
    End Function

End Class
