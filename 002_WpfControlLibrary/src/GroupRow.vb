' Declares three attached properties that any dependency object can carry: a group-row flag,
' optional content of any type, and a span margin. Each property has a shared Get/Set pair named
' in the pattern XAML uses for attached properties. Nothing in this class reads them back. Unset
' values fall back to the registered defaults: False, Nothing and a zero Thickness.
Imports System.Windows

Public Class GroupRow

    Public Shared ReadOnly IsGroupRowProperty As DependencyProperty =
    DependencyProperty.RegisterAttached(
        "IsGroupRow",
        GetType(Boolean),
        GetType(GroupRow),
        New PropertyMetadata(False)
    )

    ''' <summary>
    ''' Reads a property that was never set as the registered default False; a Nothing obj throws a
    ''' NullReferenceException.
    ''' </summary>
    Public Shared Function GetIsGroupRow(obj As DependencyObject) As Boolean
        Return CBool(obj.GetValue(IsGroupRowProperty))
    End Function

    Public Shared Sub SetIsGroupRow(obj As DependencyObject, value As Boolean)
        obj.SetValue(IsGroupRowProperty, value)
    End Sub

    ' Optional content (text, panel, checkbox, etc) displayed inside the group span region.
    Public Shared ReadOnly GroupContentProperty As DependencyProperty =
    DependencyProperty.RegisterAttached(
        "GroupContent",
        GetType(Object),
        GetType(GroupRow),
        New PropertyMetadata(Nothing)
    )

    Public Shared Function GetGroupContent(obj As DependencyObject) As Object
        Return obj.GetValue(GroupContentProperty)
    End Function

    Public Shared Sub SetGroupContent(obj As DependencyObject, value As Object)
        obj.SetValue(GroupContentProperty, value)
    End Sub

    ' Sets the margin to push the span inward from the edges of the span area
    Public Shared ReadOnly SpanMarginProperty As DependencyProperty =
    DependencyProperty.RegisterAttached(
        "SpanMargin",
        GetType(Thickness),
        GetType(GroupRow),
        New PropertyMetadata(New Thickness(0))
    )

    ''' <summary>
    ''' Because Thickness is a structure, Return Nothing gives an all-zero Thickness, the same as
    ''' the registered default.
    ''' </summary>
    Public Shared Function GetSpanMargin(obj As DependencyObject) As Thickness
        Dim value = obj.GetValue(SpanMarginProperty)
        If value Is Nothing Then Return Nothing
        Return CType(value, Thickness)
    End Function

    Public Shared Sub SetSpanMargin(obj As DependencyObject, value As Thickness)
        obj.SetValue(SpanMarginProperty, value)
    End Sub
End Class
