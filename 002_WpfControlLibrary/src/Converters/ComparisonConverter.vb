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

    ''' <summary>
    ''' Same as Comparison.
    ''' </summary>
    Public Property Operation As ComparisonConverterOperation
        Get
            Return Comparison
        End Get
        Set(value As ComparisonConverterOperation)
            Comparison = value
        End Set
    End Property

    ''' <summary>
    ''' Inverts the finished comparison, e.g. GreaterThan with Negate behaves as LessThanOrEqualTo.
    ''' </summary>
    Public Property Negate As Boolean

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' With neither state set, the comparison itself is the result: value and ConverterParameter
        ' are compared with late-bound VB operators, so the runtime operand types decide how.
        ' Nothing on either side returns False before Negate is applied, so Negate never turns a
        ' missing value into True.
        If TrueState Is Nothing AndAlso FalseState Is Nothing Then
            If value Is Nothing OrElse parameter Is Nothing Then Return False
            Return Compare(value, parameter) Xor Negate
        End If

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

        Dim result As Boolean = Compare(val, param) Xor Negate

        ' Returns the stored state object as is, without converting it to targetType.
        If result Then
            Return TrueState
        Else
            Return FalseState
        End If
    End Function

    ''' <summary>
    ''' The value is the left operand. Example: GreaterThan with value 7 and parameter "5" gives True.
    ''' A number outside the listed operations gives False.
    ''' </summary>
    Private Function Compare(left As Object, right As Object) As Boolean
        Select Case Comparison
            Case ComparisonConverterOperation.Equal
                Return left = right
            Case ComparisonConverterOperation.NotEqual
                Return left <> right
            Case ComparisonConverterOperation.GreaterThan
                Return left > right
            Case ComparisonConverterOperation.GreaterThanOrEqualTo
                Return left >= right
            Case ComparisonConverterOperation.LessThan
                Return left < right
            Case ComparisonConverterOperation.LessThanOrEqualTo
                Return left <= right
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Without states the Boolean result is handed back as it is; with states there is no way back.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If TrueState Is Nothing AndAlso FalseState Is Nothing Then Return value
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
    ''' <remarks>The conversion check value equality i.e. value = parameter</remarks>
    Equal
    ''' <remarks>The conversion check value inequality i.e. value &lt;&gt; parameter</remarks>
    NotEqual
    ''' <remarks>The conversion check whether the value is less than the parameter i.e. value &lt;parameter</remarks>
    LessThan
    ''' <remarks>The conversion check whether value is less or equal to than the parameter i.e. value &lt;= parameter</remarks>
    LessThanOrEqualTo
    ''' <remarks>The conversion check whether the value is greater than the parameter i.e. value &gt;parameter</remarks>
    GreaterThan
    ''' <remarks>The conversion check whether the value is greater or equal to the parameter i.e. value &gt;= parameter</remarks>
    GreaterThanOrEqualTo
End Enum
End Namespace
