Imports System.Collections.ObjectModel
Imports System.ComponentModel


''' <summary>
''' Check-box tree node whose state, once it has children, is derived from them rather than stored.
''' </summary>
Public Class TreeViewCheckableItem
    Implements INotifyPropertyChanged

    Public Sub New()
        Me.Children = New ObservableCollection(Of TreeViewCheckableItem)
        Me._IsChecked = False
        Me.Parent = Nothing
    End Sub

    Public Property Children As ObservableCollection(Of TreeViewCheckableItem)

    Public Property IsChecked As Boolean?
        Get
            ' A leaf returns its stored value. A node with children returns True if all are
            ' checked, False if none, otherwise Nothing. An indeterminate child counts as neither.
            If Me.Children.Count = 0 Then
                Return _IsChecked
            End If
            Dim allChecked As Boolean = True
            Dim allUnChecked As Boolean = True
            For Each child In Me.Children
                Dim childChecked As Boolean? = child.IsChecked
                If childChecked.GetValueOrDefault(True) Then
                    allUnChecked = False
                End If
                If Not childChecked.GetValueOrDefault(False) Then
                    allChecked = False
                End If
            Next
            If allChecked Then
                Return True
            ElseIf allUnChecked Then
                Return False
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Boolean?)
            ' Nothing cannot be stored, so setting indeterminate is treated as unchecking.
            If value Is Nothing Then
                value = False
            End If
            Me._IsChecked = value
            ' Each child's setter recurses, so the value reaches every descendant.
            For Each child In Me.Children
                child.IsChecked = value
            Next
            ' Parent is never set by this class; the tree builder must assign it for the ancestors to
            ' refresh. Every ancestor's derived state may change, so each one is notified.
            Dim ancestor As TreeViewCheckableItem = Me.Parent
            While ancestor IsNot Nothing
                ancestor.NotifyPropertyChanged()
                ancestor = ancestor.Parent
            End While
            Me.NotifyPropertyChanged()
        End Set
    End Property
    Public _IsChecked As Boolean

    Public Property IsExpanded As Boolean

    Public Property Value As String
    Public Property Tag As Object

    Public Parent As TreeViewCheckableItem

    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub NotifyPropertyChanged()
        ' An empty property name tells WPF that all properties changed, so bindings re-read
        ' IsChecked.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
    End Sub
End Class
