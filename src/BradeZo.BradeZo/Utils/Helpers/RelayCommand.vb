Imports System.Windows.Input

Namespace Utils.Helpers
''' <summary>
''' Provides a simple implementation of ICommand that delegates command execution and can-execute logic
''' to user-defined delegates, suitable for ViewModel-bound UI commands.
''' </summary>
Public Class RelayCommand
    Implements ICommand

    Private ReadOnly _execute As Action(Of Object)
    Private ReadOnly _canExecute As Func(Of Object, Boolean)

    ''' <summary>
    ''' Creates a RelayCommand that always can execute.
    ''' </summary>
    ''' <param name="execute">The action to run.</param>
    Public Sub New(execute As Action(Of Object))
        ' A Nothing predicate means CanExecute always returns True.
        Me.New(execute, Nothing)
    End Sub

    ''' <summary>
    ''' Creates a RelayCommand with conditional execution.
    ''' </summary>
    ''' <param name="execute">The action to run.</param>
    ''' <param name="canExecute">Predicate evaluated to determine if the command can execute.</param>
    Public Sub New(execute As Action(Of Object), canExecute As Func(Of Object, Boolean))
        If execute Is Nothing Then
            Throw New ArgumentNullException(NameOf(execute))
        End If
        _execute = execute
        _canExecute = canExecute
    End Sub

    ''' <summary>
    ''' Raised when command execution availability changes.
    ''' </summary>
    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    ''' <summary>
    ''' Determines whether the command can execute based on the optional parameter.
    ''' </summary>
    ''' <returns>True if the command can execute, otherwise False.</returns>
    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' The predicate receives the same parameter that Execute will get.
        Return If(_canExecute Is Nothing, True, _canExecute(parameter))
    End Function

    ''' <summary>
    ''' Executes the command.
    ''' </summary>
    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' Re-checked here, so a direct call while disabled does nothing and reports nothing.
        If CanExecute(parameter) Then
            _execute(parameter)
        End If
    End Sub

    ''' <summary>
    ''' Notifies subscribers that CanExecute should be re-evaluated.
    ''' </summary>
    Public Sub RaiseCanExecuteChanged()
        ' Not hooked to CommandManager.RequerySuggested, so WPF re-queries only when this is
        ' called.
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub
End Class
End Namespace
