Namespace Global.GaldeLio.MyriadDatabaseCore5

    ''' <summary>
    ''' What the database side knows of a station's audio engine (QAE): why its mode changes and
    ''' how a change is asked for. A class, as 006 imports it (Application.RestartAndShutdown.xaml.vb)
    ''' and the database's windows take the engine as one; the engine is <see cref="MyriadPlayoutCore5.QnxtAudioEngine"/>.
    ''' </summary>
    Public MustInherit Class IQae

        Public Enum ChangeModeReasonEnum
            User = 0
            Command
            BoothController
            StopAllCommand
            ApplicationExiting
        End Enum

        ''' <summary>
        ''' A mode change: the new mode, from which log item (an empty sequence: the first item
        ''' at or after now), and why.
        ''' </summary>
        Public Class ChangeModeParams
            Public Property StartSequence As LogItemSequence
            Public Property NewMode As DbCoreShared.QaeModeEnum
            Public Property Reason As ChangeModeReasonEnum
            Public Property PromptStartAfterCurrent As Boolean
            Public Property ForceTakeOnAirControl As Boolean
            Public Property SilentMode As Boolean
        End Class

    End Class

End Namespace
