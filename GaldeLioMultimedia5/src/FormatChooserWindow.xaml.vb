Imports System.Windows

''' <summary>
''' The dialog of AudioFormat.ShowFormatChooser: edits a format's type and quality.
''' </summary>
Friend Class FormatChooserWindow

    ''' <summary>
    ''' Edits format in place through binding; ShowFormatChooser passes a copy, so cancelling leaves
    ''' the original unchanged.
    ''' </summary>
    Friend Shared Function Choose(owner As Object, format As AudioFormat, sections As AudioFormat.FormatChooserSectionEnum) As Boolean
        ' An owner that isn't a WPF Window gives Nothing, so the dialog has no owner.
        Dim window As New FormatChooserWindow With {.Owner = TryCast(owner, Window)}
        window.TypeComboBox.ItemsSource = AudioFormat._FileExtensions.Values
        window.DataContext = format
        ' Each section flag left out of sections collapses its panel; All (3) shows both.
        If (sections And AudioFormat.FormatChooserSectionEnum.FormatType) = 0 Then window.TypePanel.Visibility = Visibility.Collapsed
        If (sections And AudioFormat.FormatChooserSectionEnum.Quality) = 0 Then window.QualityPanel.Visibility = Visibility.Collapsed
        Return window.ShowDialog() = True
    End Function

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        ' Closes the dialog, so ShowDialog returns True.
        DialogResult = True
    End Sub

End Class
