' Extends the WPF ComboBox with an optional search box in its drop-down that filters the items,
' keyboard movement between that box and the items, and a pill-shaped corner radius. Text typed in
' the template part SearchBox flows into SearchText, whose change callback rebuilds the Filter on
' the default view of ItemsSource, using GetItemText and a per-type property cache for each item's
' text. Opening the drop-down records the selection and, when Searchable, focuses the search box;
' closing it clears the search and restores that selection if none is left.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class CustomComboBox
    Inherits ComboBox

    ''' <summary>
    ''' Recomputed from the rendered height on every size change, so a value set from outside lasts
    ''' only until the next resize.
    ''' </summary>
    Public Shared ReadOnly DynamicCornerRadiusProperty As DependencyProperty =
        DependencyProperty.Register("DynamicCornerRadius", GetType(CornerRadius),
            GetType(CustomComboBox), New PropertyMetadata(New CornerRadius(0)))

    ''' <summary>
    ''' Maps an item's runtime type to its DisplayMemberPath property, or to Nothing when the type
    ''' has none, so reflection runs once per type; cleared whenever the path changes.
    ''' </summary>
    Private ReadOnly _displayPropertyCache As New Dictionary(Of Type, PropertyInfo)()
    ''' <summary>
    ''' Selection at the moment the drop-down opened, put back on close if nothing is selected then.
    ''' </summary>
    Private _selectionBeforeDropDown As Object

    Public Shared ReadOnly SearchTextProperty As DependencyProperty =
        DependencyProperty.Register("SearchText", GetType(String),
            GetType(CustomComboBox), New PropertyMetadata(String.Empty, AddressOf OnSearchTextChanged))

    Public Shared ReadOnly SearchableProperty As DependencyProperty =
        DependencyProperty.Register("Searchable", GetType(Boolean),
            GetType(CustomComboBox), New PropertyMetadata(False))

    Public Shared ReadOnly IsRectangularWithNoBorderProperty As DependencyProperty =
        DependencyProperty.Register("IsRectangularWithNoBorder", GetType(Boolean),
            GetType(CustomComboBox), New PropertyMetadata(False))

    Public Shared ReadOnly SettingsIconSourceProperty As DependencyProperty =
        DependencyProperty.Register("SettingsIconSource", GetType(ImageSource),
            GetType(CustomComboBox), New PropertyMetadata(Nothing))

    Public Shared ReadOnly ShowSettingsButtonProperty As DependencyProperty =
        DependencyProperty.Register("ShowSettingsButton", GetType(Boolean),
            GetType(CustomComboBox), New PropertyMetadata(False))

    Public Shared ReadOnly DisplayNameProperty As DependencyProperty =
        DependencyProperty.Register("DisplayName", GetType(String),
            GetType(CustomComboBox), New PropertyMetadata(String.Empty))

    Public Shared ReadOnly SettingsCommandProperty As DependencyProperty =
        DependencyProperty.Register("SettingsCommand", GetType(ICommand),
            GetType(CustomComboBox), New PropertyMetadata(Nothing))

    Public Shared ReadOnly DropDownWidthProperty As DependencyProperty =
        DependencyProperty.Register("DropDownWidth", GetType(Double),
            GetType(CustomComboBox), New PropertyMetadata(Double.NaN))

    Public Property DynamicCornerRadius As CornerRadius
        Get
            Dim value = GetValue(DynamicCornerRadiusProperty)
            If value Is Nothing Then Return New CornerRadius(0)
            Return CType(value, CornerRadius)
        End Get
        Set(ByVal value As CornerRadius)
            SetValue(DynamicCornerRadiusProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnRenderSizeChanged(ByVal sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        ' Half the height gives fully rounded ends: a box 28 high gets a radius of 14.
        DynamicCornerRadius = New CornerRadius(sizeInfo.NewSize.Height / 2)
    End Sub


    Public Property SearchText As String
        Get
            Return CType(GetValue(SearchTextProperty), String)
        End Get
        Set(value As String)
            SetValue(SearchTextProperty, value)
        End Set
    End Property

    Public Property Searchable As Boolean
        Get
            Return CBool(GetValue(SearchableProperty))
        End Get
        Set(value As Boolean)
            SetValue(SearchableProperty, value)
        End Set
    End Property

    Public Property SettingsIconSource As ImageSource
        Get
            Return CType(GetValue(SettingsIconSourceProperty), ImageSource)
        End Get
        Set(value As ImageSource)
            SetValue(SettingsIconSourceProperty, value)
        End Set
    End Property

    Public Property IsRectangularWithNoBorder As Boolean
        Get
            Return CBool(GetValue(IsRectangularWithNoBorderProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsRectangularWithNoBorderProperty, value)
        End Set
    End Property

    Public Property ShowSettingsButton As Boolean
        Get
            Return CBool(GetValue(ShowSettingsButtonProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowSettingsButtonProperty, value)
        End Set
    End Property

    Public Property DisplayName As String
        Get
            Return CType(GetValue(DisplayNameProperty), String)
        End Get
        Set(value As String)
            SetValue(DisplayNameProperty, value)
        End Set
    End Property

    Public Property SettingsCommand As ICommand
        Get
            Return CType(GetValue(SettingsCommandProperty), ICommand)
        End Get
        Set(value As ICommand)
            SetValue(SettingsCommandProperty, value)
        End Set
    End Property

    Public Property DropDownWidth As Double
        Get
            Return CDbl(GetValue(DropDownWidthProperty))
        End Get
        Set(value As Double)
            SetValue(DropDownWidthProperty, value)
        End Set
    End Property

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        ' Both parts are looked up by name and either may be missing; the search features tied to
        ' a missing part then stay inactive.
        Dim searchBox As TextBox = TryCast(GetTemplateChild("SearchBox"), TextBox)
        Dim searchButton As Button = TryCast(GetTemplateChild("SearchButton"), Button)

        If searchBox IsNot Nothing Then
            AddHandler searchBox.TextChanged, AddressOf SearchBox_TextChanged
            AddHandler searchBox.PreviewKeyDown, AddressOf SearchBox_PreviewKeyDown
        End If

        If searchButton IsNot Nothing Then
            AddHandler searchButton.Click, AddressOf SearchButton_Click
        End If
    End Sub

    Private Shared Sub OnSearchTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim comboBox As CustomComboBox = TryCast(d, CustomComboBox)

        comboBox?.FilterItems()
    End Sub

    Private Sub SearchBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim textBox As TextBox = TryCast(sender, TextBox)
        If textBox IsNot Nothing Then
            ' Mirrors the box into SearchText, which triggers FilterItems through the property
            ' callback.
            SearchText = textBox.Text

        End If
    End Sub

    ''' <summary>
    ''' Enter commits a match and closes the list; Down moves focus to the first item, from where
    ''' ComboBoxItem_PreviewKeyDown takes over the arrow keys.
    ''' </summary>
    Private Sub SearchBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                CommitSearchMatch(e)

            Case Key.Down
                FocusItemAt(0)
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Handles arrow and Enter keys on an item only when Searchable; otherwise the keys fall
    ''' through to the normal ComboBox handling.
    ''' </summary>
    Private Sub ComboBoxItem_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If Not Searchable Then
            Return
        End If

        Dim item As ComboBoxItem = TryCast(sender, ComboBoxItem)
        If item Is Nothing Then
            Return
        End If

        ' A negative index means the container does not belong to this list, so the key is left
        ' alone.
        Dim itemIndex As Integer = Me.ItemContainerGenerator.IndexFromContainer(item)
        If itemIndex < 0 Then
            Return
        End If

        Select Case e.Key
            Case Key.Up
                ' Up from the first item returns to the search box, closing the loop with the Down
                ' key there.
                If itemIndex > 0 Then
                    FocusItemAt(itemIndex - 1)
                Else
                    FocusSearchBox()
                End If

                e.Handled = True
            Case Key.Enter
                ' Selects by index from Items, which reflects the current filter, and closes the
                ' list.
                Me.SelectedItem = Me.Items(itemIndex)
                Me.IsDropDownOpen = False
                e.Handled = True

            Case Key.Down
                ' Past the last item FocusItemAt returns False, but the key is still marked
                ' handled, so focus stays on the last item.
                FocusItemAt(itemIndex + 1)
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Returns False for an out-of-range index or when no container can be produced; True only if
    ''' the item actually took focus.
    ''' </summary>
    Private Function FocusItemAt(index As Integer) As Boolean
        If index < 0 OrElse index >= Me.Items.Count Then
            Return False
        End If

        ' With virtualization an item far down may have no container yet; the panel scrolls it
        ' into view and layout runs at once, so the second ContainerFromIndex call can find it.
        Dim container As ComboBoxItem = TryCast(Me.ItemContainerGenerator.ContainerFromIndex(index), ComboBoxItem)
        If container Is Nothing Then
            Dim panel As VirtualizingPanel = GetItemsPanel()
            If panel Is Nothing Then
                Return False
            End If

            panel.BringIndexIntoViewPublic(index)
            panel.UpdateLayout()
            container = TryCast(Me.ItemContainerGenerator.ContainerFromIndex(index), ComboBoxItem)
            If container Is Nothing Then
                Return False

            End If
        End If

        container.BringIntoView()
        Return container.Focus()
    End Function

    ''' <summary>
    ''' Scans indexes from 0 and returns the visual parent of the first realized container; Nothing
    ''' when none is realized or that parent is not a VirtualizingPanel.
    ''' </summary>
    Private Function GetItemsPanel() As VirtualizingPanel
        For index As Integer = 0 To Me.Items.Count - 1
            Dim container As ComboBoxItem = TryCast(Me.ItemContainerGenerator.ContainerFromIndex(index), ComboBoxItem)
            If container IsNot Nothing Then
                Return TryCast(VisualTreeHelper.GetParent(container), VirtualizingPanel)
            End If
        Next

        Return Nothing
    End Function

    Private Function FocusSearchBox() As Boolean
        Dim searchBox As TextBox = TryCast(GetTemplateChild("SearchBox"), TextBox)
        If searchBox Is Nothing Then
            Return False
        End If

        searchBox.Focus()
        Keyboard.Focus(searchBox)
        Return True
    End Function

    Private Sub CommitSearchMatch(ByVal e As KeyEventArgs)
        ' Marked handled first, so on every path the Enter stops here instead of reaching later
        ' key handlers.
        e.Handled = True
        ' Blank search text or an empty list closes without touching the selection.
        If String.IsNullOrWhiteSpace(SearchText) OrElse Me.Items.Count = 0 Then
            Me.IsDropDownOpen = False
            Return
        End If

        ' An exact match wins, else the first remaining item: with items Red and Dark red, typing
        ' red selects Red, while typing dar matches nothing exactly and, with the filter leaving
        ' only Dark red, selects that.
        Me.SelectedItem = If(FindExactMatch(), Me.Items(0))
        Me.IsDropDownOpen = False
    End Sub

    Private Function FindExactMatch() As Object
        ' Trims the search text but not the item text, comparing ordinal and case-insensitive; the
        ' filter, by contrast, uses the untrimmed text.
        Dim searchTextTrimmed As String = SearchText.Trim()
        For Each item In Me.Items
            If String.Equals(GetItemText(item), searchTextTrimmed, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs)
        ' Rebuilds the filter from the current SearchText, the same step a text change takes.
        FilterItems()
    End Sub

    Protected Overrides Sub OnDisplayMemberPathChanged(oldDisplayMemberPath As String, newDisplayMemberPath As String)
        MyBase.OnDisplayMemberPathChanged(oldDisplayMemberPath, newDisplayMemberPath)
        ' Cached PropertyInfo entries were looked up for the old path, so they must not serve the
        ' new one.
        _displayPropertyCache.Clear()
    End Sub

    Private Function GetItemText(item As Object) As String
        If item Is Nothing Then
            Return String.Empty
        End If

        If String.IsNullOrWhiteSpace(Me.DisplayMemberPath) Then
            ' Without DisplayMemberPath the item's ToString is the text; If turns a Nothing result
            ' into an empty string.
            Return If(item.ToString(), String.Empty)
        End If

        Try
            Dim itemType As Type = item.GetType()
            Dim [property] As PropertyInfo = Nothing

            If Not _displayPropertyCache.TryGetValue(itemType, [property]) Then
                ' Only a plain property name resolves: a dotted path such as Address.City finds no
                ' property, is cached as Nothing and falls back to ToString below.
                [property] = itemType.GetProperty(Me.DisplayMemberPath)
                _displayPropertyCache(itemType) = [property]
            End If

            If [property] IsNot Nothing Then
                ' A property holding Nothing yields an empty string, not the item's ToString.
                Return If([property].GetValue(item)?.ToString(), String.Empty)
            End If
        Catch
        End Try

        ' Reached when the type has no such property or reflection throws, for example from the
        ' property getter.
        Return If(item.ToString(), String.Empty)
    End Function

    Private Sub FilterItems()
        ' Items added directly to Items, without ItemsSource, are never filtered.
        If Me.ItemsSource Is Nothing Then
            Return
        End If

        ' A view that cannot filter, such as a table's, is left as it is.
        Dim view As ICollectionView = CollectionViewSource.GetDefaultView(Me.ItemsSource)
        If view Is Nothing OrElse Not view.CanFilter Then
            Return
        End If

        If String.IsNullOrWhiteSpace(SearchText) Then
            view.Filter = Nothing
            Return
        End If

        ' Captured in a local so the predicate keeps the text it was built with; the match is a
        ' case-insensitive substring, so an matches Banana.
        Dim filterText As String = SearchText
        view.Filter = Function(item) GetItemText(item).IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0
    End Sub

    Protected Overrides Sub OnDropDownOpened(e As EventArgs)
        MyBase.OnDropDownOpened(e)
        ' Recorded before the Searchable check, so the restore on close works for plain lists too.
        _selectionBeforeDropDown = Me.SelectedItem

        If Not Searchable Then
            Return
        End If

        ' Deferred to Input priority so focus is set after the opening has been processed, not
        ' during it.
        Me.Dispatcher.BeginInvoke(DispatcherPriority.Input, New Action(Sub()
                                                                           Dim searchBox As TextBox = TryCast(GetTemplateChild("SearchBox"), TextBox)
                                                                           If searchBox IsNot Nothing Then
                                                                               searchBox.Focus()
                                                                               Keyboard.Focus(searchBox)

                                                                               searchBox.SelectAll()
                                                                           End If
                                                                       End Sub))
    End Sub

    Protected Overrides Sub OnDropDownClosed(e As EventArgs)
        MyBase.OnDropDownClosed(e)
        ' Clearing SearchText removes the filter through FilterItems; the box text is cleared as
        ' well so it agrees with SearchText when reopened.
        SearchText = String.Empty

        Dim searchBox As TextBox = TryCast(GetTemplateChild("SearchBox"), TextBox)
        If searchBox IsNot Nothing Then
            searchBox.Text = ""
        End If

        ' If nothing is selected once the list closes, the item selected at open is restored; a
        ' selection made in between is kept.
        If Me.SelectedItem Is Nothing Then
            Me.SelectedItem = _selectionBeforeDropDown
        End If
    End Sub

    Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
        MyBase.PrepareContainerForItemOverride(element, item)

        Dim container As ComboBoxItem = TryCast(element, ComboBoxItem)
        If container IsNot Nothing Then
            ' Removed before adding because a container can be prepared more than once, and a
            ' second subscription would run each handler twice.
            RemoveHandler container.RequestBringIntoView, AddressOf ComboBoxItem_RequestBringIntoView
            AddHandler container.RequestBringIntoView, AddressOf ComboBoxItem_RequestBringIntoView

            RemoveHandler container.PreviewKeyDown, AddressOf ComboBoxItem_PreviewKeyDown
            AddHandler container.PreviewKeyDown, AddressOf ComboBoxItem_PreviewKeyDown
        End If
    End Sub

    Protected Overrides Sub ClearContainerForItemOverride(element As DependencyObject, item As Object)
        Dim container As ComboBoxItem = TryCast(element, ComboBoxItem)
        If container IsNot Nothing Then
            RemoveHandler container.RequestBringIntoView, AddressOf ComboBoxItem_RequestBringIntoView
            RemoveHandler container.PreviewKeyDown, AddressOf ComboBoxItem_PreviewKeyDown

        End If

        MyBase.ClearContainerForItemOverride(element, item)
    End Sub

    Private Sub ComboBoxItem_RequestBringIntoView(sender As Object, e As RequestBringIntoViewEventArgs)
        Dim item As ComboBoxItem = TryCast(sender, ComboBoxItem)
        ' A request from the item under the pointer is cancelled, so hovering does not scroll the
        ' list; other requests, such as from FocusItemAt, still go through unless that item is
        ' under the pointer.
        If item IsNot Nothing AndAlso item.IsMouseOver Then
            e.Handled = True
        End If
    End Sub

    Protected Overrides Sub OnPreviewMouseWheel(e As MouseWheelEventArgs)
        ' While closed, the wheel is marked handled and the base handling is skipped; only an open
        ' list passes it on.
        If Not Me.IsDropDownOpen Then
            e.Handled = True
            Return
        End If

        MyBase.OnPreviewMouseWheel(e)
    End Sub
End Class
