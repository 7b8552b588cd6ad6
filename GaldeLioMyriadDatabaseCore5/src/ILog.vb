''' <summary>
''' A station's log, as MyriadDatabase.GetSharedPlayoutLog gives it (a <see cref="MyriadLog"/>).
''' </summary>
Public Interface ILog
End Interface
