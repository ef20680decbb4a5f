' A named tree node with a bold flag and child nodes. Only IsSelected raises PropertyChanged, and
' only when its value actually changes; changes to Name, IsBold or Children raise no notification.
Imports System.Collections.ObjectModel
Imports System.ComponentModel


Public Class TreeItem
    Implements INotifyPropertyChanged

    Public Property Name As String
    Public Property IsBold As Boolean

    Public Property Children As ObservableCollection(Of TreeItem)

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(ByVal value As Boolean)
            If _isSelected <> value Then
                _isSelected = value
                ' The name is written as a literal and must stay equal to the property's name.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSelected"))
            End If
        End Set
    End Property

    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _isSelected As Boolean

End Class
