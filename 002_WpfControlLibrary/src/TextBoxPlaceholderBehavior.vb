Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Attached behavior that shows hint text in an empty TextBox by writing the hint into Text and
''' painting it gray. While IsPlaceholderVisible is True, Text holds the hint itself, so code that
''' reads Text must check that flag first.
''' </summary>
Public NotInheritable Class TextBoxPlaceholderBehavior

    Public Shared ReadOnly PlaceholderTextProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("PlaceholderText", GetType(String),
    GetType(TextBoxPlaceholderBehavior),
    New PropertyMetadata(String.Empty, AddressOf OnPlaceholderTextChanged))

    ''' <summary>
    ''' Tracks whether Text currently holds the hint rather than user input.
    ''' </summary>
    Public Shared ReadOnly IsPlaceholderVisibleProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsPlaceholderVisible", GetType(Boolean),
            GetType(TextBoxPlaceholderBehavior), New PropertyMetadata(True))

    Private Sub New()
    End Sub

    Public Shared Function GetPlaceholderText(obj As DependencyObject) As String
        Return CType(obj.GetValue(PlaceholderTextProperty), String)
    End Function

    Public Shared Sub SetPlaceholderText(obj As DependencyObject, value As String)
        obj.SetValue(PlaceholderTextProperty, value)
    End Sub

    Public Shared Function GetIsPlaceholderVisible(obj As DependencyObject) As Boolean
        Return CType(obj.GetValue(IsPlaceholderVisibleProperty), Boolean)
    End Function

    Public Shared Sub SetIsPlaceholderVisible(obj As DependencyObject, value As Boolean)
        obj.SetValue(IsPlaceholderVisibleProperty, value)
    End Sub

    Private Shared Sub OnPlaceholderTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        ' Only a TextBox gets the behavior; other targets keep the value and nothing else happens.
        If TypeOf d Is TextBox Then
            Dim textBox As TextBox = CType(d, TextBox)
            ' Removed first, so a changed hint does not subscribe the handlers again.
            RemoveHandler textBox.GotFocus, AddressOf RemovePlaceholder
            RemoveHandler textBox.LostFocus, AddressOf ShowPlaceholder
            RemoveHandler textBox.TextChanged, AddressOf UpdatePlaceholder
            AddHandler textBox.GotFocus, AddressOf RemovePlaceholder
            AddHandler textBox.LostFocus, AddressOf ShowPlaceholder
            AddHandler textBox.TextChanged, AddressOf UpdatePlaceholder
            ' A hint that is showing is replaced by the new one; with the flag up, emptying Text is
            ' ignored by the TextChanged handler.
            If GetIsPlaceholderVisible(textBox) AndAlso textBox.Text = CStr(e.OldValue) Then
                textBox.Text = String.Empty
            End If
            ShowPlaceholder(textBox, Nothing)
        End If
    End Sub

    Private Shared Sub RemovePlaceholder(sender As Object, e As RoutedEventArgs)

        Dim textBox As TextBox = TryCast(sender, TextBox)
        If textBox IsNot Nothing AndAlso GetIsPlaceholderVisible(textBox) Then
            ' Text is cleared while the flag is still True, so the TextChanged handler does
            ' nothing. Clearing it after resetting the flag would put the hint straight back.
            textBox.Text = String.Empty
            textBox.Foreground = New SolidColorBrush(Colors.Black)
            SetIsPlaceholderVisible(textBox, False)

        End If
    End Sub

    Private Shared Sub ShowPlaceholder(sender As Object, e As RoutedEventArgs)

        Dim textBox As TextBox = TryCast(sender, TextBox)
        ' A focused box gets no hint, so what the user types is never merged with it; the hint
        ' shows once the box loses focus.
        If textBox IsNot Nothing AndAlso Not textBox.IsFocused AndAlso String.IsNullOrEmpty(textBox.Text) Then
            ' Text is set before the flag is raised. Otherwise the TextChanged handler would see
            ' non-empty text with the flag up and reset the flag while the hint is showing.
            textBox.Text = GetPlaceholderText(textBox)
            textBox.Foreground = New SolidColorBrush(Colors.Gray)
            SetIsPlaceholderVisible(textBox, True)

        End If
    End Sub

    Private Shared Sub UpdatePlaceholder(sender As Object, e As TextChangedEventArgs)

        Dim textBox As TextBox = TryCast(sender, TextBox)
        If textBox IsNot Nothing Then
            ' Typing clears the flag. Emptying the box shows the hint again, at once when it has no
            ' focus.
            If Not String.IsNullOrEmpty(textBox.Text) AndAlso GetIsPlaceholderVisible(textBox) Then
                SetIsPlaceholderVisible(textBox, False)
            ElseIf String.IsNullOrEmpty(textBox.Text) AndAlso Not GetIsPlaceholderVisible(textBox) Then
                ShowPlaceholder(textBox, Nothing)

            End If
        End If
    End Sub
End Class
