' Gives an element a rounded-rectangle clip whose corner radius is the attached Clip value.
' Setting the value hooks the element's SizeChanged event and clips at once. Each later resize
' rebuilds the geometry from the new actual size, so the clip follows the element's size.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Behaviors
''' <summary>
''' Clips visuals using a <see cref="RectangleGeometry"/> that supports corner radii,
''' which is not available when using <see cref="UIElement.Clip"/> normally.
''' </summary>
Public NotInheritable Class CornerRadiusClip
    Public Shared ReadOnly ClipProperty As DependencyProperty =
        DependencyProperty.RegisterAttached(
            "Clip",
            GetType(Double),
            GetType(CornerRadiusClip),
            New PropertyMetadata(0.0, AddressOf OnClipChanged))

    Public Shared Function GetClip(obj As DependencyObject) As Double
        Return obj.GetValue(ClipProperty)
    End Function

    Public Shared Sub SetClip(obj As DependencyObject, value As Double)
        obj.SetValue(ClipProperty, value)
    End Sub

    Private Shared Sub OnClipChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim element = TryCast(d, FrameworkElement)
        If element IsNot Nothing Then
            ' Removing before adding keeps a single subscription when the value changes more than
            ' once on the same element.
            RemoveHandler element.SizeChanged, AddressOf OnSizeChanged
            AddHandler element.SizeChanged, AddressOf OnSizeChanged
            UpdateClip(element)
        End If
    End Sub

    Private Shared Sub OnSizeChanged(sender As Object, e As SizeChangedEventArgs)
        UpdateClip(CType(sender, FrameworkElement))
    End Sub

    Private Shared Sub UpdateClip(element As FrameworkElement)
        ' Before layout, or at zero size, there is nothing to clip. The existing Clip is kept, and
        ' the next SizeChanged sets it.
        If element.ActualWidth <= 0 OrElse element.ActualHeight <= 0 Then Return
        Dim radius = GetClip(element)
        ' The same radius is used for X and Y, so a value of 8 on a 100 by 40 element gives 8 by 8
        ' corners on Rect(0, 0, 100, 40).
        element.Clip = New RectangleGeometry(New Rect(0, 0, element.ActualWidth, element.ActualHeight), radius, radius)
    End Sub
End Class
End Namespace
