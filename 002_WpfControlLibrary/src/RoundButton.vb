' Keeps a CustomButton square, with Size as both width and height and a corner radius of half of
' it; the default 24 gives 24 by 24 with radius 12.
Imports System.Windows

Public Class RoundButton
    Inherits CustomButton

    Public Shared ReadOnly SizeProperty As DependencyProperty = DependencyProperty.Register("Size", GetType(Double), GetType(RoundButton), New PropertyMetadata(24.0R, AddressOf OnSizeChanged))

    Public Sub New()
    End Sub

    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)
        ' The base sets a radius of 15 first; the lines below replace it, so Size alone decides
        ' the shape.
        MyBase.OnRenderSizeChanged(sizeInfo)

        Me.Height = Size
        Me.Width = Size
        DynamicCornerRadius = New CornerRadius(Size / 2)
    End Sub

    ''' <summary>
    ''' A new Size takes effect at once, not only at the next render size change.
    ''' </summary>
    Private Shared Sub OnSizeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim button As RoundButton = CType(d, RoundButton)
        button.Height = button.Size
        button.Width = button.Size
        button.DynamicCornerRadius = New CornerRadius(button.Size / 2)
    End Sub

    Public Property Size As Double
        Get
            Return CDbl(GetValue(SizeProperty))
        End Get
        Set(value As Double)
            SetValue(SizeProperty, value)
        End Set
    End Property
End Class
