Namespace Tiles.SmartDisplay

    ''' <summary>
    ''' Shows a SmartDisplayViewModel's image and text, each placed as its position says.
    ''' </summary>
    Partial Public Class SmartDisplayPanel

        Public Shared ReadOnly ViewModelProperty As DependencyProperty =
            DependencyProperty.Register("ViewModel", GetType(SmartDisplayViewModel), GetType(SmartDisplayPanel))

        Public Property ViewModel As SmartDisplayViewModel
            Get
                Return DirectCast(GetValue(ViewModelProperty), SmartDisplayViewModel)
            End Get
            Set(value As SmartDisplayViewModel)
                SetValue(ViewModelProperty, value)
            End Set
        End Property

    End Class

End Namespace
