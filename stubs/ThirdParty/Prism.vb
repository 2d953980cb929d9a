' Stand-in for Prism (Prism.Commands, not served here): only what the project uses. No WPF types.
Imports System.Windows.Input

Namespace Prism.Commands

    Public MustInherit Class DelegateCommandBase
        Implements ICommand

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub RaiseCanExecuteChanged()
            ' Raised directly on the calling thread; Prism instead posts CanExecuteChanged through
            ' the SynchronizationContext captured when the command was made, if there is one.
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Private Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return CanExecuteObject(parameter)
        End Function

        Private Sub Execute(parameter As Object) Implements ICommand.Execute
            ExecuteObject(parameter)
        End Sub

        Friend MustOverride Function CanExecuteObject(parameter As Object) As Boolean

        Friend MustOverride Sub ExecuteObject(parameter As Object)
    End Class

    Public Class DelegateCommand
        Inherits DelegateCommandBase

        Private ReadOnly _executeMethod As Action
        Private ReadOnly _canExecuteMethod As Func(Of Boolean)

        Public Sub New(executeMethod As Action)
            Me.New(executeMethod, Nothing)
        End Sub

        Public Sub New(executeMethod As Action, canExecuteMethod As Func(Of Boolean))
            If executeMethod Is Nothing Then Throw New ArgumentNullException(NameOf(executeMethod))
            _executeMethod = executeMethod
            _canExecuteMethod = canExecuteMethod
        End Sub

        Public Sub Execute()
            _executeMethod()
        End Sub

        Public Function CanExecute() As Boolean
            Return _canExecuteMethod Is Nothing OrElse _canExecuteMethod()
        End Function

        Friend Overrides Function CanExecuteObject(parameter As Object) As Boolean
            Return CanExecute()
        End Function

        Friend Overrides Sub ExecuteObject(parameter As Object)
            Execute()
        End Sub
    End Class

    Public Class DelegateCommand(Of T)
        Inherits DelegateCommandBase

        Private ReadOnly _executeMethod As Action(Of T)

        Public Sub New(executeMethod As Action(Of T))
            ' No check on T here; Prism's constructor throws for a T that is a non-nullable value
            ' type.
            If executeMethod Is Nothing Then Throw New ArgumentNullException(NameOf(executeMethod))
            _executeMethod = executeMethod
        End Sub

        Public Sub Execute(parameter As T)
            _executeMethod(parameter)
        End Sub

        Public Function CanExecute(parameter As T) As Boolean
            Return True
        End Function

        Friend Overrides Function CanExecuteObject(parameter As Object) As Boolean
            Return CanExecute(ToT(parameter))
        End Function

        Friend Overrides Sub ExecuteObject(parameter As Object)
            Execute(ToT(parameter))
        End Sub

        Private Shared Function ToT(parameter As Object) As T
            If parameter Is Nothing Then Return Nothing
            Return DirectCast(parameter, T)
        End Function
    End Class

End Namespace
