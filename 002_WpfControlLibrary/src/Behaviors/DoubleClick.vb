' Runs an ICommand when a Control is double-clicked. Setting Command hooks or unhooks
' MouseDoubleClick. The handler reads Command and CommandParameter back from the clicked control
' at click time, so both can change after wiring without rehooking.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Behaviors
''' <summary>
''' Add click behavior on controls.
''' </summary>
Public NotInheritable Class DoubleClick
    Public Shared ReadOnly CommandProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Command",
        GetType(ICommand),
        GetType(DoubleClick),
        New PropertyMetadata(Nothing, AddressOf OnCommandChanged))

    Public Shared ReadOnly CommandParameterProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("CommandParameter",
        GetType(Object),
        GetType(DoubleClick),
        New PropertyMetadata(Nothing))

    Public Shared Function GetCommand(obj As DependencyObject) As ICommand
        Return CType(obj.GetValue(CommandProperty), ICommand)
    End Function

    Public Shared Sub SetCommand(obj As DependencyObject, value As ICommand)
        obj.SetValue(CommandProperty, value)
    End Sub

    Public Shared Function GetCommandParameter(obj As DependencyObject) As Object
        Return obj.GetValue(CommandParameterProperty)
    End Function

    Public Shared Sub SetCommandParameter(obj As DependencyObject, value As Object)
        obj.SetValue(CommandParameterProperty, value)
    End Sub

    Private Shared Sub OnCommandChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim target = TryCast(d, Control)
        If target IsNot Nothing Then
            ' The handler is removed first, so repeated assignments keep one subscription; setting
            ' Command to Nothing leaves the control unhooked.
            RemoveHandler target.MouseDoubleClick, AddressOf OnMouseDoubleClick
            If e.NewValue IsNot Nothing Then
                AddHandler target.MouseDoubleClick, AddressOf OnMouseDoubleClick
            End If
        End If
    End Sub

    Private Shared Sub OnMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim target = TryCast(sender, DependencyObject)
        If target IsNot Nothing Then
            ' The command is read here rather than captured, because one shared handler serves
            ' every control that carries the property.
            Dim command = GetCommand(target)
            If command IsNot Nothing Then
                Dim parameter = GetCommandParameter(target)
                ' When CanExecute returns False the event stays unhandled and keeps bubbling; only
                ' an executed command marks it Handled.
                If command.CanExecute(parameter) Then
                    command.Execute(parameter)
                    e.Handled = True
                End If
            End If
        End If
    End Sub
End Class
End Namespace
