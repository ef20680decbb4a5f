Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class CustomTreeView
    Inherits TreeView

    ''' <summary>
    ''' Defaults to True.
    ''' </summary>
    Public Shared ReadOnly IsLinesEnableProperty As DependencyProperty =
        DependencyProperty.Register(
            "IsLinesEnable",
            GetType(Boolean),
            GetType(CustomTreeView),
            New PropertyMetadata(True)
        )

    Public Property IsLinesEnable As Boolean
        Get
            Return CBool(GetValue(IsLinesEnableProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsLinesEnableProperty, value)
        End Set
    End Property

    ' Depth of nested scroll-to-selection suppressions. While it is above zero, the
    ' RequestBringIntoView class handler drops scroll requests from selected items.
    ' Each suppression is released one dispatcher tick later, at Background priority.
    Private _suppressScrollToSelectionDepth As Integer

    ' Hook both of these so we catch focus moving into the tree.
    Protected Overrides Sub OnIsKeyboardFocusWithinChanged(e As DependencyPropertyChangedEventArgs)
        ' Suppression is raised before the base handler runs, so any bring-into-view the base
        ' triggers for the selected item is already blocked.
        If CBool(e.NewValue) Then SuppressScrollToSelection()
        MyBase.OnIsKeyboardFocusWithinChanged(e)
    End Sub

    Protected Overrides Sub OnGotFocus(e As RoutedEventArgs)
        ' One focus move can fire both hooks. Each call adds its own depth and queues its own
        ' release, so the counts stay balanced.
        SuppressScrollToSelection()
        MyBase.OnGotFocus(e)
    End Sub

    Private Sub SuppressScrollToSelection()
        ' The handler only blocks selected items, so with nothing selected there is nothing to
        ' suppress.
        If SelectedItem Is Nothing Then Return
        _suppressScrollToSelectionDepth += 1
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background,
                               Sub()
                                   ' Math.Max keeps the depth from going below zero.
                                   _suppressScrollToSelectionDepth = Math.Max(0, _suppressScrollToSelectionDepth - 1)
                               End Sub)
    End Sub

    ''' <summary>
    ''' A class handler applies to every TreeViewItem, including items in plain TreeViews. Those
    ''' pass through because their owner is not a CustomTreeView.
    ''' </summary>
    Shared Sub New()
        ' Register a single class handler for RequestBringIntoView on TreeViewItems
        ' to block scroll-to-selection while suppression is active.
        EventManager.RegisterClassHandler(
            GetType(TreeViewItem),
            FrameworkElement.RequestBringIntoViewEvent,
            New RequestBringIntoViewEventHandler(AddressOf OnTreeViewItemRequestBringIntoView)
        )
    End Sub

    Private Shared Sub OnTreeViewItemRequestBringIntoView(sender As Object, e As RequestBringIntoViewEventArgs)
        Dim item = TryCast(sender, TreeViewItem)
        ' Only selected items are blocked. Other items still scroll into view normally.
        If item Is Nothing OrElse Not item.IsSelected Then Return
        Dim ownerTree = TryCast(FindOwnerTreeView(item), CustomTreeView)
        If ownerTree IsNot Nothing AndAlso ownerTree._suppressScrollToSelectionDepth > 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the nearest TreeView ancestor, so for nested trees this is the innermost one.
    ''' </summary>
    Private Shared Function FindOwnerTreeView(item As TreeViewItem) As TreeView
        If item Is Nothing Then Return Nothing
        ' VisualTreeHelper walks the templated visual tree up to the owning TreeView.
        Dim node As DependencyObject = VisualTreeHelper.GetParent(item)
        While node IsNot Nothing
            Dim tv = TryCast(node, TreeView)
            If tv IsNot Nothing Then Return tv
            node = VisualTreeHelper.GetParent(node)
        End While
        Return Nothing
    End Function
End Class
