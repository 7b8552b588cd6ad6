Imports System.Windows

''' <summary>
''' First-run dialog: Next gives a True result (the settings are then edited); Cancel closes it
''' without one.
''' </summary>
Public Class SetupWizard
	Inherits Window

	Private Sub nextButton_Click(sender As Object, e As RoutedEventArgs) Handles nextButton.Click
		DialogResult = True
	End Sub

End Class
