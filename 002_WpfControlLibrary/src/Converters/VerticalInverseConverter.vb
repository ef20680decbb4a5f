Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' One-way WPF converter that flips the sign of a Double and ignores the parameter and culture
''' arguments.
''' </summary>
Public Class VerticalInverseConverter

    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Negates a Double, so 40.0 becomes -40.0. Any other input yields the Integer 0, not a
        ' Double.
        If TypeOf value Is Double Then
            ' The value is unboxed before negation, so 0.0 becomes -0.0 and NaN stays NaN.
            Return - CType(value, Double)
        Else
            ' Nothing, strings and boxed Integers all give this same 0, so the target cannot tell
            ' a missing value from zero.
            Return 0
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Reverse conversion is not supported, so a binding that writes back through this
        ' converter throws NotSupportedException.
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
