' Stand-in for Prism's commands (Prism.Core is not served here). Only the members that 002 and 006
' call: DelegateCommand, DelegateCommand(Of T) and DelegateCommandBase.RaiseCanExecuteChanged.
Imports System.Windows.Input

Namespace Commands

    ''' <summary>
    ''' An ICommand around delegates. RaiseCanExecuteChanged makes bound controls ask CanExecute again.
    ''' </summary>
    Public MustInherit Class DelegateCommandBase
        Implements ICommand

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Protected MustOverride Sub Execute(parameter As Object)
        Protected MustOverride Function CanExecute(parameter As Object) As Boolean

        Private Sub ICommand_Execute(parameter As Object) Implements ICommand.Execute
            Execute(parameter)
        End Sub

        Private Function ICommand_CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return CanExecute(parameter)
        End Function

    End Class

    ''' <summary>
    ''' A command without a parameter; it can always execute unless a canExecute function is given.
    ''' </summary>
    Public Class DelegateCommand
        Inherits DelegateCommandBase

        Private ReadOnly _execute As Action
        Private ReadOnly _canExecute As Func(Of Boolean)

        Public Sub New(executeMethod As Action)
            Me.New(executeMethod, Function() True)
        End Sub

        Public Sub New(executeMethod As Action, canExecuteMethod As Func(Of Boolean))
            _execute = executeMethod
            _canExecute = canExecuteMethod
        End Sub

        Public Overloads Sub Execute()
            _execute()
        End Sub

        Protected Overloads Overrides Sub Execute(parameter As Object)
            Execute()
        End Sub

        Protected Overrides Function CanExecute(parameter As Object) As Boolean
            Return _canExecute()
        End Function

    End Class

    ''' <summary>
    ''' A command whose parameter (the binding's CommandParameter) is handed to the delegates as T.
    ''' </summary>
    Public Class DelegateCommand(Of T)
        Inherits DelegateCommandBase

        Private ReadOnly _execute As Action(Of T)
        Private ReadOnly _canExecute As Func(Of T, Boolean)

        Public Sub New(executeMethod As Action(Of T))
            Me.New(executeMethod, Function(p) True)
        End Sub

        Public Sub New(executeMethod As Action(Of T), canExecuteMethod As Func(Of T, Boolean))
            _execute = executeMethod
            _canExecute = canExecuteMethod
        End Sub

        Protected Overrides Sub Execute(parameter As Object)
            _execute(CType(parameter, T))
        End Sub

        Protected Overrides Function CanExecute(parameter As Object) As Boolean
            Return _canExecute(CType(parameter, T))
        End Function

    End Class

End Namespace
