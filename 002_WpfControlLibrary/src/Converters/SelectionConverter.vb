Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Public Class SelectionConverter
    Implements IMultiValueConverter

    Public Function Convert(values As Object(), targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Expects at least three values in this order: selection flag, value when not selected,
        ' value when selected.
        Dim isSelected As Object = values(0)
        Dim notSelectedValue As Object = values(1)
        Dim selectedValue As Object = values(2)

        ' A selected flag combined with a Nothing selected value falls back to the not-selected
        ' value, and so does a flag that is not a Boolean, such as an unresolved binding's.
        If TypeOf isSelected Is Boolean AndAlso isSelected AndAlso selectedValue IsNot Nothing Then
            Return selectedValue
        Else
            Return notSelectedValue
        End If
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
