' Maps a Boolean binding to a TaskbarItemProgressState: Indeterminate for True and None for False
' by default. A Boolean ConverterParameter of True inverts the mapping, and any non-Boolean value
' yields FalseState.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Shell

Namespace Converters
<ValueConversion(GetType(Boolean), GetType(TaskbarItemProgressState), ParameterType:=GetType(Boolean))>
Public Class BoolToStateConverter
    Implements IValueConverter

    Public Sub New()
        TrueState = TaskbarItemProgressState.Indeterminate
        FalseState = TaskbarItemProgressState.None
    End Sub

    Public Property TrueState() As TaskbarItemProgressState

    Public Property FalseState() As TaskbarItemProgressState

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim val As Boolean = False
        If TypeOf value Is Boolean Then
            val = CBool(value)
        Else
            Return FalseState
        End If

        Dim param As Boolean = False
        ' A parameter given as a string such as "True" is not a Boolean and counts as False.
        If TypeOf parameter Is Boolean Then
            param = CBool(parameter)
        End If

        ' The test is value Xor parameter. Value True with parameter True gives FalseState; value
        ' False with parameter True gives TrueState.
        Return If((val AndAlso Not param) OrElse (Not val AndAlso param), TrueState, FalseState)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
