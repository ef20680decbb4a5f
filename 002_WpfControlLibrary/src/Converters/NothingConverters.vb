' Four one-way converters that test only whether the bound value is Nothing and return either a
' Boolean or a Visibility. None of them looks at a value that is present, so an empty string or a
' zero still counts as present. Converting back throws NotImplementedException in each one.
Imports System
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Public Class IsNothingConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing gives True, while DBNull or an empty collection is a real object here and gives
        ' False.
        Return value Is Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class HiddenIfNothingConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Hidden keeps the element's layout space while it is invisible, so the content around it
        ' does not shift when the value appears or disappears.
        Return If(value Is Nothing, Visibility.Hidden, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class CollapsedIfNothingConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Collapsed gives up the element's layout space, unlike the Hidden variant above.
        Return If(value Is Nothing, Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class IsNotNothingConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' This is the exact negation of IsNothingConverter: Nothing gives False and anything else
        ' gives True.
        Return Not value Is Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
