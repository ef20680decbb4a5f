' Supplies localized strings to XAML by key and updates them when the language changes. Each
' instance subscribes to LocalizationManager.LanguageChanged when it is constructed. On a language
' change it raises PropertyChanged for Value, and every binding made by ProvideValue then reads
' the string again in the new UI culture.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Data

Namespace Converters
Public Class LocalizeExtension
    Inherits MarkupExtension
    Implements INotifyPropertyChanged

    Public Property Key As String

    Public Sub New(key As String)
        Me.Key = key

        ListenToLanguageChanges(Me)
    End Sub

    Public Sub New()
        ListenToLanguageChanges(Me)
    End Sub

    ''' <summary>
    ''' The static event holds the extension only weakly, so one whose target is gone can be
    ''' collected; its handler then removes itself at the next language change.
    ''' </summary>
    Private Shared Sub ListenToLanguageChanges(extension As LocalizeExtension)
        Dim target As New WeakReference(Of LocalizeExtension)(extension)
        Dim handler As Action = Nothing
        handler = Sub()
                      Dim alive As LocalizeExtension = Nothing
                      If target.TryGetTarget(alive) Then
                          alive.OnPropertyChanged("Value")
                      Else
                          RemoveHandler LocalizationManager.LanguageChanged, handler
                      End If
                  End Sub
        AddHandler LocalizationManager.LanguageChanged, handler
    End Sub

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Dim provideValueTarget As IProvideValueTarget = TryCast(serviceProvider.GetService(GetType(IProvideValueTarget)), IProvideValueTarget)

        If TypeOf provideValueTarget?.TargetObject Is DependencyObject Then
            ' A one-way binding with the extension as its source lets later PropertyChanged
            ' notifications reach a dependency property. Where the target is not a
            ' DependencyObject, only the current string is returned, and it does not follow
            ' language changes.
            Return (New Binding("Value") With {.Source = Me, .Mode = BindingMode.OneWay}).ProvideValue(serviceProvider)
        Else
            Return Value
        End If
    End Function

    Public ReadOnly Property Value As String
        Get
            ' A key that has no resource comes back as the key itself, and the lookup uses the UI
            ' culture that ChangeCulture set on the current thread.
            Return LocalizationManager.GetString(Key)
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace
