' Defines serialisable data types for the hardware service: HardwareConfiguration carries a status
' and a device list, and ClientConnectionInfo records one client's handle, callback, endpoint,
' last communication time, log entries, heartbeat line and subscriptions. Subscriptions are a
' single list of (service device number, line number) tuples. Every subscription method reads or
' changes that list, and it can be queried for an exact line or for any line of a device.
Imports System.Runtime.Serialization
Imports System.Net

<DataContract> _
Public NotInheritable Class HardwareConfiguration

#Region " CONSTRUCTOR "

    Public Sub New()
        MyBase.New()
        ' A new configuration starts as OK with an empty, non-null device list.
        Me.Status = HardwareReturnCodeEnum.OK
        Me.Devices = New List(Of DeviceBase)
    End Sub


#End Region

#Region " PROPERTIES "

    <DataMember()> _
    Public Property Status() As HardwareReturnCodeEnum

    <IgnoreDataMember()> _
    Private mDevices As List(Of DeviceBase)

    <DataMember()> _
    Public Property Devices() As List(Of DeviceBase)
        Get
            Return mDevices
        End Get

        Set(ByVal value As List(Of DeviceBase))
            mDevices = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Empties the existing list in place; it throws if Devices has been set to Nothing.
    ''' </summary>
    Public Sub Clear()
        mDevices.Clear()
    End Sub
End Class

<DataContract()> _
Public NotInheritable Class ClientConnectionInfo


#Region " CONSTRUCTOR"

    ''' <summary>
    ''' This form leaves the subscription list unset, so AddSubscription, RemoveSubscription and
    ''' ClearSubscriptions need the other constructor, while the SubscribesTo checks treat Nothing
    ''' as no subscriptions.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ClientHandle = Hardware.InvalidClientHandle
        TheirConnectionReference = ""
        mLogEvents = New List(Of HardwareServerLogEntry)
    End Sub

    Public Sub New(ByRef iClientHandle As UInt32, ByRef callback As IHardwareCallback, ByRef sClientIDKey As String)
        MyBase.New()
        ClientHandle = Hardware.InvalidClientHandle
        TheirConnectionReference = ""
        mLogEvents = New List(Of HardwareServerLogEntry)
        ClientHandle = iClientHandle
        mCallback = callback
        ClientIdKey = sClientIDKey
        mDeviceLines = New List(Of Tuple(Of Integer, Integer))
    End Sub

#End Region

#Region "Private Members"

    ''' <summary>
    ''' Not serialised, so a deserialised copy has no callback and Callback() returns Nothing.
    ''' </summary>
    <IgnoreDataMember()> Private mCallback As IHardwareCallback
    <DataMember()> Private mEndPoint As IPEndPoint
    <DataMember()> Private mLastCommTime As Date
    <DataMember()> Public Property TheirConnectionReference As String
    ''' <summary>
    ''' Each tuple holds (service device number, line number).
    ''' </summary>
    <DataMember()> Private mDeviceLines As List(Of Tuple(Of Integer, Integer))
    <DataMember()> Private mLogEvents As List(Of HardwareServerLogEntry)

#End Region


#Region "Properties"

    Public Property LogEvents() As List(Of HardwareServerLogEntry)
        Get
            Return mLogEvents
        End Get
        Set(value As List(Of HardwareServerLogEntry))
            mLogEvents = value
        End Set
    End Property

    Public Property LastCommunicationTime() As Date
        Get
            Return mLastCommTime
        End Get
        Set(value As Date)
            mLastCommTime = value
        End Set
    End Property

    <DataMember()> Public Property ClientHandle As UInteger
    <DataMember()> Public Property HeartbeatLine As ClientLineSubscription
    <DataMember()> Public Property ClientIdKey As String
    <DataMember()> Public Property SubscribesToMonitoring As Boolean
#End Region


#Region "Methods"

    Public Function ClearSubscriptions() As Boolean
        mDeviceLines.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Tuple equality compares both items by value, so an exact duplicate is rejected: adding (3,
    ''' 7) twice returns True, then False.
    ''' </summary>
    Public Function AddSubscription(ByRef ServiceDeviceNumber As Integer, ByRef LineNumber As Integer) As Boolean
        Dim tSub As Tuple(Of Integer, Integer) = New Tuple(Of Integer, Integer)(ServiceDeviceNumber, LineNumber)

        If mDeviceLines.Contains(tSub) Then
            'Already subscribed to this change
            Return False
        Else
            mDeviceLines.Add(tSub)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Matches are collected first and removed afterwards, because removing from a List inside a
    ''' For Each over it throws. Returns True even when nothing matched.
    ''' </summary>
    Public Function RemoveSubscription(ByRef ServiceDeviceNumber As Integer, ByRef LineNumber As Integer) As Boolean
        Dim tRemovals As New List(Of Tuple(Of Integer, Integer))
        For Each tSub In mDeviceLines
            If tSub.Item1 = ServiceDeviceNumber AndAlso tSub.Item2 = LineNumber Then
                'this is a match
                tRemovals.Add(tSub)
            End If
        Next

        For Each tSub In tRemovals
            mDeviceLines.Remove(tSub)
        Next

        Return True
    End Function

    ''' <summary>
    ''' A missing or empty list means no subscription; otherwise a linear scan looks for the exact
    ''' pair.
    ''' </summary>
    Public Function SubscribesToLine(ServiceDeviceNumber As Integer, LineNumber As Integer) As Boolean
        If mDeviceLines Is Nothing OrElse mDeviceLines.Count = 0 Then
            Return False
        End If

        For Each tSub In mDeviceLines
            If tSub.Item1 = ServiceDeviceNumber AndAlso tSub.Item2 = LineNumber Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Ignores the line number: with (2, 5) stored, device 2 matches here, though
    ''' SubscribesToLine(2, 6) is False.
    ''' </summary>
    Public Function SubscribesToDevice(ByVal ServiceDeviceNumber As Integer) As Boolean
        If mDeviceLines Is Nothing OrElse mDeviceLines.Count = 0 Then
            Return False
        End If

        For Each tSub In mDeviceLines
            If tSub.Item1 = ServiceDeviceNumber Then
                Return True
            End If
        Next

        Return False
    End Function

    Public Function Callback() As IHardwareCallback
        Return mCallback
    End Function

    Public Property IPEndpoint As IPEndPoint
        Get
            Return mEndPoint
        End Get
        Set(value As IPEndPoint)
            mEndPoint = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy, so changes made through it alter this client's
    ''' subscriptions.
    ''' </summary>
    Public ReadOnly Property Subscriptions As List(Of Tuple(Of Integer, Integer))
        Get
            Return mDeviceLines
        End Get
    End Property


#End Region
End Class
