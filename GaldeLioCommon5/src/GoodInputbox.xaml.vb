Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' How GoodInputbox limits the answer.
''' </summary>
Public Class GoodInputBoxParams

    ''' <summary>
    ''' NumericSeconds: digits and a decimal point only.
    ''' </summary>
    Public Enum ValidCharsEnum
        All
        NumericSeconds
    End Enum

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A maxAnswerLength of 0 means no limit, because the dialog passes it straight to
    ''' TextBox.MaxLength.
    ''' </summary>
    Public Sub New(validChars As ValidCharsEnum, maxAnswerLength As Integer)
        Me.ValidChars = validChars
        Me.MaxAnswerLength = maxAnswerLength
    End Sub

    Public Property ValidChars As ValidCharsEnum = ValidCharsEnum.All
    ''' <summary>
    ''' 0 for no limit.
    ''' </summary>
    Public Property MaxAnswerLength As Integer

End Class

''' <summary>
''' Asks the user for one line of text.
''' </summary>
Partial Public Class GoodInputbox

    Private ReadOnly _Params As GoodInputBoxParams

    Private Sub New(prompt As String, defaultAnswer As String, title As String, params As GoodInputBoxParams)
        InitializeComponent()
        ' Nothing for params gives the defaults: all characters and no length limit. _Params is
        ' therefore never Nothing when the input handler reads it.
        _Params = If(params, New GoodInputBoxParams)
        Me.Title = title
        PromptText.Text = prompt
        ' MaxLength limits only what the user types, so a longer defaultAnswer set in code stays
        ' whole.
        AnswerTextBox.MaxLength = _Params.MaxAnswerLength
        AnswerTextBox.Text = defaultAnswer
        ' With the default answer selected, the user's first keystroke replaces it.
        AnswerTextBox.SelectAll()
        AnswerTextBox.Focus()
    End Sub

    ''' <summary>
    ''' True, with the text in answer, when the user clicks OK.
    ''' </summary>
    Public Overloads Shared Function Show(owner As Window, prompt As String, ByRef answer As String, defaultAnswer As String, title As String, params As GoodInputBoxParams) As Boolean
        Dim box As New GoodInputbox(prompt, defaultAnswer, title, params) With {.Owner = owner}
        ' Any close other than OK returns False and leaves answer as it was.
        If Not box.ShowDialog() Then Return False
        answer = box.AnswerTextBox.Text
        Return True
    End Function

    Public Overloads Shared Function Show(prompt As String, ByRef answer As String, defaultAnswer As String, title As String, params As GoodInputBoxParams) As Boolean
        ' Without an application or a main window, the owner is Nothing and the box shows unowned.
        Return Show(Application.Current?.MainWindow, prompt, answer, defaultAnswer, title, params)
    End Function

    Private Sub AnswerTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles AnswerTextBox.PreviewTextInput
        ' Each piece of text input is checked whole. Under NumericSeconds, "1.5" passes, and "1:5"
        ' is dropped because of the colon.
        If _Params.ValidChars = GoodInputBoxParams.ValidCharsEnum.NumericSeconds Then e.Handled = Not e.Text.All(Function(c) Char.IsDigit(c) OrElse c = "."c)
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' Setting DialogResult closes the window and makes ShowDialog return True.
        DialogResult = True
    End Sub

End Class
