''' <summary>
''' The directory's event types, as some callers name them: the same numbers as
''' <see cref="EventItem.EventTypeEnum"/>.
''' </summary>
Public Enum DirectoryEventTypeEnum
    Directory = EventItem.EventTypeEnum.Directory
    SystemEvent = EventItem.EventTypeEnum.SystemEvent
    [Operator] = EventItem.EventTypeEnum.Operator
End Enum

''' <summary>
''' An entry of the directory's event log: who (ContactReference) did what (EventType, the
''' application area or one of the directory's own types, and EventSubType, the event in it),
''' when and how it went. Written by <see cref="DirectoryDatabase.AddEventAsync"/>.
''' </summary>
Public Class EventItem

#Region "Enums"

    ''' <summary>
    ''' The directory's own event types. The programs' application areas (SecurityLogging) are
    ''' numbered from 2000.
    ''' </summary>
    Public Enum EventTypeEnum
        Directory = 1000
        SystemEvent = 1001
        [Operator] = 1002
    End Enum

    ''' <summary>
    ''' The events of the directory's own types.
    ''' </summary>
    Public Enum EventSubTypeEnum
        <Description("Login")> Login = 1
        <Description("Logout")> Logout = 2
        <Description("Login refused")> LoginFailed = 3
        <Description("Password changed")> PasswordChanged = 4
        <Description("Application closed")> ApplicationClosed = 5
        <Description("Station started or stopped")> StationStartStop = 10
    End Enum

    ''' <summary>
    ''' The settings saved, events of the Myriad Playout area (SecurityLogging.ApplicationAreaEnum.MyriadPlayout).
    ''' </summary>
    Public Enum ConfigSaveTypeEnum
        <Description("Playout settings saved")> AppSettings_Playout = 20
        <Description("Media engine settings saved")> MediaEngineSettings = 21
    End Enum

    ''' <summary>
    ''' How it went. The names of one number are the same status.
    ''' </summary>
    Public Enum DirectoryEventStatusEnum
        None = 0
        Normal = 1
        Information = 2
        OK = 3
        Success = OK
        Successful = OK
        Failure = 4
        Failed = Failure
    End Enum

#End Region

    Public Sub New()
    End Sub

    ''' <summary>
    ''' An event of the contact logged in: the caller (or AddEventToDirectoryAsync) sets
    ''' ContactReference.
    ''' </summary>
    Public Sub New(eventType As Integer, eventSubType As Integer, details As String, status As DirectoryEventStatusEnum)
        Me.EventType = eventType
        Me.EventSubType = eventSubType
        Me.Details = details
        Me.Status = status
    End Sub

    ''' <summary>
    ''' The event's number in the log, 0 until written.
    ''' </summary>
    Public Property Reference As Integer
    Public Property EventDateTimeUtc As Date = Date.UtcNow
    Public Property EventType As Integer
    Public Property EventSubType As Integer
    Public Property Details As String = ""
    Public Property Status As DirectoryEventStatusEnum
    ''' <summary>
    ''' The contact who did it, 0 for nobody.
    ''' </summary>
    Public Property ContactReference As Integer
    ''' <summary>
    ''' The program that wrote it (the directory's ProductInfo.ApplicationName).
    ''' </summary>
    Public Property ApplicationName As String = ""

    ''' <summary>
    ''' Read from the log: the contact's login name and the event's registered description (its
    ''' type and sub type when it has none).
    ''' </summary>
    Public Property ContactLoginName As String = ""
    Public Property EventDescription As String = ""

End Class
