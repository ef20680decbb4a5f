' Extends the WPF DatePicker with a display name and a corner radius derived from the rendered
' height, both dependency properties for styles and bindings.
Imports System.Windows
Imports System.Windows.Controls

Public Class CustomDatePicker
    Inherits DatePicker

    Public Shared ReadOnly DynamicCornerRadiusProperty As DependencyProperty = DependencyProperty.Register("DynamicCornerRadius", GetType(CornerRadius), GetType(CustomDatePicker), New PropertyMetadata(New CornerRadius(0)))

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

    Public Shared ReadOnly DisplayNameProperty As DependencyProperty =
    DependencyProperty.Register("DisplayName", GetType(String),
        GetType(CustomDatePicker), New PropertyMetadata(String.Empty))

    Public Property DisplayName As String
        Get
            Return CType(GetValue(DisplayNameProperty), String)
        End Get
        Set(value As String)
            SetValue(DisplayNameProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnRenderSizeChanged(ByVal sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        ' Half the height, capped at 15 once the height exceeds 30: a picker 24 high gets 12, one
        ' 40 high gets 15 rather than 20, and at exactly 30 both rules give 15.
        Dim height As Double = sizeInfo.NewSize.Height
        DynamicCornerRadius = New CornerRadius(height / 2)
        If height > 30 Then
            DynamicCornerRadius = New CornerRadius(15)
        End If
    End Sub

End Class
