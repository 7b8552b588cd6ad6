Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

''' <summary>
''' The start-up splash: the product's name and version and what is being done, faded in, shown
''' until loading completes.
''' </summary>
Public Class SplashScreen

    ''' <summary>
    ''' What the splash shows of the product.
    ''' </summary>
    Public Class SplashInfoClass
        Public Property ProductName As String = ""
        Public Property Version As String = ""
        Public Property Copyright As String = ""

        Public Shared Function GetFromVbAssembly(info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo) As SplashInfoClass
            Return New SplashInfoClass With {.ProductName = info.ProductName, .Version = info.Version.ToString(), .Copyright = info.Copyright}
        End Function
    End Class

    ''' <summary>
    ''' The splash window.
    ''' </summary>
    Public Class SplashDialog
        Inherits Window

        ''' <summary>
        ''' This is Friend so that SetCurrentAction can change the text after the window has been
        ''' built.
        ''' </summary>
        Friend ReadOnly ActionText As New TextBlock With {.Margin = New Thickness(16)}
        Private _FadedIn As Boolean

        Friend Sub New(info As SplashInfoClass)
            WindowStyle = WindowStyle.None
            ResizeMode = ResizeMode.NoResize
            WindowStartupLocation = WindowStartupLocation.CenterScreen
            ShowInTaskbar = False
            Width = 420
            Height = 200
            ' The window starts fully transparent, so it shows nothing when Show is called until
            ' FadeIn animates the opacity to 1.
            Opacity = 0
            Dim panel As New StackPanel With {.Margin = New Thickness(16)}
            panel.Children.Add(New TextBlock With {.Text = info.ProductName, .FontSize = 24})
            panel.Children.Add(New TextBlock With {.Text = $"Version {info.Version}"})
            panel.Children.Add(New TextBlock With {.Text = info.Copyright})
            panel.Children.Add(ActionText)
            Content = panel
        End Sub

        Friend Sub FadeIn()
            Dim animation As New DoubleAnimation(0, 1, TimeSpan.FromMilliseconds(300))
            ' _FadedIn becomes True only when the 300 ms animation completes, and
            ' WaitForFadeInToComplete polls it.
            AddHandler animation.Completed, Sub() _FadedIn = True
            BeginAnimation(OpacityProperty, animation)
        End Sub

        ''' <summary>
        ''' Lets the window draw until it has faded in.
        ''' </summary>
        Public Sub WaitForFadeInToComplete()
            ' Each pass invokes an empty action at Background priority, which returns only after
            ' the dispatcher has handled higher-priority work such as rendering. That lets the
            ' animation and its Completed handler run on this thread. FadeIn must have been called
            ' first, or _FadedIn never turns True and the loop does not end.
            Do Until _FadedIn
                Dispatcher.Invoke(DispatcherPriority.Background, New Action(Sub()
                                                                            End Sub))
                System.Threading.Thread.Sleep(10)
            Loop
        End Sub
    End Class

    Private ReadOnly _Info As SplashInfoClass

    Public ReadOnly Property Dialog As SplashDialog

    Public Sub New(info As SplashInfoClass)
        _Info = info
    End Sub

    Public Sub ShowMyriadSplash()
        ' Each call builds a new dialog. Show must come before FadeIn so that the window is open
        ' while it animates.
        _Dialog = New SplashDialog(_Info)
        _Dialog.Show()
        _Dialog.FadeIn()
    End Sub

    Public Property TopMost As Boolean
        Get
            ' With no dialog (before ShowMyriadSplash or after Close), TopMost reads False and
            ' setting it is ignored, as MakeInvisible, MakeVisible and SetCurrentAction are.
            Return _Dialog IsNot Nothing AndAlso _Dialog.Topmost
        End Get
        Set(value As Boolean)
            If _Dialog IsNot Nothing Then _Dialog.Topmost = value
        End Set
    End Property

    ''' <summary>
    ''' Hides the splash (while a dialog of its own is shown) until MakeVisible.
    ''' </summary>
    Public Sub MakeInvisible()
        ' The window stays open, so MakeVisible brings it back with its action text as it was.
        If _Dialog IsNot Nothing Then _Dialog.Visibility = Visibility.Hidden
    End Sub

    Public Sub MakeVisible()
        If _Dialog IsNot Nothing Then _Dialog.Visibility = Visibility.Visible
    End Sub

    Public Sub SetCurrentAction(action As String)
        If _Dialog IsNot Nothing Then _Dialog.ActionText.Text = action
    End Sub

    ''' <summary>
    ''' Loading is over: the splash goes.
    ''' </summary>
    Public Sub LoadComplete()
        Close()
    End Sub

    Public Sub Close()
        _Dialog?.Close()
        ' Clearing the field turns the other members into no-ops and lets Close run again, for
        ' example LoadComplete followed by Close.
        _Dialog = Nothing
    End Sub

End Class
