' Converters that report where a TreeViewItem sits among its siblings or in the tree. Each one
' asks which ItemsControl generated the item, and returns False for anything that is not a
' TreeViewItem or has no such parent.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Converters
Public Class TreeViewLineConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim item As TreeViewItem = TryCast(value, TreeViewItem)

        If item Is Nothing Then
            Return False
        End If

        Dim container As ItemsControl = ItemsControl.ItemsControlFromItemContainer(item)

        If container Is Nothing Then
            Return False
        End If

        ' With three siblings, only index 2 gives True. An index of -1, which the generator
        ' returns for a container it cannot place, also gives True, so such an item is treated as
        ' the last one.
        Dim itemIndex As Integer = container.ItemContainerGenerator.IndexFromContainer(item)
        Return (itemIndex = container.Items.Count - 1) Or (itemIndex = - 1)

    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return False
    End Function
End Class
Public Class TreeViewFirstItemConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim item As TreeViewItem = TryCast(value, TreeViewItem)

        If item Is Nothing Then
            Return False
        End If

        Dim container As ItemsControl = ItemsControl.ItemsControlFromItemContainer(item)

        If container Is Nothing Then
            Return False
        ElseIf Not TypeOf container Is TreeView Then
            Return False
        End If

        Dim itemIndex As Integer = container.ItemContainerGenerator.IndexFromContainer(item)
        Return (itemIndex = 0)

    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return False
    End Function
End Class
Public Class TreeViewRootLevelConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim item As TreeViewItem = TryCast(value, TreeViewItem)

        If item Is Nothing Then
            Return False
        ElseIf ItemsControl.ItemsControlFromItemContainer(item) Is Nothing Then
            Return False
        Else
            ' This is True only when the item's direct parent is the TreeView itself, that is, for
            ' top-level items, because nested items have a TreeViewItem as their parent.
            Return TypeOf ItemsControl.ItemsControlFromItemContainer(item) Is TreeView
        End If
    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
