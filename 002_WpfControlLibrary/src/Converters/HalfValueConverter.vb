Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' WPF binding converter that only works one way: source Double values reach the target halved, and
''' the parameter and culture arguments are ignored.
''' </summary>
Public Class HalfValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Halves a Double, so 120.0 becomes 60.0; any other input, including Nothing, passes
        ' through unchanged.
        If TypeOf value Is Double Then
            ' Only a boxed Double passes the TypeOf test, so a boxed Integer or Single is returned
            ' unhalved.
            Return CType(value, Double) / 2
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Any binding that writes a value back to its source through this converter throws
        ' NotImplementedException.
        Throw New NotImplementedException()
    End Function

End Class
End Namespace
