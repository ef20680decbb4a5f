Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Derives from DependencyObject so TrueState, FalseState and Comparison can take bindings and
''' resource references.
''' </summary>
<ValueConversion(GetType(Integer), GetType(Object), ParameterType:=GetType(Object))>
Public Class ComparisonConverter
    Inherits DependencyObject
    Implements IValueConverter

    ''' <summary>
    ''' There is no default. Convert throws while either state is Nothing.
    ''' </summary>
    Public Shared ReadOnly TrueStateProperty As DependencyProperty =
        DependencyProperty.Register(
            "TrueState",
            GetType(Object),
            GetType(ComparisonConverter))

    Public Shared ReadOnly FalseStateProperty As DependencyProperty =
        DependencyProperty.Register(
            "FalseState",
            GetType(Object),
            GetType(ComparisonConverter))

    ''' <summary>
    ''' Defaults to Equal.
    ''' </summary>
    Public Shared ReadOnly ComparisonProperty As DependencyProperty =
        DependencyProperty.Register(
            "Comparison",
            GetType(ComparisonConverterOperation),
            GetType(ComparisonConverter),
            New PropertyMetadata(ComparisonConverterOperation.Equal))

    Public Property Comparison() As ComparisonConverterOperation
        Get
            Return CType(GetValue(ComparisonProperty), ComparisonConverterOperation)
        End Get
        Set(value As ComparisonConverterOperation)
            SetValue(ComparisonProperty, value)
        End Set
    End Property

    Public Property TrueState() As Object
        Get
            Return GetValue(TrueStateProperty)
        End Get
        Set(value As Object)
            SetValue(TrueStateProperty, value)
        End Set
    End Property

    Public Property FalseState() As Object
        Get
            Return GetValue(FalseStateProperty)
        End Get
        Set(value As Object)
            SetValue(FalseStateProperty, value)
        End Set
    End Property

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim val = 0
        Dim param = 0
        ' Accepts an Integer or a numeric string. Integer.Parse uses the current culture rather
        ' than the culture argument, and throws on "3.5" or on text. Nothing throws the generic
        ' exception.
        If TypeOf value Is Integer Then
            val = CInt(value)
        ElseIf TypeOf value Is String Then
            val = Integer.Parse(CStr(value))
        Else
            Throw New Exception("Invalid type on left value")
        End If

        ' From XAML the parameter usually arrives as a string, e.g. ConverterParameter=5 gives
        ' "5", which parses to 5.
        If TypeOf parameter Is Integer Then
            param = CInt(parameter)
        ElseIf TypeOf parameter Is String Then
            param = Integer.Parse(CStr(parameter))
        Else
            Throw New Exception("Invalid type on right value")
        End If

        ' Checked after parsing, so a bad value or parameter reports its type error first.
        If TrueState Is Nothing Then Throw New Exception("No TrueState defined")
        If FalseState Is Nothing Then Throw New Exception("No FalseState defined")

        Dim result As Boolean
        ' The value is the left operand. Example: GreaterThan with value 7 and parameter "5"
        ' returns TrueState. A number outside the listed operations leaves result False.
        Select Case Comparison
            Case ComparisonConverterOperation.Equal
                result = val = param
            Case ComparisonConverterOperation.NotEqual
                result = val <> param
            Case ComparisonConverterOperation.GreaterThan
                result = val > param
            Case ComparisonConverterOperation.GreaterThanOrEqualTo
                result = val >= param
            Case ComparisonConverterOperation.LessThan
                result = val < param
            Case ComparisonConverterOperation.LessThanOrEqualTo
                result = val <= param
        End Select

        ' Returns the stored state object as is, without converting it to targetType.
        If result Then
            Return TrueState
        Else
            Return FalseState
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Types of comparison 
''' </summary>
<TypeConverter(GetType(EnumConverter))>
Public Enum ComparisonConverterOperation
    ''' <summary>
    ''' The names can be written directly in XAML, e.g. Comparison="GreaterThan".
    ''' </summary>
    Equal
    NotEqual
    LessThan
    LessThanOrEqualTo
    GreaterThan
    GreaterThanOrEqualTo
End Enum
End Namespace
