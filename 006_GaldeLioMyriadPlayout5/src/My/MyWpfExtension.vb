#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF
    ''' projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider builds its object on the first GetInstance call, so nothing is created
        ''' until the matching property is read.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Returns the application object for the running application
        ''' </summary>
        Friend ReadOnly Property Application() As Application
            Get
                ' Returns Nothing when no WPF Application exists in this AppDomain, and throws
                ' InvalidCastException if Application.Current is not this project's Application
                ' class.
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property
        ''' <summary>
        ''' Returns information about the current computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns application log object
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Returns the collection containing instances of all windows used in a WPF project.
        ''' </summary>
        ''' <remarks>
        ''' The returned windows are instantiated lazily.
        ''' </remarks>
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' DebuggerHidden makes the debugger step over this getter.
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' EditorBrowsable Never keeps this class out of IntelliSense; the MyGroupCollection
        ''' attribute names Create__Instance__ and Dispose__Instance__ as the methods used for each
        ''' Window-derived type.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' ThreadStatic gives each thread its own table, and the field starts as Nothing on
            ''' every thread because an initializer would run only once; hence the table is created
            ''' on demand below.
            ''' </summary>
            <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                ' A window is created only when the field is Nothing, so each property holds at
                ' most one window per MyWindows instance.
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' Throws whenever T is already recorded in this thread's table, whatever
                        ' the field passed in held.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' Built on the first window request made on each thread.
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If
                    ' The type is recorded before its constructor runs, so a window constructor
                    ' that reads its own My.Windows property reaches the check above instead of
                    ' calling New T() again without end. Only the key matters; the stored value is
                    ' Nothing.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    ' The New constraint requires every window type to keep a public parameterless
                    ' constructor; any exception from that constructor passes straight to whoever
                    ' read the property.
                    Return New T()
                Else
                    Return instance
                End If
            End Function

            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' Only the reference is cleared, and ByRef makes the caller's field itself
                ' Nothing. The window is not closed here; the next read of the property builds a
                ' new instance.
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Equals, GetHashCode and ToString only delegate to the base class; they add nothing
            ''' beyond the EditorBrowsable attribute that hides them from IntelliSense.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                ' Overloads hides Object.GetType for callers bound to MyWindows, and this version
                ' always returns the MyWindows type.
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            Public Property AboutWindow() As AboutWindow
                Get
                    ' The window is built on the first read and the same instance is returned on
                    ' later reads until the property is set to Nothing. Every window property
                    ' below follows this pattern.
                    m_AboutWindow = Create__Instance__(m_AboutWindow)
                    Return m_AboutWindow
                End Get
                Set(ByVal value As AboutWindow)
                    ' Assigning the instance already held, or Nothing when nothing is held, does
                    ' nothing. The property can be cleared but never replaced, so any other
                    ' non-Nothing value throws.
                    If value Is m_AboutWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' Clearing does not close or otherwise touch the window that was held.
                    Dispose__Instance__(m_AboutWindow)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_AboutWindow As AboutWindow

            Public Property CopyrightReportWindow() As CopyrightReportWindow
                Get
                    m_CopyrightReportWindow = Create__Instance__(m_CopyrightReportWindow)
                    Return m_CopyrightReportWindow
                End Get
                Set(ByVal value As CopyrightReportWindow)
                    If value Is m_CopyrightReportWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_CopyrightReportWindow)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_CopyrightReportWindow As CopyrightReportWindow

            Public Property DebugStatusWindow() As DebugStatusWindow
                Get
                    m_DebugStatusWindow = Create__Instance__(m_DebugStatusWindow)
                    Return m_DebugStatusWindow
                End Get
                Set(ByVal value As DebugStatusWindow)
                    If value Is m_DebugStatusWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_DebugStatusWindow)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_DebugStatusWindow As DebugStatusWindow

            Public Property HardwareServerDeviceWindow() As HardwareServerDeviceWindow
                Get
                    m_HardwareServerDeviceWindow = Create__Instance__(m_HardwareServerDeviceWindow)
                    Return m_HardwareServerDeviceWindow
                End Get
                Set(ByVal value As HardwareServerDeviceWindow)
                    If value Is m_HardwareServerDeviceWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_HardwareServerDeviceWindow)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_HardwareServerDeviceWindow As HardwareServerDeviceWindow

            Public Property HardwareSettingsWindow() As HardwareSettingsWindow
                Get
                    ' Each new instance runs the window constructor again, so work done there
                    ' happens once per creation, not once per read.
                    m_HardwareSettingsWindow = Create__Instance__(m_HardwareSettingsWindow)
                    Return m_HardwareSettingsWindow
                End Get
                Set(ByVal value As HardwareSettingsWindow)
                    If value Is m_HardwareSettingsWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_HardwareSettingsWindow)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_HardwareSettingsWindow As HardwareSettingsWindow

            Public Property HWLineAssignmentWindow() As HWLineAssignmentWindow
                Get
                    m_HWLineAssignmentWindow = Create__Instance__(m_HWLineAssignmentWindow)
                    Return m_HWLineAssignmentWindow
                End Get
                Set(ByVal value As HWLineAssignmentWindow)
                    If value Is m_HWLineAssignmentWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_HWLineAssignmentWindow)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_HWLineAssignmentWindow As HWLineAssignmentWindow

            Public Property MainWindow() As MainWindow
                Get
                    ' When m_MainWindow is Nothing this creates a new MainWindow; it does not look
                    ' at Application.Current.MainWindow.
                    m_MainWindow = Create__Instance__(m_MainWindow)
                    Return m_MainWindow
                End Get
                Set(ByVal value As MainWindow)
                    If value Is m_MainWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_MainWindow)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_MainWindow As MainWindow

            Public Property PlayLogsReportWindow() As PlayLogsReportWindow
                Get
                    m_PlayLogsReportWindow = Create__Instance__(m_PlayLogsReportWindow)
                    Return m_PlayLogsReportWindow
                End Get
                Set(ByVal value As PlayLogsReportWindow)
                    If value Is m_PlayLogsReportWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_PlayLogsReportWindow)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_PlayLogsReportWindow As PlayLogsReportWindow

            Public Property PlayoutStatusWindow() As PlayoutStatusWindow
                Get
                    m_PlayoutStatusWindow = Create__Instance__(m_PlayoutStatusWindow)
                    Return m_PlayoutStatusWindow
                End Get
                Set(ByVal value As PlayoutStatusWindow)
                    If value Is m_PlayoutStatusWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_PlayoutStatusWindow)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_PlayoutStatusWindow As PlayoutStatusWindow

            Public Property QuickRecorderSettingsWindow() As QuickRecorderSettingsWindow
                Get
                    m_QuickRecorderSettingsWindow = Create__Instance__(m_QuickRecorderSettingsWindow)
                    Return m_QuickRecorderSettingsWindow
                End Get
                Set(ByVal value As QuickRecorderSettingsWindow)
                    If value Is m_QuickRecorderSettingsWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_QuickRecorderSettingsWindow)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_QuickRecorderSettingsWindow As QuickRecorderSettingsWindow

            Public Property SecondaryWindow() As SecondaryWindow
                Get
                    m_SecondaryWindow = Create__Instance__(m_SecondaryWindow)
                    Return m_SecondaryWindow
                End Get
                Set(ByVal value As SecondaryWindow)
                    If value Is m_SecondaryWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_SecondaryWindow)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_SecondaryWindow As SecondaryWindow

            Public Property SetupWizard() As SetupWizard
                Get
                    m_SetupWizard = Create__Instance__(m_SetupWizard)
                    Return m_SetupWizard
                End Get
                Set(ByVal value As SetupWizard)
                    If value Is m_SetupWizard Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_SetupWizard)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_SetupWizard As SetupWizard

            Public Property SmoothEditTransformWindow() As SmoothEditTransformWindow
                Get
                    m_SmoothEditTransformWindow = Create__Instance__(m_SmoothEditTransformWindow)
                    Return m_SmoothEditTransformWindow
                End Get
                Set(ByVal value As SmoothEditTransformWindow)
                    If value Is m_SmoothEditTransformWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_SmoothEditTransformWindow)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_SmoothEditTransformWindow As SmoothEditTransformWindow

            Public Property SmoothEditWindow() As SmoothEditWindow
                Get
                    m_SmoothEditWindow = Create__Instance__(m_SmoothEditWindow)
                    Return m_SmoothEditWindow
                End Get
                Set(ByVal value As SmoothEditWindow)
                    If value Is m_SmoothEditWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_SmoothEditWindow)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_SmoothEditWindow As SmoothEditWindow
        End Class

    End Module
End Namespace

#End If
