Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' TextBox that selects all its text on keyboard focus and on double-click, and rounds its corners
''' to half its height.
''' </summary>
Public Class CustomTextBox
    Inherits TextBox

    ' Tracks whether focus is moving to a menu so we don't fight the context
    ' menu's clipboard commands by selecting all on its focus round trip.
    Private _focusWentToMenu As Boolean

    Public Shared ReadOnly DynamicCornerRadiusProperty As DependencyProperty =
        DependencyProperty.Register(
            "DynamicCornerRadius",
            GetType(CornerRadius),
            GetType(CustomTextBox),
            New PropertyMetadata(New CornerRadius(0.0))
        )

    Public Property DynamicCornerRadius As CornerRadius
        Get
            ' Nothing converted to a structure gives the default CornerRadius with every corner at
            ' zero.
            Dim value = GetValue(DynamicCornerRadiusProperty)
            If value Is Nothing Then Return Nothing
            Return CType(value, CornerRadius)
        End Get
        Set(ByVal value As CornerRadius)
            SetValue(DynamicCornerRadiusProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowSettingsButtonProperty As DependencyProperty =
        DependencyProperty.Register(
            "ShowSettingsButton",
            GetType(Boolean),
            GetType(CustomTextBox),
            New PropertyMetadata(False)
        )

    Public Property ShowSettingsButton As Boolean
        Get
            Return CBool(GetValue(ShowSettingsButtonProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowSettingsButtonProperty, value)
        End Set
    End Property

    ' Display name shown above the textbox
    Public Shared ReadOnly DisplayNameProperty As DependencyProperty =
        DependencyProperty.Register(
            "DisplayName",
            GetType(String),
            GetType(CustomTextBox),
            New PropertyMetadata(String.Empty)
        )

    Public Property DisplayName As String
        Get
            Return CStr(GetValue(DisplayNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(DisplayNameProperty, value)
        End Set
    End Property

    ' Separate background used when the control is read-only (like a label/TextBlock)
    Public Shared ReadOnly ReadOnlyBackgroundProperty As DependencyProperty =
        DependencyProperty.Register(
            "ReadOnlyBackground",
            GetType(Brush),
            GetType(CustomTextBox),
            New FrameworkPropertyMetadata(Nothing)
        )

    Public Property ReadOnlyBackground As Brush
        Get
            Return CType(GetValue(ReadOnlyBackgroundProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(ReadOnlyBackgroundProperty, value)
        End Set
    End Property

    ' Icon/Command for the optional "settings" button
    Public Shared ReadOnly SettingsIconSourceProperty As DependencyProperty =
        DependencyProperty.Register(
            "SettingsIconSource",
            GetType(ImageSource),
            GetType(CustomTextBox),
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

    Public Shared ReadOnly SettingsCommandProperty As DependencyProperty =
        DependencyProperty.Register(
            "SettingsCommand",
            GetType(ICommand),
            GetType(CustomTextBox),
            New PropertyMetadata(Nothing)
        )

    Public Property SettingsCommand As ICommand
        Get
            Return CType(GetValue(SettingsCommandProperty), ICommand)
        End Get
        Set(value As ICommand)
            SetValue(SettingsCommandProperty, value)
        End Set
    End Property

    ' When focus is gained via keyboard (e.g. tab), select all text by default
    ' Unless focus came from (inside) the context menu (Copy/Paste/Cut)
    Protected Overrides Sub OnGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
        MyBase.OnGotKeyboardFocus(e)
        ' The flag covers the menu the focus left for. The OldFocus walk covers focus that came
        ' straight from a menu.
        Dim fromMenu = _focusWentToMenu OrElse IsInsideMenu(e.OldFocus)
        _focusWentToMenu = False
        ' A held mouse button means a click is placing the caret, and select-all would override
        ' it. Multi-line boxes never select all on focus.
        If Not fromMenu AndAlso Mouse.LeftButton <> MouseButtonState.Pressed AndAlso Mouse.RightButton <> MouseButtonState.Pressed AndAlso AcceptsReturn = False Then SelectAll()
    End Sub

    ' Remember if focus leaves for a menu so we don't re-select on focus returning
    Protected Overrides Sub OnLostKeyboardFocus(e As KeyboardFocusChangedEventArgs)
        MyBase.OnLostKeyboardFocus(e)
        _focusWentToMenu = IsInsideMenu(e.NewFocus)
    End Sub

    ''' <summary>
    ''' Any MenuBase ancestor counts, which covers both Menu and ContextMenu.
    ''' </summary>
    Private Shared Function IsInsideMenu(element As IInputElement) As Boolean
        Dim node = TryCast(element, DependencyObject)
        While node IsNot Nothing
            If TypeOf node Is MenuBase Then Return True
            node = GetParentNode(node)
        End While
        Return False
    End Function

    ' Double-click to select all. Clicks landing on an embedded button such as
    ' SettingsToggleButton are left for that button.
    Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnPreviewMouseLeftButtonDown(e)
        ' ClickCount >= 2 covers triple clicks as well, so each later click selects all again
        ' instead of falling back to word selection.
        If Not e.Handled AndAlso
           e.ClickCount >= 2 AndAlso
           Not AcceptsReturn AndAlso
           Focusable AndAlso
           Not IsOnTemplateButton(e.OriginalSource) Then
            ' Focus comes before SelectAll. The mouse button is still down, so OnGotKeyboardFocus
            ' skips its own SelectAll here.
            Focus()
            SelectAll()
            ' Marking the preview handled stops TextBox's own double-click word selection from
            ' replacing the select-all.
            e.Handled = True
        End If
    End Sub

    ' Only suppress the selection when a template button (e.g. SettingsToggleButton)
    ' is actually in the path of the press between its origin and this textbox.
    Private Function IsOnTemplateButton(source As Object) As Boolean
        Dim node = TryCast(source, DependencyObject)
        ' The walk stops at this textbox, so a button that contains the textbox is not counted.
        While node IsNot Nothing AndAlso node IsNot Me
            If TypeOf node Is ButtonBase Then Return True
            node = GetParentNode(node)
        End While
        Return False
    End Function

    Private Shared Function GetParentNode(node As DependencyObject) As DependencyObject
        ' VisualTreeHelper.GetParent throws for non-Visual elements; LogicalTreeHelper.GetParent is visual-agnostic.
        If TypeOf node Is Visual Then Return VisualTreeHelper.GetParent(node)
        Return LogicalTreeHelper.GetParent(node)
    End Function

    ' Update template properties whenever the control is resized
    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)

        ' Keep the corner radius up-to-date.
        Dim height = sizeInfo.NewSize.Height
        ' The radius is half the height, capped at 15 above a height of 30. For example, height 24
        ' gives 12 and height 40 gives 15.
        DynamicCornerRadius = New CornerRadius(height / 2)
        If height > 30 Then
            DynamicCornerRadius = New CornerRadius(15)
        End If
    End Sub
End Class
