' Defines an attached string property, DisplayName, that any DependencyObject can carry; it
' defaults to an empty string and is read and written through the shared GetDisplayName and
' SetDisplayName methods.
Imports System.Windows


Public Class CustomProperties

    Public Shared ReadOnly DisplayNameProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("DisplayName", GetType(String), GetType(CustomProperties),
                                            New PropertyMetadata(String.Empty))

    Public Shared Sub SetDisplayName(ByVal element As DependencyObject, ByVal value As String)
        element.SetValue(DisplayNameProperty, value)
    End Sub

    Public Shared Function GetDisplayName(ByVal element As DependencyObject) As String
        Return element.GetValue(DisplayNameProperty)
    End Function

End Class
