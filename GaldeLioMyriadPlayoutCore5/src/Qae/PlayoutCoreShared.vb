''' <summary>
''' Helpers shared by the whole GaldeLio.MyriadPlayoutCore5 library and its callers.
''' </summary>
Partial Public NotInheritable Class PlayoutCoreShared

    ''' <summary>
    ''' Who executed a view's command, when it asks (a log view's JumpToNow, for instance).
    ''' </summary>
    Public Enum DelegateCommandCallerTypeEnum
        User = 0
        ExternalCommand
        LayoutTile
        Hardware
    End Enum

End Class
