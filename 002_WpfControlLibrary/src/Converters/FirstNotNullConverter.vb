' Multi-binding converter that returns the first bound value that is not Nothing. It returns
' Nothing when the array is Nothing, empty or holds only Nothing; DependencyProperty.UnsetValue
' counts as a value.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class FirstNotNullConverter
    Implements IMultiValueConverter

    Public Function Convert(values As Object(), targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Return If(values Is Nothing, Nothing, values.FirstOrDefault(Function(v) v IsNot Nothing))
    End Function

    Public Function ConvertBack(value As Object, targetTypes As Type(), parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
