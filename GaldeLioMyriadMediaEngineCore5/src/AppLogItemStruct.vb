''' <summary>
''' One entry of the application's history log. A default (empty) entry has no ItemDateTime.
''' </summary>
Public Structure AppLogItemStruct

    Public Enum SourceTypeEnum
        ApplicationLog = 0
        ApplicationAction = 1
        ApplicationError = 2
        MediaEngine = 3
        MyriadPlayoutCoreService = 4
    End Enum

    Public ReadOnly Property ItemDateTime As DateTime

    Public ReadOnly Property Source As SourceTypeEnum

    ''' <summary>
    ''' What the entry is about, e.g. a player's reference; may be empty.
    ''' </summary>
    Public ReadOnly Property Reference As String

    Public ReadOnly Property Details As String

    Public Sub New(source As SourceTypeEnum, details As String)
        Me.New(source, "", details)
    End Sub

    Public Sub New(source As SourceTypeEnum, reference As String, details As String)
        ItemDateTime = Now
        Me.Source = source
        Me.Reference = reference
        Me.Details = details
    End Sub

    Public Overrides Function ToString() As String
        Return $"{ItemDateTime:HH:mm:ss} {Source} {Reference} {Details}"
    End Function

End Structure
