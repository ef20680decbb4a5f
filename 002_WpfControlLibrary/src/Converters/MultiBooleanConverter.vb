Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

#Region "Enumeration"

Public Enum MultiBooleanConverterOperation
    ''' <summary>
    ''' Performs a logical AND on all the boolean values.  All values must be true for the result to be true.
    ''' </summary>
    AndOp
    ''' <summary>
    ''' Performs a logical OR on all the boolean values.  Only one value needs to be true for the result to be true.
    ''' </summary>
    OrOp
    ''' <summary>
    ''' Performs an exclusive check on all the boolean values.  Exactly one value must be true for the result to be true.
    ''' </summary>
    XOrOp
End Enum

#End Region

''' <summary>
''' Combines the values of several <see cref="Boolean"/> bindings with a boolean operation.
''' </summary>
<ValueConversion(GetType(IEnumerable(Of Boolean)), GetType(Boolean))>
Public Class MultiBooleanConverter
    Implements IMultiValueConverter

    Public Sub New()
        Operation = MultiBooleanConverterOperation.AndOp
    End Sub

#Region "Properties"

    ''' <summary>Gets or sets the bool operation to apply.</summary>
    Public Property Operation As MultiBooleanConverterOperation

    ''' <summary>Same as Operation.</summary>
    Public Property Op As MultiBooleanConverterOperation
        Get
            Return Operation
        End Get
        Set(value As MultiBooleanConverterOperation)
            Operation = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Non-Boolean values, including Nothing, count as False for every operation.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IMultiValueConverter.Convert

        If Operation = MultiBooleanConverterOperation.OrOp Then
            Return values.Any(Function(v) TypeOf v Is Boolean AndAlso CBool(v))
        End If

        If Operation = MultiBooleanConverterOperation.XOrOp Then
            ' XOrOp is True only when exactly one value is true, not for any odd count: three true
            ' values give False.
            Return values.Count(Function(v) TypeOf v Is Boolean AndAlso CBool(v)) = 1
        End If

        ' AndOp is the default. An empty values array gives True here, while OrOp and XOrOp give
        ' False.
        Return values.All(Function(v) TypeOf v Is Boolean AndAlso CBool(v))
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() _
        Implements IMultiValueConverter.ConvertBack

        Throw New NotImplementedException()
    End Function

#End Region

End Class
End Namespace
