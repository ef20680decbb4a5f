' Turns a Boolean into inverted Visibility: False shows the element, and True gives
' FalseVisibility, Collapsed by default. A non-Boolean value also gives FalseVisibility.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
<ValueConversion(GetType(Boolean), GetType(Visibility))>
Public Class InverseBoolToVisConverter
    Implements IValueConverter

    Public Sub New()
        FalseVisibility = Visibility.Collapsed
    End Sub

    Public Property FalseVisibility() As Visibility

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim val As Boolean = False
        If TypeOf value Is Boolean Then
            val = CBool(value)
        Else
            Return FalseVisibility
        End If

        Return If(val, FalseVisibility, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim val As Visibility = Visibility.Visible
        If TypeOf value Is Visibility Then
            val = CType(value, Visibility)
        Else
            Return False
        End If

        ' Only Collapsed converts back to True, whatever FalseVisibility is set to. Visible,
        ' Hidden and any non-Visibility value give False.
        Return val = Visibility.Collapsed
    End Function
End Class
End Namespace
