Imports System.Windows
Imports Microsoft.Win32

''' <summary>
''' The window in which the user edits an upload before it is published.
''' </summary>
Public Class MixcloudUploadWindow

    Private ReadOnly _Publisher As MixcloudPublisher
    Private _ViewModel As MixcloudUploadViewModel

    Public Sub New(publisher As MixcloudPublisher)
        InitializeComponent()
        _Publisher = publisher
    End Sub

    Public Property ViewModel As MixcloudUploadViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As MixcloudUploadViewModel)
            _ViewModel = value
            Me.DataContext = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the account the upload goes to, as far as the stored token tells.
    ''' </summary>
    Private Async Sub MixcloudUploadWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            AccountText.Text = Await _Publisher.GetAccountNameFromTokenAsync()
        Catch ex As Exception
            AccountText.Text = "(not signed in: you will be asked to sign in)"
        End Try
    End Sub

    Private Sub BrowseAudioButton_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog With {.Filter = MixcloudPublisher.AUDIO_FILTER}
        If dialog.ShowDialog(Me) = True Then AudioFileBox.Text = dialog.FileName
    End Sub

    Private Sub BrowsePictureButton_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog With {.Filter = MixcloudPublisher.PICTURE_FILTER}
        If dialog.ShowDialog(Me) = True Then PictureBox.Text = dialog.FileName
    End Sub

    ''' <summary>
    ''' Closes the window with True once the upload passes its validation.
    ''' </summary>
    Private Sub PublishButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.ViewModel.Upload.Validate()
            Me.DialogResult = True
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

End Class
