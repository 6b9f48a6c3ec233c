' Stand-in for Prism.Commands.DelegateCommand (Prism is not served): an ICommand that calls the
' given delegates, with only the members the parts use.
Imports System.Windows.Input

Namespace Prism.Commands
    ''' <summary>What both commands share: telling their users that CanExecute may have changed.</summary>
    Public MustInherit Class DelegateCommandBase
        Implements ICommand

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Protected MustOverride Sub ICommand_Execute(parameter As Object) Implements ICommand.Execute
        Protected MustOverride Function ICommand_CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
    End Class

    Public Class DelegateCommand
        Inherits DelegateCommandBase

        Private ReadOnly _Execute As Action
        Private ReadOnly _CanExecute As Func(Of Boolean)

        ''' <summary>
        ''' A null execute is accepted here and fails only when Execute runs, whereas Prism's
        ''' constructor throws ArgumentNullException at once.
        ''' </summary>
        Sub New(execute As Action, Optional canExecute As Func(Of Boolean) = Nothing)
            _Execute = execute
            _CanExecute = canExecute
        End Sub

        Public Sub Execute()
            _Execute()
        End Sub

        Public Function CanExecute() As Boolean
            Return _CanExecute Is Nothing OrElse _CanExecute()
        End Function

        Protected Overrides Sub ICommand_Execute(parameter As Object)
            Execute()
        End Sub

        Protected Overrides Function ICommand_CanExecute(parameter As Object) As Boolean
            Return CanExecute()
        End Function
    End Class

    Public Class DelegateCommand(Of T)
        Inherits DelegateCommandBase

        Private ReadOnly _Execute As Action(Of T)
        Private ReadOnly _CanExecute As Func(Of T, Boolean)

        ''' <summary>
        ''' Nothing is checked here, whereas Prism's constructor throws ArgumentNullException for a
        ''' null delegate and InvalidCastException when T is a non-nullable value type.
        ''' </summary>
        Sub New(execute As Action(Of T), Optional canExecute As Func(Of T, Boolean) = Nothing)
            _Execute = execute
            _CanExecute = canExecute
        End Sub

        Public Sub Execute(parameter As T)
            _Execute(parameter)
        End Sub

        Public Function CanExecute(parameter As T) As Boolean
            Return _CanExecute Is Nothing OrElse _CanExecute(parameter)
        End Function

        Protected Overrides Sub ICommand_Execute(parameter As Object)
            Execute(CType(parameter, T))
        End Sub

        Protected Overrides Function ICommand_CanExecute(parameter As Object) As Boolean
            Return CanExecute(CType(parameter, T))
        End Function
    End Class
End Namespace
