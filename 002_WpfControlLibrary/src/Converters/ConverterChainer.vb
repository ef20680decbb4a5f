' Runs a value through the converters in list order, feeding each result into the next with the
' same target type, parameter and culture. An empty list returns the value unchanged.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class ConverterChainer
    Implements IValueConverter ' System.Windows.Data

    Public Sub New()
        Converters = New List(Of IValueConverter)()
    End Sub


    Public Property Converters() As List(Of IValueConverter)

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        For Each converter In Converters
            ' Every converter receives the binding's final targetType, not the type the next
            ' converter expects.
            value = converter.Convert(value, targetType, parameter, culture)
        Next
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
