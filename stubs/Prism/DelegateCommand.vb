' Stand-in for Prism's Prism.Commands.DelegateCommand (the Prism library is not served here):
' an ICommand that runs the delegates it was given.
Imports System.Windows.Input

Namespace Commands

    ''' <summary>
    ''' A command that runs an action; it can always run unless a canExecute function says no.
    ''' </summary>
    Public Class DelegateCommand
        Implements ICommand

        Private ReadOnly _Execute As Action
        Private ReadOnly _CanExecute As Func(Of Boolean)

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub New(executeMethod As Action, Optional canExecuteMethod As Func(Of Boolean) = Nothing)
            If executeMethod Is Nothing Then Throw New ArgumentNullException(NameOf(executeMethod))
            _Execute = executeMethod
            _CanExecute = canExecuteMethod
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return _CanExecute Is Nothing OrElse _CanExecute()
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            _Execute()
        End Sub

    End Class

    ''' <summary>
    ''' A command that runs an action on its parameter, converted to T.
    ''' </summary>
    Public Class DelegateCommand(Of T)
        Implements ICommand

        Private ReadOnly _Execute As Action(Of T)
        Private ReadOnly _CanExecute As Func(Of T, Boolean)

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub New(executeMethod As Action(Of T), Optional canExecuteMethod As Func(Of T, Boolean) = Nothing)
            If executeMethod Is Nothing Then Throw New ArgumentNullException(NameOf(executeMethod))
            _Execute = executeMethod
            _CanExecute = canExecuteMethod
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return _CanExecute Is Nothing OrElse _CanExecute(CType(parameter, T))
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            _Execute(CType(parameter, T))
        End Sub

    End Class

End Namespace
