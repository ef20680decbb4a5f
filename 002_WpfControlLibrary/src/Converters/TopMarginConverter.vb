' Turns a Double into a Thickness that has only a top margin, set to half the value, so 30.0 gives
' a top of 15. Any other value, including an Integer, gives a zero Thickness.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Public Class TopMarginConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Double Then
            Dim doubleValue As Double = CType(value, Double)
            Return New Thickness(0, doubleValue / 2, 0, 0)
        Else
            Return New Thickness(0)
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
End Namespace
