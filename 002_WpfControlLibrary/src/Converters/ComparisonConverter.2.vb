Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

''' <summary>
''' Compares the bound value with ConverterParameter using late-bound VB operators, so the runtime
''' operand types decide how the comparison is made.
''' </summary>
<ValueConversion(GetType(Object), GetType(Boolean))>
Public Class ComparisonConverter
    Implements IValueConverter

    Public Overloads Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim compValue = parameter

        ' Nothing on either side returns False before Negate is applied, so Negate never turns a
        ' missing value into True.
        If value Is Nothing OrElse compValue Is Nothing Then Return False

        Dim result As Boolean

        Select Case Operation

            Case ComparisonConverterOperation.Equal
                result = (value = compValue)

            Case ComparisonConverterOperation.NotEqual
                result = (value <> compValue)

            Case ComparisonConverterOperation.GreaterThan
                result = value > compValue

            Case ComparisonConverterOperation.LessThan
                result = value < compValue

            Case ComparisonConverterOperation.GreaterThanOrEqualTo
                result = value >= compValue

            Case ComparisonConverterOperation.LessThanOrEqualTo
                result = value <= compValue

        End Select

        ' Negate inverts the finished comparison, e.g. GreaterThan with Negate behaves as
        ' LessThanOrEqualTo.
        If Negate Then
            Return Not result
        End If

        Return result

    End Function

    Public Overloads Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function

    ''' <summary>
    ''' Defaults to Equal, the first enum member.
    ''' </summary>
    Public Property Operation As ComparisonConverterOperation

    Public Property Negate As Boolean

End Class

''' <summary>
''' This enum enumerates the possible comparison operations in a <see cref="ComparisonConverter"/>
''' </summary>
Public Enum ComparisonConverterOperation
    ''' <remarks>The conversion check value equality i.e. value = parameter</remarks>
    Equal
    ''' <remarks>The conversion check value inequality i.e. value &lt;&gt; parameter</remarks>
    NotEqual
    ''' <remarks>The conversion check whether the value is greater than the parameter i.e. value &gt;parameter</remarks>
    GreaterThan
    ''' <remarks>The conversion check whether the value is less than the parameter i.e. value &lt;parameter</remarks>
    LessThan
    ''' <remarks>The conversion check whether the value is greater or equal to the parameter i.e. value &gt;= parameter</remarks>
    GreaterThanOrEqualTo
    ''' <remarks>The conversion check whether value is less or equal to than the parameter i.e. value &lt;= parameter</remarks>
    LessThanOrEqualTo
End Enum

End Namespace
