' Extends the WPF Button with a corner radius and a hover background brush, both dependency
' properties that styles and bindings can use. The radius is reset to a fixed 15 on every render
' size change, and RoundButton's override of that method replaces it afterwards.
Imports System.Windows
Imports System.Windows.Media

Public Class CustomButton
    Inherits Controls.Button

    Public Shared ReadOnly DynamicCornerRadiusProperty As DependencyProperty = DependencyProperty.Register("DynamicCornerRadius", GetType(CornerRadius), GetType(CustomButton), New PropertyMetadata(New CornerRadius(0)))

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
        ' Every resize puts the radius back to 15, overwriting a value set earlier from code, a
        ' style or a binding.
        DynamicCornerRadius = New CornerRadius(15)
    End Sub

    Public Shared ReadOnly HoverBackgroundProperty As DependencyProperty = DependencyProperty.Register("HoverBackground", GetType(Brush), GetType(CustomButton), New PropertyMetadata(Brushes.Transparent))

    Public Property HoverBackground As Brush
        Get
            Return CType(GetValue(HoverBackgroundProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(HoverBackgroundProperty, value)
        End Set
    End Property


End Class
