' ICommand that runs a parameterless Action; CanExecute returns True for every parameter, and
' Execute ignores its parameter.
Imports System.Windows.Input

Public Class RelayCommand
    Implements ICommand

    Private ReadOnly _execute As Action

    Public Sub New(execute As Action)
        _execute = execute
    End Sub

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        _execute.Invoke()
    End Sub
End Class
