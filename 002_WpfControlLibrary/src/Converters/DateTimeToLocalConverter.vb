' Shows a stored UTC date as local-time text, formatted by an optional ConverterParameter, and
' parses edited text back to UTC.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
<ValueConversion(GetType(DateTime), GetType(String), ParameterType:=GetType(String))>
Public Class DateTimeToLocalConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Nothing

        Dim dateValue As Date = CDate(value)

        ' Local and Unspecified values are relabelled as UTC without shifting the clock time, so
        ' every value is read as UTC.
        If dateValue.Kind <> DateTimeKind.Utc Then
            dateValue = DateTime.SpecifyKind(dateValue, DateTimeKind.Utc)
        End If

        Dim date2 As Date = dateValue.ToLocalTime()
        If parameter IsNot Nothing Then
            Return date2.ToString(CStr(parameter))
        End If
        Return date2.ToString()
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value Is Nothing Then Return Nothing
        Dim stringValue As String = CStr(value)
        If parameter IsNot Nothing Then
            Dim format = CStr(parameter)
            ' ParseExact without an offset yields an Unspecified Date, which ToUniversalTime
            ' treats as local and shifts to UTC, reversing Convert.
            Return Date.ParseExact(stringValue, format, CultureInfo.CurrentUICulture).ToUniversalTime()
        End If

        Return Date.Parse(stringValue, CultureInfo.CurrentUICulture).ToUniversalTime()
    End Function
End Class
End Namespace
