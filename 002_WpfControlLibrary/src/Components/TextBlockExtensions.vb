' Makes a TextBlock's inline content bindable through the attached BindableInlines property. Each
' time the value changes, the callback replaces the TextBlock's inlines with the new sequence;
' other element types accept the property but are left untouched.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Namespace Components
Public Class TextBlockExtensions
    Public Shared ReadOnly BindableInlinesProperty As DependencyProperty = DependencyProperty.RegisterAttached("BindableInlines", GetType(IEnumerable(Of Inline)), GetType(TextBlockExtensions), New PropertyMetadata(CType(Nothing, IEnumerable(Of Inline)), AddressOf OnBindableInlinesChanged))

    Public Shared Sub SetBindableInlines(ByVal element As DependencyObject, ByVal value As IEnumerable(Of Inline))
        element.SetValue(BindableInlinesProperty, value)
    End Sub

    Public Shared Function GetBindableInlines(ByVal element As DependencyObject) As IEnumerable(Of Inline)
        Return CType(element.GetValue(BindableInlinesProperty), IEnumerable(Of Inline))
    End Function

    Private Shared Sub OnBindableInlinesChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim textBlock As TextBlock = TryCast(d, TextBlock)

        If textBlock IsNot Nothing Then
            ' Existing inlines are cleared on every change, including when the new value is
            ' Nothing, which leaves the TextBlock empty.
            textBlock.Inlines.Clear()
            Dim newInlines As IEnumerable(Of Inline) = TryCast(e.NewValue, IEnumerable(Of Inline))

            If newInlines IsNot Nothing Then
                ' The sequence is read once here, so items added to it later appear only if a
                ' different sequence is assigned.
                textBlock.Inlines.AddRange(newInlines)
            End If
        End If
    End Sub
End Class
End Namespace
