''' <summary>
''' When a pro account's upload is published.
''' </summary>
Public Enum PublishTimeEnum
    Immediately = 0
    KeepUnlisted = 1
    Scheduled = 2
End Enum
