' Implements ICommand over caller-supplied delegates. On construction the command subscribes to
' the view model's PropertyChanged and re-raises CanExecuteChanged for the listed property names.
' CanExecute and Execute first convert the incoming parameter to TParam through GetParam. The
' single-type-argument subclass fits parameterless delegates into the same shape by ignoring the
' parameter.
Imports System.ComponentModel
Imports System.Windows.Input

Namespace Models
    Public Class BaseCommand(Of TViewModel As INotifyPropertyChanged)
        Inherits BaseCommand(Of TViewModel, Object)

        Public Sub New(ByVal viewModel As TViewModel, ByVal canExecuteAction As Func(Of Boolean), ByVal executeAction As Action, ParamArray properties As String())
            ' Wraps the parameterless delegates in lambdas that discard the Object parameter, so
            ' the base class can treat both forms alike.
            MyBase.New(viewModel, Function(param) canExecuteAction(), Sub(param) executeAction(), properties)
        End Sub

        Public Sub New(ByVal viewModel As TViewModel, ByVal executeAction As Action, ParamArray properties As String())
            MyBase.New(viewModel, Function(param) True, Sub(param) executeAction(), properties)
        End Sub
    End Class

    Public Class BaseCommand(Of TViewModel As INotifyPropertyChanged, TParam)
        Implements ICommand

        Private ReadOnly _properties As String()
        Private ReadOnly _canExecuteAction As Func(Of TParam, Boolean)
        Private ReadOnly _executeAction As Action(Of TParam)

        Private ReadOnly _viewModel As TViewModel

        Public Sub New(ByVal viewModel As TViewModel, ByVal canExecuteAction As Func(Of TParam, Boolean), ByVal executeAction As Action(Of TParam), ParamArray properties As String())
            _properties = properties
            _canExecuteAction = canExecuteAction
            _executeAction = executeAction
            _viewModel = viewModel
            ' viewModel must not be Nothing, or this line throws. From here on, the view model's
            ' event holds a reference to this command.
            AddHandler _viewModel.PropertyChanged, AddressOf PropertyChanged
        End Sub

        Public Sub New(ByVal viewModel As TViewModel, ByVal executeAction As Action(Of TParam), ParamArray properties As String())
            Me.New(viewModel, Function(param) True, executeAction, properties)
        End Sub

        Private Sub PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' An empty or missing name list re-raises on every change. With properties {"Name"}, a
            ' change to "Age" raises nothing.
            If _properties Is Nothing OrElse _properties.Length = 0 OrElse _properties.Contains(e.PropertyName) Then RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return _canExecuteAction.Invoke(GetParam(parameter))
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            _executeAction.Invoke(GetParam(parameter))
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        ''' <summary>
        ''' This only asks CommandManager to raise RequerySuggested. It does not raise this
        ''' command's own CanExecuteChanged.
        ''' </summary>
        Public Sub InvalidateCanExecute()
            CommandManager.InvalidateRequerySuggested()
        End Sub

        ''' <summary>
        ''' Nothing maps to TParam's default, such as 0 for Integer. A failed cast also returns the
        ''' default, so "abc" with TParam Integer gives 0. When TParam is Object, the parameter
        ''' passes straight through.
        ''' </summary>
        Private Function GetParam(parameter As Object) As TParam
            Dim defaultParam As TParam = Nothing
            If Not parameter Is Nothing AndAlso GetType(TParam) IsNot GetType(Object) Then
                Try
                    Return CType(parameter, TParam)
                Catch
                    Return defaultParam
                End Try
            ElseIf Not parameter Is Nothing Then
                Return CType(parameter, TParam)
            End If
            Return defaultParam
        End Function
    End Class
End Namespace
