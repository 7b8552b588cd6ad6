Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' Shows and edits one value (TimingParam) of a MediaTimingEditor's timing, with buttons to set it
''' from the editor's position and to play from it.
''' </summary>
Partial Public Class MediaTimingEditorControl

    Public Event PlayTimingEvent(sender As MediaTimingEditorControl, e As EventArgs)
    Public Event ReplayTimingEvent(sender As MediaTimingEditorControl, e As EventArgs)
    Public Event SetTimingEvent(sender As MediaTimingEditorControl, e As EventArgs)

    ''' <summary>
    ''' Both properties call BindingChanged when they change, so setting either MediaTiming or
    ''' TimingParam in any order rebinds the text box. With no TimingParam set, the control edits
    ''' the start.
    ''' </summary>
    Public Shared ReadOnly MediaTimingProperty As DependencyProperty = DependencyProperty.Register(NameOf(MediaTiming), GetType(MediaTimingEditor), GetType(MediaTimingEditorControl), New PropertyMetadata(Nothing, AddressOf BindingChanged))
    Public Shared ReadOnly TimingParamProperty As DependencyProperty = DependencyProperty.Register(NameOf(TimingParam), GetType(TimingParamEnum), GetType(MediaTimingEditorControl), New PropertyMetadata(TimingParamEnum.start, AddressOf BindingChanged))

    Public Property MediaTiming As MediaTimingEditor
        Get
            Return GetValue(MediaTimingProperty)
        End Get
        Set(value As MediaTimingEditor)
            SetValue(MediaTimingProperty, value)
        End Set
    End Property

    Public Property TimingParam As TimingParamEnum
        Get
            Return GetValue(TimingParamProperty)
        End Get
        Set(value As TimingParamEnum)
            SetValue(TimingParamProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Binds the text box to the editor's value named by TimingParam (Start, Middle, End, Length:
    ''' binding paths are matched with their case).
    ''' </summary>
    Private Shared Sub BindingChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = DirectCast(d, MediaTimingEditorControl)
        With control
            ' With no editor, the old binding is removed and the control is disabled, so it cannot
            ' show or write a stale editor's value.
            If .MediaTiming Is Nothing Then
                BindingOperations.ClearBinding(.TimeTextBox, TextBox.TextProperty)
                .IsEnabled = False
            Else
                ' ProperCase turns the enum name into the editor's property name, for example
                ' "end" into "End" and "length" into "Length". Binding to Length sets the end as
                ' Start plus the length. Writing back on LostFocus, not on each keystroke, means
                ' the editor constrains the timing once per finished entry.
                .TimeTextBox.SetBinding(TextBox.TextProperty, New Binding(StrConv(.TimingParam.ToString, VbStrConv.ProperCase)) With {.Source = control.MediaTiming, .Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.LostFocus})
                .IsEnabled = True
            End If
        End With
    End Sub

    Private Sub SetButton_Click(sender As Object, e As RoutedEventArgs) Handles SetButton.Click
        ' The button events carry no value. A handler uses the sender's TimingParam and
        ' MediaTiming to know which value to set or play from.
        RaiseEvent SetTimingEvent(Me, EventArgs.Empty)
    End Sub

    Private Sub PlayButton_Click(sender As Object, e As RoutedEventArgs) Handles PlayButton.Click
        RaiseEvent PlayTimingEvent(Me, EventArgs.Empty)
    End Sub

    Private Sub ReplayButton_Click(sender As Object, e As RoutedEventArgs) Handles ReplayButton.Click
        RaiseEvent ReplayTimingEvent(Me, EventArgs.Empty)
    End Sub

End Class
