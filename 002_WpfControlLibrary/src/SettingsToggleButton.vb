Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

' A toggle button with a settings icon, used externally to expand or show a menu
Public Class SettingsToggleButton
    Inherits ToggleButton

    ''' <summary>
    ''' This is registered on this type, so it is a separate property from
    ''' CustomTextBox.SettingsIconSource. Each one has to be set or bound on its own.
    ''' </summary>
    Public Shared ReadOnly SettingsIconSourceProperty As DependencyProperty =
        DependencyProperty.Register(
            "SettingsIconSource",
            GetType(ImageSource),
            GetType(SettingsToggleButton),
            New PropertyMetadata(Nothing)
        )

    Public Property SettingsIconSource As ImageSource
        Get
            Return CType(GetValue(SettingsIconSourceProperty), ImageSource)
        End Get
        Set(value As ImageSource)
            SetValue(SettingsIconSourceProperty, value)
        End Set
    End Property
End Class
