' Shows the display form of the item in ItemsSource that corresponds to Value. Refresh runs on
' every change to Value, ValuePath, DisplayPath or ItemsSource, on every collection change and on
' every Loaded event. It scans the items, compares each item's ValuePath value with Value, and
' puts the first match, or that match's DisplayPath value, into PART_Content. The
' collection-changed handler moves with ItemsSource, is dropped on Unloaded and is attached again
' on Loaded.
Imports System.Collections.Specialized
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls

Namespace CustomControls
Partial Public Class LookupDisplay
    Inherits UserControl

    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(LookupDisplay), New PropertyMetadata(Nothing, AddressOf OnItemsSourceChanged))
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Object), GetType(LookupDisplay), New PropertyMetadata(Nothing, AddressOf OnInputChanged))
    Public Shared ReadOnly ValuePathProperty As DependencyProperty = DependencyProperty.Register("ValuePath", GetType(String), GetType(LookupDisplay), New PropertyMetadata(Nothing, AddressOf OnInputChanged))
    Public Shared ReadOnly DisplayPathProperty As DependencyProperty = DependencyProperty.Register("DisplayPath", GetType(String), GetType(LookupDisplay), New PropertyMetadata(Nothing, AddressOf OnInputChanged))

    Public Sub New()
        Me.InitializeComponent()

        Refresh()
    End Sub

    Public Property ItemsSource As IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public Property Value As Object
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(value As Object)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Property ValuePath As String
        Get
            Return GetValue(ValuePathProperty)
        End Get
        Set(value As String)
            SetValue(ValuePathProperty, value)
        End Set
    End Property

    Public Property DisplayPath As String
        Get
            Return GetValue(DisplayPathProperty)
        End Get
        Set(value As String)
            SetValue(DisplayPathProperty, value)
        End Set
    End Property

#Region "Callbacks"
    Private Shared Sub OnInputChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ld As LookupDisplay = CType(d, LookupDisplay)
        ld.Refresh()
    End Sub

    Private Shared Sub OnItemsSourceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ld As LookupDisplay = CType(d, LookupDisplay)

        ' The handler is removed from the old collection before it is added to the new one, so a
        ' replaced collection no longer calls Refresh or keeps this control alive.
        If TypeOf e.OldValue Is INotifyCollectionChanged Then
            Dim oldValue As INotifyCollectionChanged = CType(e.OldValue, INotifyCollectionChanged)
            RemoveHandler oldValue.CollectionChanged, AddressOf ld.OnCollectionChanged
        End If

        If TypeOf e.NewValue Is INotifyCollectionChanged Then
            Dim newValue As INotifyCollectionChanged = CType(e.NewValue, INotifyCollectionChanged)
            AddHandler newValue.CollectionChanged, AddressOf ld.OnCollectionChanged
        End If

        ld.Refresh()
    End Sub

#End Region
    ''' <summary>
    ''' A control taken out of the UI lets go of a longer-lived collection, so the collection no
    ''' longer keeps it alive; put back, it listens again and catches up.
    ''' </summary>
    Private Sub OnUnloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Dim source As INotifyCollectionChanged = TryCast(ItemsSource, INotifyCollectionChanged)
        If source IsNot Nothing Then
            RemoveHandler source.CollectionChanged, AddressOf OnCollectionChanged
        End If
    End Sub

    Private Sub OnLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim source As INotifyCollectionChanged = TryCast(ItemsSource, INotifyCollectionChanged)
        If source IsNot Nothing Then
            ' Removing first keeps a single subscription when OnItemsSourceChanged has already
            ' added one or when Loaded runs more than once. Removing a handler that is not
            ' attached does nothing.
            RemoveHandler source.CollectionChanged, AddressOf OnCollectionChanged
            AddHandler source.CollectionChanged, AddressOf OnCollectionChanged
        End If
        ' This catches up on any collection changes missed while the control was unloaded.
        Refresh()
    End Sub

    Private Sub OnCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        Refresh()
    End Sub

    Private Sub Refresh()
        ' PART_Content exists only after InitializeComponent, so calls made earlier return without
        ' doing anything.
        If PART_Content Is Nothing Then
            Exit Sub
        End If

        If ItemsSource Is Nothing Then
            PART_Content.Content = Nothing

            Exit Sub
        End If

        Dim match As Object = Nothing
        ' Only the first matching item is used. With ValuePath empty, the item itself is compared
        ' with Value. When Value is Nothing, an item whose path cannot be read also matches,
        ' because GetPathValue then returns Nothing.
        For Each item In ItemsSource
            If ValuesMatch(If(String.IsNullOrEmpty(ValuePath), item, GetPathValue(item, ValuePath)), Value) Then
                match = item

                Exit For
            End If
        Next

        If match Is Nothing Then
            PART_Content.Content = Nothing
        ElseIf String.IsNullOrEmpty(DisplayPath) Then
            PART_Content.Content = match
        Else
            PART_Content.Content = GetPathValue(match, DisplayPath)
        End If
    End Sub

    Private Shared Function GetPathValue(obj As Object, path As String) As Object
        If obj Is Nothing OrElse String.IsNullOrEmpty(path) Then
            Return obj
        Else
            Dim result As Object = obj

            ' Each dot-separated segment reads a public property of the previous result, so
            ' "Customer.Name" reads Customer and then its Name. A Nothing along the way, or a name
            ' that does not exist, gives Nothing instead of an error.
            For Each part As String In path.Split("."c)
                If result Is Nothing Then
                    Return Nothing
                Else
                    Dim prop As PropertyInfo = result.GetType().GetProperty(part)

                    If prop Is Nothing Then
                        Return Nothing
                    Else
                        result = prop.GetValue(result)
                    End If
                End If
            Next

            Return result
        End If
    End Function

    ''' <summary>
    ''' Nothing matches only Nothing. When plain Equals fails, b is converted to a's type and
    ''' compared again, so an Integer 5 from the items matches a String "5" given as Value. A failed
    ''' conversion counts as no match.
    ''' </summary>
    Private Shared Function ValuesMatch(a As Object, b As Object) As Boolean
        If a Is Nothing AndAlso b Is Nothing Then
            Return True
        ElseIf a Is Nothing OrElse b Is Nothing Then
            Return False
        ElseIf a.Equals(b) Then
            Return True
        Else
            Try
                Return a.Equals(System.Convert.ChangeType(b, a.GetType()))
            Catch
                Return False
            End Try
        End If
    End Function

End Class
End Namespace
