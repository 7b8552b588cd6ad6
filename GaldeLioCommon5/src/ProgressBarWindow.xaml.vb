Imports System.Windows

''' <summary>
''' A window that shows a ProgressClass: its caption, its current action and how far that has got.
''' </summary>
Partial Public Class ProgressBarWindow

    Public Sub New()
        Me.New(New ProgressClass)
    End Sub

    Public Sub New(progress As ProgressClass)
        InitializeComponent()
        Me.Progress = progress
    End Sub

    Public Property Progress As ProgressClass
        Get
            Return DirectCast(DataContext, ProgressClass)
        End Get
        Set(value As ProgressClass)
            DataContext = value
        End Set
    End Property

    ''' <summary>
    ''' Places the window centred over the element.
    ''' </summary>
    Public Sub SetCenteredOverElement(element As FrameworkElement)
        CenterOverElement(Me, element)
    End Sub

End Class
