' A Freezable that holds any object in its Data dependency property, so markup can reach a value
' through a resource that holds this proxy. CreateInstanceCore is what Freezable calls when it
' needs a new instance, for example to make copies.
Imports System.Windows

Namespace CustomControls
Public Class BindingProxy
    Inherits Freezable

    Protected Overrides Function CreateInstanceCore() As Freezable
        Return New BindingProxy()
    End Function

    Public Shared ReadOnly DataProperty As DependencyProperty = DependencyProperty.Register("Data", GetType(Object), GetType(BindingProxy), New PropertyMetadata(Nothing))

    Public Property Data As Object
        Get
            Return MyBase.GetValue(DataProperty)
        End Get
        Set(value As Object)
            MyBase.SetValue(DataProperty, value)
        End Set
    End Property
End Class
End Namespace
