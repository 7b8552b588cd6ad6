Imports System.Windows

''' <summary>
''' What the user chose in the EvaluationDialog.
''' </summary>
Public Enum EvaluationDialogResult
    Quit = 0
    UseEvaluation
    Activate
End Enum

''' <summary>
''' Offers the evaluation while its days last (DaysInUse up to ExtendedTrialDays), the licence
''' window (Activate), or to quit. The window binds to itself and holds no fields of WPF controls,
''' so that under Mono, with only the window classes of stubs/PresentationFramework, the type (and
''' so the licence manager's GetValidLicenseAsync, which holds one) loads.
''' </summary>
Partial Public Class EvaluationDialog

    Private ReadOnly _ProductName As String
    Private ReadOnly _DaysInUse As Integer?
    Private _Result As EvaluationDialogResult = EvaluationDialogResult.Quit

    ''' <summary>
    ''' evaluation is Nothing when the evaluation can't be read: it is not offered then.
    ''' </summary>
    Public Sub New(evaluation As RegistryEvaluationMonitor, productName As String)
        InitializeComponent()
        _ProductName = productName
        _DaysInUse = evaluation?.DaysInUse
    End Sub

    Public Property TrialDays As Integer = 30
    Public Property ExtendedTrialDays As Integer = 30
    Public Property EvaluationNotes As String = ""

    Public ReadOnly Property ProductName As String
        Get
            Return _ProductName
        End Get
    End Property

    Public ReadOnly Property CanUseEvaluation As Boolean
        Get
            Return _DaysInUse.HasValue AndAlso _DaysInUse.Value <= ExtendedTrialDays
        End Get
    End Property

    Public ReadOnly Property DaysText As String
        Get
            If Not _DaysInUse.HasValue Then Return "The evaluation can't be read. Activate a licence to continue."
            If Not CanUseEvaluation Then Return $"Your evaluation has ended (day {_DaysInUse} of {ExtendedTrialDays}). Activate a licence to continue."
            If _DaysInUse.Value <= TrialDays Then Return $"You are on day {_DaysInUse} of your {TrialDays} day evaluation."
            Return $"Your {TrialDays} day evaluation is extended: you are on day {_DaysInUse} of {ExtendedTrialDays}."
        End Get
    End Property

    Public Overloads Function ShowDialog() As EvaluationDialogResult
        DataContext = Me
        MyBase.ShowDialog()
        Return _Result
    End Function

    Private Sub UseEvaluationButton_Click(sender As Object, e As RoutedEventArgs)
        If Not CanUseEvaluation Then Exit Sub
        _Result = EvaluationDialogResult.UseEvaluation
        Close()
    End Sub

    Private Sub ActivateButton_Click(sender As Object, e As RoutedEventArgs)
        _Result = EvaluationDialogResult.Activate
        Close()
    End Sub

End Class
