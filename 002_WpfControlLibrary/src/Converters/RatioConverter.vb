' Converters that turn a bound value into a Point or a scaled length. The three point converters
' split a string on a comma and use the first field, the second field or both as X and Y, filling
' the rest with 0. Any failure gives the origin. RatioConverter multiplies a Double by a factor
' that the converter parameter supplies as a string.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Public Class HWPoint1Converter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Any exception ends in Point(0, 0): a non-string value, Nothing, a string without a comma
        ' or a field that cannot be parsed. For example, "40,25" gives (0, 25).
        Try
            Dim hwS As String = CType(value, String)
            Dim point As New Point(0, Double.Parse(hwS.Split(","c)(1)))
            Return point
        Catch
            Return New Point(0, 0)
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class HWPoint2Converter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Dim hwS As String = CType(value, String)
            ' "40,25" gives (40, 25). Fields are parsed with the current culture, but a comma can
            ' never act as a decimal mark inside a field, because it is taken as the separator.
            Dim point As New Point(Double.Parse(hwS.Split(","c)(0)), Double.Parse(hwS.Split(","c)(1)))
            Return point
        Catch
            Return New Point(0, 0)
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class HWPoint3Converter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Dim hwS As String = CType(value, String)
            ' "40,25" gives (40, 0). A string with no comma also works here, because only the
            ' first field is read.
            Dim point As New Point(Double.Parse(hwS.Split(","c)(0)), 0)
            Return point
        Catch
            Return New Point(0, 0)
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class RatioConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim referenceLength As Double
        Dim ratio As Double

        ' The ratio is parsed with the invariant culture, so the parameter is written as "0.5"
        ' whatever the UI culture is. The value must be a boxed Double, so an Integer source
        ' passes through unchanged.
        If TypeOf value Is Double AndAlso Double.TryParse(TryCast(parameter, String), NumberStyles.Any, CultureInfo.InvariantCulture, ratio) Then
            referenceLength = CType(value, Double)

            If Double.IsNaN(referenceLength) OrElse Double.IsInfinity(referenceLength) Then
                Return value
            Else
                ' For example, a value of 200.0 with the parameter "0.5" gives 100.0, while NaN or
                ' infinity is returned unscaled.
                Return referenceLength * ratio
            End If
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
