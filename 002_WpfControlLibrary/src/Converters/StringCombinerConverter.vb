' Joins a sequence of strings into one delimited string and splits it back. The converter
' parameter is the delimiter, and ", " is used when the parameter is missing or is not a string.
Imports System.Windows.Data

Namespace Converters
<ValueConversion(GetType(IEnumerable(Of String)), GetType(String), ParameterType:=GetType(String))>
Public Class StringCombinerConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object,
       culture As Globalization.CultureInfo) As Object _
       Implements IValueConverter.Convert

        Dim collection As IEnumerable(Of String) = TryCast(value, IEnumerable(Of String))

        ' Nothing, a sequence of another element type or an empty sequence all give Nothing rather
        ' than an empty string. Count enumerates the sequence once before Join enumerates it
        ' again.
        If collection Is Nothing OrElse collection.Count = 0 Then Return Nothing

        Dim delim As String = ", "

        If parameter IsNot Nothing Then
            Dim tmpDelim As String = TryCast(parameter, String)

            If tmpDelim IsNot Nothing Then
                delim = tmpDelim
            End If
        End If

        Return String.Join(delim, collection)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
       culture As Globalization.CultureInfo) As Object _
       Implements IValueConverter.ConvertBack

        ' The Nothing that Convert returns for an empty sequence comes back here as an empty
        ' array.
        If value Is Nothing Then Return Array.Empty(Of String)()

        Dim toSplit As String = TryCast(value, String)

        If toSplit Is Nothing Then Return Array.Empty(Of String)()

        ' As in Convert, a non-string parameter is ignored and ", " is kept.
        Dim delim As String = ", "
        If parameter IsNot Nothing Then
            delim = If(TryCast(parameter, String), delim)
        End If

        Return toSplit.Split(delim)
    End Function
End Class
End Namespace
