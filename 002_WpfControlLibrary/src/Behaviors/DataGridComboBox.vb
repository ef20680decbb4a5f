' Attached behaviors for a ComboBox hosted in a DataGrid cell. OpenOnEdit waits for the ComboBox
' to load and opens its drop-down when the cell is in edit mode. CommitOnSelect records the
' selected item as the drop-down opens and compares it when the drop-down closes; if the selection
' differs, it commits the row edit through the owning DataGrid. Both find the cell and grid by
' walking up the visual tree with FindAncestor, and both post their final action to the dispatcher
' instead of running it inside the event.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Behaviors
''' <summary>
''' Add this Attached Behavior to your DataGridComboBoxColumn to open the ComboBox's DropDown on single clicks.
''' <Style TargetType="{x:Type ComboBox}>
'''     <Setter Property="foo:DataGridComboBox.OpenOnEdit" Value="True" />
'''     <Setter Property="foo:DataGridComboBox.CommitOnSelect" Value="True" />
''' </Style 
''' </summary>
Public NotInheritable Class DataGridComboBox
    ''' <summary>
    ''' If set to true ComboBox's DropDown is opened when it gains focus.
    ''' </summary>
    Public Shared ReadOnly OpenOnEditProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("OpenOnEdit",
        GetType(Boolean),
        GetType(DataGridComboBox),
        New PropertyMetadata(False, AddressOf OnOpenOnEditChanged))

    Public Shared Function GetOpenOnEdit(obj As DependencyObject) As Boolean
        Return obj.GetValue(OpenOnEditProperty)
    End Function

    Public Shared Sub SetOpenOnEdit(obj As DependencyObject, value As Boolean)
        obj.SetValue(OpenOnEditProperty, value)
    End Sub

    Private Shared Sub OnOpenOnEditChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim target = TryCast(d, ComboBox)
        If target IsNot Nothing Then
            ' The handler is removed first, so setting the value again cannot stack duplicates,
            ' and False leaves the ComboBox unhooked.
            RemoveHandler target.Loaded, AddressOf OnComboLoaded
            If CBool(e.NewValue) Then
                AddHandler target.Loaded, AddressOf OnComboLoaded
            End If
        End If
    End Sub

    Private Shared Sub OnComboLoaded(sender As Object, e As RoutedEventArgs)
        Dim combobox = TryCast(sender, ComboBox)
        ' Editable ComboBoxes are left alone, as is one whose drop-down is already open.
        If combobox Is Nothing OrElse combobox.IsEditable OrElse combobox.IsDropDownOpen Then
            Return
        End If

        ' Only a ComboBox inside a cell that is currently editing gets opened, so the same style
        ' does nothing to ComboBoxes outside a DataGrid.
        Dim cell = FindAncestor(Of DataGridCell)(combobox)

        If cell IsNot Nothing AndAlso cell.IsEditing Then
            ' Opening is queued on the dispatcher, so it runs after the Loaded event has finished
            ' rather than during it.
            combobox.Dispatcher.BeginInvoke(New Action(Sub() combobox.IsDropDownOpen = True))
        End If
    End Sub

    ''' <summary>
    ''' Indicates whether to commit a DataGridCells value when a ComboBox selection is changed.
    ''' </summary>
    Public Shared ReadOnly CommitOnSelectProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("CommitOnSelect",
        GetType(Boolean),
        GetType(DataGridComboBox),
        New PropertyMetadata(False, AddressOf OnCommitOnSelectChanged))

    Public Shared Function GetCommitOnSelect(obj As DependencyObject) As Boolean
        Return obj.GetValue(CommitOnSelectProperty)
    End Function

    Public Shared Sub SetCommitOnSelect(obj As DependencyObject, value As Boolean)
        obj.SetValue(CommitOnSelectProperty, value)
    End Sub

    Private Shared Sub OnCommitOnSelectChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim target = TryCast(d, ComboBox)
        If target IsNot Nothing Then
            RemoveHandler target.DropDownOpened, AddressOf OnDropDownOpened
            RemoveHandler target.DropDownClosed, AddressOf OnDropDownClosed
            If CBool(e.NewValue) Then
                AddHandler target.DropDownOpened, AddressOf OnDropDownOpened
                AddHandler target.DropDownClosed, AddressOf OnDropDownClosed
            End If
        End If
    End Sub

    ' Track the initial value as the dropdown is opened.
    Private Shared ReadOnly ValueOnOpenProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("ValueOnOpen",
        GetType(Object),
        GetType(DataGridComboBox),
        New PropertyMetadata(Nothing))

    Private Shared Sub OnDropDownOpened(sender As Object, e As EventArgs)
        Dim combobox = TryCast(sender, ComboBox)
        If combobox IsNot Nothing Then
            ' The item is stored per ComboBox in a private attached property, so each ComboBox's
            ' drop-down is tracked separately.
            combobox.SetValue(ValueOnOpenProperty, combobox.SelectedItem)
        End If
    End Sub

    ' Commits the value when the comboBox is closed and selection changed,
    ' to enable auto commit if select index change even if focus is not lost.
    Private Shared Sub OnDropDownClosed(sender As Object, e As EventArgs)
        Dim combobox = TryCast(sender, ComboBox)
        If combobox IsNot Nothing Then
            Dim originalValue = combobox.GetValue(ValueOnOpenProperty)
            ' The value is cleared straight away, so a later close without a matching open
            ' compares against Nothing rather than a stale item.
            combobox.ClearValue(ValueOnOpenProperty)

            ' Object.Equals treats two Nothing values as equal, so opening and closing with no
            ' selection commits nothing, and neither does picking the same item again.
            If Not Object.Equals(originalValue, combobox.SelectedItem) Then
                Dim cell = FindAncestor(Of DataGridCell)(combobox)

                If cell IsNot Nothing AndAlso cell.IsEditing Then
                    Dim dataGrid = FindAncestor(Of DataGrid)(cell)

                    If dataGrid IsNot Nothing Then
                        combobox.Dispatcher.BeginInvoke(New Action(Sub()
                                                                       ' By the time the queued call runs, the cell may
                                                                       ' have left edit mode, so the check is repeated
                                                                       ' before committing.
                                                                       If cell.IsEditing Then
                                                                           ' Row commits the whole row's edit, not just this
                                                                           ' cell; True also ends editing mode.
                                                                           dataGrid.CommitEdit(DataGridEditingUnit.Row, True)
                                                                       End If
                                                                   End Sub))
                    End If
                End If
            End If
        End If
    End Sub

    Private Shared Function FindAncestor(Of T As Class)(Element As DependencyObject) As T
        ' The search starts at the parent, so the element itself is never returned. Nothing comes
        ' back when the root is reached without a match.
        Dim Parent = VisualTreeHelper.GetParent(Element)
        While Parent IsNot Nothing
            Dim p = TryCast(Parent, T)
            If p IsNot Nothing Then Return p
            Parent = VisualTreeHelper.GetParent(Parent)
        End While
        Return Nothing
    End Function
End Class
End Namespace
