' Inverts a Boolean binding value in both directions, with DefaultValue standing in for any value
' that is not a Boolean.
Imports System
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Data


Namespace Converters
<ValueConversion(GetType(Boolean), GetType(Boolean))>
Public Class InvertBooleanConverter
    Implements IValueConverter
#Region "IValueConverter Members"

    ''' <summary>
    ''' A Boolean input comes back negated, so False gives True. Any other input, including Nothing,
    ''' returns DefaultValue as it is, without negating it, so with the default of True a missing
    ''' value also gives True.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim result As Boolean = DefaultValue

        If TypeOf value Is Boolean Then
            result = DirectCast(value, Boolean)
        Else
            Return DefaultValue
        End If

        Return Not result
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim result As Boolean = DefaultValue

        If TypeOf value Is Boolean Then
            result = DirectCast(value, Boolean)
        Else
            ' Unlike Convert, a non-Boolean value here gives the negation of DefaultValue, which
            ' is False with the default.
            Return Not DefaultValue
        End If

        Return Not result
    End Function

#End Region

    Sub New()

        DefaultValue = True
    End Sub

    ''' <summary>Gets or sets the default value to return when binding has no value.</summary>
    Public Property DefaultValue As Boolean
End Class
End Namespace
