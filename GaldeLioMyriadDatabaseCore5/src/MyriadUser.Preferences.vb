''' <summary>
''' A user's preferences, kept in Preferences.xml in the user's folder (BaseDirectory: the
''' profile's Users folder and the login name), where the program keeps the user's other files.
''' </summary>
<DataContract>
Public Class Preferences

    Private Const PreferencesFileName As String = "Preferences.xml"

    Private Shared ReadOnly _Metrics As New Metrics

#Region "groups"

    <DataContract>
    Public Class LayoutPreferences
        ''' <summary>
        ''' Dragging over a tab's header selects the tab.
        ''' </summary>
        <DataMember> Public Property SelectTabOnDragOver As Boolean = True
        <DataMember> Public Property ShowLargeTabHeaders As Boolean
        ''' <summary>
        ''' The layout chosen on each computer and program, by "computer.program".
        ''' </summary>
        <DataMember> Public Property SelectedLayoutNames As New Dictionary(Of String, String)
    End Class

    <DataContract>
    Public Class PlayersPreferences
        ''' <summary>
        ''' A player that is playing is not closed.
        ''' </summary>
        <DataMember> Public Property PreventRunningMediaBeingClosed As Boolean
    End Class

    <DataContract>
    Public Class RecordersPreferences
        ''' <summary>
        ''' A recording starts when the input reaches LevelTriggerPercent (of full scale).
        ''' </summary>
        <DataMember> Public Property UseLevelTrigger As Boolean
        <DataMember> Public Property LevelTriggerPercent As Single = 5
    End Class

    <DataContract>
    Public Class MediaItemsPreferences
        ''' <summary>
        ''' The item the media browsers start from; 0 for the start of the personal range.
        ''' </summary>
        <DataMember> Public Property HomeItemMediaId As Integer
        <DataMember> Public Property MostRecentNewMediaItemId As Integer
        <DataMember> Public Property LastBrowsedMediaId As Integer
        ''' <summary>
        ''' After a file is imported, the user is asked whether to delete it.
        ''' </summary>
        <DataMember> Public Property PromptDeleteAfterImport As Boolean
    End Class

    <DataContract>
    Public Class SmoothEditPreferences
        <DataMember> Public Property ShowDescriptions As Boolean
        <DataMember> Public Property ShowTimings As Boolean
        <DataMember> Public Property OpenFullEditOnLoad As Boolean
        <DataMember> Public Property SetFocusToMediaContentOnLoad As Boolean

        <DataMember> Private _CustomPreferences As New Dictionary(Of String, String)

        ''' <summary>
        ''' The editor's other settings by name, each of the type of its defaultValue, which it is
        ''' until set.
        ''' </summary>
        Public Property CustomPreference(name As String, defaultValue As Object) As Object
            Get
                Dim value As String = Nothing
                If defaultValue Is Nothing OrElse Not _CustomPreferences.TryGetValue(name, value) Then Return defaultValue
                Return Convert.ChangeType(value, defaultValue.GetType(), Globalization.CultureInfo.InvariantCulture)
            End Get
            Set(value As Object)
                _CustomPreferences(name) = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' What the quick recorder does to each recording.
    ''' </summary>
    <DataContract>
    Public Class QuickRecorderPreferences
        <DataMember> Public Property AutoTopRecordings As Boolean
        <DataMember> Public Property AutoTailRecordings As Boolean
        <DataMember> Public Property CompandRecordings As Boolean
        <DataMember> Public Property NormaliseRecordings As Boolean
        <DataMember> Public Property AutoExtroRecordings As Boolean
    End Class

#End Region

    ''' <summary>
    ''' The user's folder, which holds the preferences file.
    ''' </summary>
    Public Property BaseDirectory As String = ""

    <DataMember> Public Property Layout As New LayoutPreferences
    <DataMember> Public Property Players As New PlayersPreferences
    <DataMember> Public Property Recorders As New RecordersPreferences
    <DataMember> Public Property MediaItems As New MediaItemsPreferences
    <DataMember> Public Property SmoothEdit As New SmoothEditPreferences
    <DataMember> Public Property QuickRecorder As New QuickRecorderPreferences

    ''' <summary>
    ''' The preferences of the user who logs in as loginName, from the user's folder in
    ''' usersFolder (made when missing); new ones when the user has none yet. Nothing when they
    ''' can't be read.
    ''' </summary>
    Public Shared Function LoadUserPreferences(loginName As String, usersFolder As String, silent As Boolean) As Preferences
        EnterMethod2(DbCoreShared.DebugMode, loginName)
        Try
            Dim folder As String = IO.Path.Combine(usersFolder, loginName)
            IO.Directory.CreateDirectory(folder)
            Dim file As String = IO.Path.Combine(folder, PreferencesFileName)
            Dim result As Preferences
            If IO.File.Exists(file) Then
                Using stream As IO.Stream = IO.File.OpenRead(file)
                    result = DirectCast(New DataContractSerializer(GetType(Preferences)).ReadObject(stream), Preferences)
                End Using
            Else
                result = New Preferences
            End If
            result.BaseDirectory = folder
            ExitMethod2(DbCoreShared.DebugMode, folder)
            Return result
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse
                                   TypeOf ex Is SerializationException OrElse TypeOf ex Is Xml.XmlException
            ReportError($"reading the preferences of '{loginName}'", ex, silent)
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the preferences into the user's folder.
    ''' </summary>
    Public Function SavePreferences(silent As Boolean) As Boolean
        EnterMethod2(DbCoreShared.DebugMode, BaseDirectory)
        Try
            IO.Directory.CreateDirectory(BaseDirectory)
            Using stream As IO.Stream = IO.File.Create(IO.Path.Combine(BaseDirectory, PreferencesFileName))
                Call New DataContractSerializer(GetType(Preferences)).WriteObject(stream, Me)
            End Using
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is SerializationException
            ReportError("saving the user's preferences", ex, silent)
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return False
        End Try
        ExitMethod2(DbCoreShared.DebugMode, "saved")
        Return True
    End Function

    ''' <summary>
    ''' Records the preferences in the metrics.
    ''' </summary>
    Public Sub SendPreferenceMetrics()
        _Metrics.TrackEvent("User.Preferences", Metrics.GetPropertiesFromPairsArray(
            "showLargeTabHeaders", Layout.ShowLargeTabHeaders.ToString(), "selectTabOnDragOver", Layout.SelectTabOnDragOver.ToString(),
            "preventRunningMediaBeingClosed", Players.PreventRunningMediaBeingClosed.ToString(), "useLevelTrigger", Recorders.UseLevelTrigger.ToString()))
    End Sub

End Class
