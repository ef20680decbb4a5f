' Defines the attached Boolean property Rotate, False by default, with the get and set accessors
' that XAML uses. It has no change callback, so setting it only stores the flag.
Imports System.Windows

Namespace CustomControls
Public Module ImageExtensions
    Public ReadOnly RotateProperty As DependencyProperty = DependencyProperty.RegisterAttached("Rotate", GetType(Boolean), GetType(ImageExtensions), New FrameworkPropertyMetadata(False))

    Public Sub SetRotate(element As DependencyObject, value As Boolean)
        element.SetValue(RotateProperty, value)
    End Sub

    Public Function GetRotate(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(RotateProperty))
    End Function
End Module
End Namespace
