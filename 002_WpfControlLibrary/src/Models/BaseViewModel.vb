' Base class for view models that raises property changes and passes them on to dependent names
' and actions. It reports changes inside observable collections, and inside their items, as
' changes of the owning property, and it keeps per-property validation messages for
' INotifyDataErrorInfo. Setters go through SetField or SetObservableCollection, and both end in
' OnPropertyChanged, which reads the DependantProperties and DependantActions maps that subclasses
' fill. Collection and item subscriptions are tracked per collection object, so a replaced
' collection can be unhooked.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows


Namespace Models

    Public MustInherit Class BaseViewModel
        Implements INotifyPropertyChanged
        Implements INotifyDataErrorInfo

#Region "Properties"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Raises the change for propertyName, then one change for each name listed under it in
        ''' DependantProperties, then runs its DependantActions. Dependents are raised directly, so
        ''' their own dependents are not notified. With the default Dictionary maps, propertyName
        ''' must not be Nothing.
        ''' </summary>
        Protected Overridable Sub OnPropertyChanged(<CallerMemberName()> Optional ByVal propertyName As String = vbNullString)

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))


            ' Example: if DependantProperties maps "Price" to {"Total", "Tax"}, setting Price
            ' raises Price, then Total, then Tax.
            If Me.DependantProperties.ContainsKey(propertyName) Then
                For Each dependentProperty In Me.DependantProperties(propertyName)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(dependentProperty))
                Next
            End If

            If Me.DependantActions.ContainsKey(propertyName) Then
                For Each dependentAction In Me.DependantActions(propertyName)
                    dependentAction.Invoke()
                Next
            End If

        End Sub

        ''' <summary>
        ''' Notifies only when EqualityComparer(Of T).Default reports a difference; assigning an
        ''' equal value raises nothing.
        ''' </summary>
        Protected Sub SetField(Of T)(ByRef field As T, ByVal value As T, <CallerMemberName> Optional ByVal propertyName As String = vbNullString)

            If EqualityComparer(Of T).Default.Equals(field, value) Then Return

            field = value
            Me.OnPropertyChanged(propertyName)

        End Sub

        ''' <summary>
        ''' Runs the given <see cref="Action"/> on the main UI thread
        ''' </summary>
        ''' <param name="action">The <see cref="Action"/> to run</param>
        Protected Sub SafeAction(ByVal action As Action)

            ' Off the UI thread, the action is queued with BeginInvoke and runs after this method
            ' returns; on the UI thread, it runs at once.
            If Application.Current.Dispatcher.CheckAccess() = False Then
                Application.Current.Dispatcher.BeginInvoke(action)
                Return
            End If

            action.Invoke()

        End Sub

        Protected Sub SetObservableCollection(Of T)(ByRef field As ObservableCollection(Of T),
                                                   ByVal value As ObservableCollection(Of T),
                                                   <CallerMemberName> Optional ByVal propertyName As String = vbNullString)

            ' Unhooks the collection being replaced, but only when a _collectionHandlers entry
            ' shows this class hooked it.
            If field IsNot Nothing Then
                Dim handler As NotifyCollectionChangedEventHandler = Nothing
                If _collectionHandlers.TryGetValue(field, handler) Then
                    RemoveHandler field.CollectionChanged, handler
                    _collectionHandlers.Remove(field)
                    ' The old items lose their subscription with the collection.
                    DetachItemHandlers(field)
                End If
            End If

            If value IsNot Nothing Then

                ' Items added later get the same item subscription as the items already present, and
                ' removed or cleared items lose theirs: the items are subscribed afresh on each change.
                Dim itemHandler As PropertyChangedEventHandler = Sub() OnPropertyChanged(propertyName)
                Dim handler As NotifyCollectionChangedEventHandler = Sub(s, e)
                                                                         OnPropertyChanged(propertyName)
                                                                         ' Item subscriptions are rebuilt from the current
                                                                         ' contents after every collection change, which
                                                                         ' costs one pass over all items per change.
                                                                         DetachItemHandlers(value)
                                                                         AttachItemHandlers(value, itemHandler)
                                                                     End Sub

                AddHandler value.CollectionChanged, handler

                _collectionHandlers(value) = handler

                AttachItemHandlers(value, itemHandler)

            End If

            ' Runs after the rehooking: assigning the same instance again unhooks and rehooks it,
            ' then SetField sees equal values and raises no change.
            Me.SetField(field, value, propertyName)
        End Sub

        ''' <summary>
        ''' Each overload passes this view model and the given property names to a new BaseCommand.
        ''' </summary>
        Public Overloads Function CreateCommand(Of TParameter)(ByVal canExecute As Func(Of TParameter, Boolean), ByVal execute As Action(Of TParameter),
                                                               ByVal ParamArray properties() As String) As BaseCommand(Of BaseViewModel, TParameter)
            Return New BaseCommand(Of BaseViewModel, TParameter)(Me, canExecute, execute, properties)
        End Function
        Public Overloads Function CreateCommand(Of TParameter)(ByVal execute As Action(Of TParameter), ByVal ParamArray properties() As String) As BaseCommand(Of BaseViewModel, TParameter)
            Return New BaseCommand(Of BaseViewModel, TParameter)(Me, execute, properties)
        End Function
        Public Overloads Function CreateCommand(ByVal canExecute As Func(Of Boolean), ByVal execute As Action,
                                                ByVal ParamArray properties() As String) As BaseCommand(Of BaseViewModel)
            Return New BaseCommand(Of BaseViewModel)(Me, canExecute, execute, properties)
        End Function
        Public Overloads Function CreateCommand(ByVal execute As Action, ByVal ParamArray properties() As String) As BaseCommand(Of BaseViewModel)
            Return New BaseCommand(Of BaseViewModel)(Me, execute, properties)
        End Function

        Private ReadOnly _collectionHandlers As New Dictionary(Of Object, NotifyCollectionChangedEventHandler)
        ''' <summary>
        ''' Holds, per collection, the handler and the exact items it was added to, so detaching
        ''' reaches those items even after the collection has changed.
        ''' </summary>
        Private ReadOnly _itemHandlers As New Dictionary(Of Object, (Handler As PropertyChangedEventHandler, Items As List(Of INotifyPropertyChanged)))

        Private Sub AttachItemHandlers(collection As IEnumerable, handler As PropertyChangedEventHandler)
            Dim items As List(Of INotifyPropertyChanged) = collection.OfType(Of INotifyPropertyChanged)().ToList()
            For Each item In items
                AddHandler item.PropertyChanged, handler
            Next
            ' Overwrites any earlier entry for the collection, which is why callers detach first.
            _itemHandlers(collection) = (handler, items)
        End Sub

        Private Sub DetachItemHandlers(collection As IEnumerable)
            Dim subscription As (Handler As PropertyChangedEventHandler, Items As List(Of INotifyPropertyChanged)) = Nothing
            If _itemHandlers.TryGetValue(collection, subscription) Then
                For Each item In subscription.Items
                    RemoveHandler item.PropertyChanged, subscription.Handler
                Next
                _itemHandlers.Remove(collection)
            End If
        End Sub

        ''' <summary>
        ''' Subclasses replace these maps: each key is a source property name, and each value holds
        ''' the extra names to raise or the actions to run when that property changes.
        ''' </summary>
        Protected DependantProperties As IReadOnlyDictionary(Of String, String()) = New Dictionary(Of String, String())
        Protected DependantActions As IReadOnlyDictionary(Of String, Action()) = New Dictionary(Of String, Action())

#End Region

#Region "Validation"

        Private _errors As New Dictionary(Of String, String())

        Event ErrorsChanged As EventHandler(Of DataErrorsChangedEventArgs) Implements INotifyDataErrorInfo.ErrorsChanged

        ''' <summary>
        ''' A call with no messages clears the property's errors; otherwise the array replaces any
        ''' earlier one. Example: SetValidation("Age", "Required") makes GetErrors("Age") return
        ''' {"Required"} and makes HasErrors True.
        ''' </summary>
        Protected Sub SetValidation(ByVal propertyName As String, ByVal ParamArray errors As String())
            If errors.Count = 0 Then
                RemoveValidationErrors(propertyName)
            Else
                _errors(propertyName) = errors
                RaiseEvent ErrorsChanged(Me, New DataErrorsChangedEventArgs(propertyName))
            End If
        End Sub

        ''' <summary>
        ''' Nothing returns without raising; any other name raises ErrorsChanged, even when no
        ''' errors were stored for it.
        ''' </summary>
        Protected Sub RemoveValidationErrors(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
            If propertyName Is Nothing Then
                Return
            End If

            _errors.Remove(propertyName)
            RaiseEvent ErrorsChanged(Me, New DataErrorsChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' An unknown property, or Nothing for the object's own errors, returns an empty array,
        ''' never Nothing.
        ''' </summary>
        Public Function GetErrors(ByVal propertyName As String) As IEnumerable Implements INotifyDataErrorInfo.GetErrors
            If propertyName IsNot Nothing AndAlso _errors.ContainsKey(propertyName) Then
                Return _errors(propertyName)
            Else
                Return Array.Empty(Of String)
            End If
        End Function

        ReadOnly Property HasErrors As Boolean Implements INotifyDataErrorInfo.HasErrors
            Get
                ' Entries stored through SetValidation always hold at least one message, because a
                ' call with none removes the entry instead.
                Return _errors.Any(Function(kvp) kvp.Value?.Count > 0)

            End Get
        End Property

#End Region

    End Class

End Namespace
