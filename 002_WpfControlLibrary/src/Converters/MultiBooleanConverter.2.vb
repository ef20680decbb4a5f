Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

<ValueConversion(GetType(IEnumerable(Of Boolean)), GetType(Boolean))>
Public Class MultiBooleanConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type,
                            ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert

        ' Non-Boolean entries, such as DependencyProperty.UnsetValue while bindings resolve, are
        ' dropped rather than counted as False.
        Dim result = values.OfType(Of Boolean)()

        ' An Op outside the enum falls through and the function returns Nothing.
        Select Case Op

            ' All is True on an empty sequence, so AndOp with no Boolean inputs gives True, while
            ' OrOp and XOrOp give False.
            Case MultiBooleanConverterOperation.AndOp
                Return result.All(Function(x) (True.Equals(x) = True))

            Case MultiBooleanConverterOperation.OrOp
                Return result.Any(Function(x) (True.Equals(x) = True))

            Case MultiBooleanConverterOperation.XOrOp
                ' Exactly one True, not parity: three True inputs give False.
                Return result.Count(Function(x) (True.Equals(x) = True)) = 1

        End Select


    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type,
                                ByVal parameter As Object,
                                ByVal culture As System.Globalization.CultureInfo) As Object() _
                                Implements IMultiValueConverter.ConvertBack
        ' One-way only; a TwoWay binding will throw on write-back.
        Throw New NotSupportedException
    End Function

    ''' <summary>
    ''' Defaults to AndOp.
    ''' </summary>
    Public Property Op As MultiBooleanConverterOperation


End Class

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

End Namespace
