Namespace My

    ''' <summary>
    ''' The program's settings (My.Settings): the WCF timings and port, and the user's own values.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared ReadOnly defaultInstance As MySettings = CType(Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' True until the settings of an earlier version have been carried over.
        ''' </summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("True")>
        Public Property UpgradeRequired() As Boolean
            Get
                Return CType(Me("UpgradeRequired"), Boolean)
            End Get
            Set
                Me("UpgradeRequired") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("2000-01-01T00:00:00Z")>
        Public Property LastVersionInformationDateUtc() As DateTime
            Get
                Return CType(Me("LastVersionInformationDateUtc"), DateTime)
            End Get
            Set
                Me("LastVersionInformationDateUtc") = Value
            End Set
        End Property

        ''' <summary>
        ''' How long a call to a subscriber, or the closing of a service, may take.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("00:00:10")>
        Public ReadOnly Property EngineMessageTimeOut() As TimeSpan
            Get
                Return CType(Me("EngineMessageTimeOut"), TimeSpan)
            End Get
        End Property

        ''' <summary>
        ''' A subscriber not heard from for this long is dropped.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("00:02:30")>
        Public ReadOnly Property SubscriberTimeOut() As TimeSpan
            Get
                Return CType(Me("SubscriberTimeOut"), TimeSpan)
            End Get
        End Property

        ''' <summary>
        ''' The TCP port of the engine and player services.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("9191")>
        Public ReadOnly Property EnginePort() As Integer
            Get
                Return CType(Me("EnginePort"), Integer)
            End Get
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.GaldeLio.MyriadMediaEngineHost5.My.MySettings
            Get
                Return Global.GaldeLio.MyriadMediaEngineHost5.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
