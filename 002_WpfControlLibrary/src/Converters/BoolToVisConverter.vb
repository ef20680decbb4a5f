' Turns a Boolean into Visibility: Visible for True, and FalseVisibility (Collapsed by default)
' for False. A Boolean True ConverterParameter swaps the two, and ConvertBack reverses the mapping
' with the same parameter.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
<ValueConversion(GetType(Boolean), GetType(Visibility), ParameterType:=GetType(Boolean))>
Public Class BoolToVisConverter
    Implements IValueConverter

    Public Sub New()
        FalseVisibility = Visibility.Collapsed
    End Sub

    Public Property FalseVisibility() As Visibility

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim val As Boolean = False
        If TypeOf value Is Boolean Then
            val = CBool(value)
        Else
            ' A missing or non-Boolean value shows the element rather than hiding it.
            Return Visibility.Visible
        End If

        Dim param As Boolean = False
        If TypeOf parameter Is Boolean Then
            param = CBool(parameter)
        End If

        Return If((val AndAlso Not param) OrElse (Not val AndAlso param), Visibility.Visible, FalseVisibility)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim val As Visibility = Visibility.Visible
        If TypeOf value Is Visibility Then
            val = CType(value, Visibility)
        Else
            Return True
        End If

        Dim param As Boolean = False
        If TypeOf parameter Is Boolean Then
            param = CBool(parameter)
        End If

        ' With parameter False, Visible gives True; with parameter True, FalseVisibility gives
        ' True. Any other Visibility gives False, and a non-Visibility value gives True.
        Return If((val = Visibility.Visible AndAlso Not param) OrElse (val = FalseVisibility AndAlso param), True, False)
    End Function
End Class
End Namespace
