' Stand-in for Prism's Prism.Commands.DelegateCommand, DelegateCommand(Of T) and their base
' DelegateCommandBase (the Prism library is not served here): ICommands that run the delegates
' they were given.

Namespace Commands

    ''' <summary>
    ''' What every delegate command shares: the ICommand it is, and a way to tell its users that
    ''' whether it can run may have changed.
    ''' </summary>
    Public MustInherit Class DelegateCommandBase
        Implements ICommand

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        ''' <summary>Tells the command's users to ask CanExecute again.</summary>
        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Protected MustOverride Sub Execute(parameter As Object) Implements ICommand.Execute

        Protected MustOverride Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute

    End Class

    ''' <summary>
    ''' A command that runs an action; it can always run unless a canExecute function says no.
    ''' </summary>
    Public Class DelegateCommand
        Inherits DelegateCommandBase

        Private ReadOnly _Execute As Action
        Private ReadOnly _CanExecute As Func(Of Boolean)

        Public Sub New(executeMethod As Action, Optional canExecuteMethod As Func(Of Boolean) = Nothing)
            If executeMethod Is Nothing Then Throw New ArgumentNullException(NameOf(executeMethod))
            _Execute = executeMethod
            _CanExecute = canExecuteMethod
        End Sub

        Public Overloads Sub Execute()
            _Execute()
        End Sub

        Public Overloads Function CanExecute() As Boolean
            Return _CanExecute Is Nothing OrElse _CanExecute()
        End Function

        Protected Overrides Sub Execute(parameter As Object)
            Execute()
        End Sub

        Protected Overrides Function CanExecute(parameter As Object) As Boolean
            Return CanExecute()
        End Function

    End Class

    ''' <summary>
    ''' A command that runs an action on its parameter, converted to T.
    ''' </summary>
    Public Class DelegateCommand(Of T)
        Inherits DelegateCommandBase

        Private ReadOnly _Execute As Action(Of T)
        Private ReadOnly _CanExecute As Func(Of T, Boolean)

        Public Sub New(executeMethod As Action(Of T), Optional canExecuteMethod As Func(Of T, Boolean) = Nothing)
            If executeMethod Is Nothing Then Throw New ArgumentNullException(NameOf(executeMethod))
            _Execute = executeMethod
            _CanExecute = canExecuteMethod
        End Sub

        Public Overloads Sub Execute(parameter As T)
            _Execute(parameter)
        End Sub

        Public Overloads Function CanExecute(parameter As T) As Boolean
            Return _CanExecute Is Nothing OrElse _CanExecute(parameter)
        End Function

        Protected Overrides Sub Execute(parameter As Object)
            _Execute(CType(parameter, T))
        End Sub

        Protected Overrides Function CanExecute(parameter As Object) As Boolean
            Return _CanExecute Is Nothing OrElse _CanExecute(CType(parameter, T))
        End Function

    End Class

End Namespace
