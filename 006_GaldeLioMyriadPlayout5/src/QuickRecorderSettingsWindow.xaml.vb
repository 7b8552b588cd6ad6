' Shows a modal dialog for editing a copy of the quick recorder's auto-process settings, and
' writes the edits back to the caller's object only when the user confirms. DisplaySettings copies
' six values into Params for the dialog to edit, then blocks on ShowDialog until a button sets
' DialogResult.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5.Metrics

Public Class QuickRecorderSettingsWindow
    Implements INotifyPropertyChanged

#Region "Events"

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Setting DialogResult closes the modal window and makes ShowDialog in DisplaySettings return
    ''' True.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles OkButton.Click
        _WindowWatcher.UserClickedOk()
        Me.DialogResult = True
    End Sub
    Private Sub CancelButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles CancelButton.Click
        _WindowWatcher.UserClickedCancel()
        Me.DialogResult = False
    End Sub

#End Region

    ''' <summary>
    ''' A watcher that listens and records when this windows opens and closes
    ''' </summary>
    Private ReadOnly _WindowWatcher = New WindowWatcher(Me)

#Region "Settings"

    Public ReadOnly Property Params As New QuickRecorderView.AutoProcessParams


    ''' <summary>
    ''' Returns False without showing the window when params is Nothing; otherwise returns True only
    ''' when the user clicks OK.
    ''' </summary>
    Public Function DisplaySettings(centerOverElement As FrameworkElement, params As QuickRecorderView.AutoProcessParams) As Boolean
        If (params Is Nothing) Then
            Return False
        End If

        ' The dialog edits its own Params copy, so Cancel leaves the caller's object untouched.
        With Me.Params
            .AutoTop = params.AutoTop
            .AutoTail = params.AutoTail
            .Normalise = params.Normalise
            .NormaliseLevelPeak = params.NormaliseLevelPeak
            .Compand = params.Compand
            .AutoExtro = params.AutoExtro

            If (Not (centerOverElement Is Nothing)) Then
                HelperWpf.CenterOverElement(Me, centerOverElement)
            End If

            Dim result As Boolean? = Me.ShowDialog

            ' Any result other than True, including closing the window without either button,
            ' skips the copy-back.
            If (result = True) Then
                params.AutoTop = .AutoTop
                params.AutoTail = .AutoTail
                params.Normalise = .Normalise
                params.NormaliseLevelPeak = .NormaliseLevelPeak
                params.Compand = .Compand
                params.AutoExtro = .AutoExtro
                Me.Close()
                Return True
            Else
                Me.Close()
                Return False
            End If

        End With

    End Function

#End Region

End Class
