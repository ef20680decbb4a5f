' Declares two attached ImageSource properties, Icon and SelectedIcon, that any UIElement can
' carry, both defaulting to Nothing. No change callback is registered, so setting them has no
' effect by itself. They only store images for whatever reads them.
Imports System.Windows
Imports System.Windows.Media

Namespace Components
Public Class IconExtensions
    Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.RegisterAttached("Icon", GetType(ImageSource), GetType(IconExtensions), New PropertyMetadata(Nothing))

    Public Shared Sub SetIcon(element As UIElement, value As ImageSource)
        element.SetValue(IconProperty, value)
    End Sub

    Public Shared Function GetIcon(element As UIElement) As ImageSource
        Return CType(element.GetValue(IconProperty), ImageSource)
    End Function

    Public Shared ReadOnly SelectedIconProperty As DependencyProperty = DependencyProperty.RegisterAttached("SelectedIcon", GetType(ImageSource), GetType(IconExtensions), New PropertyMetadata(Nothing))

    Public Shared Sub SetSelectedIcon(element As UIElement, value As ImageSource)
        element.SetValue(SelectedIconProperty, value)
    End Sub

    Public Shared Function GetSelectedIcon(element As UIElement) As ImageSource
        Return CType(element.GetValue(SelectedIconProperty), ImageSource)
    End Function
End Class
End Namespace
