Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

'Does not follow typical WPF MVVM pattern for a custom control.
'Control will update its own value and the Value DP, with no way to set those values externally.
'To keep control in sync with external values the viewmodel must update the DP and Value (updating value automatically updates DP and vice versa)
'This seems counter intuitive, but has been done this way so that the numeric inc/dec buttons can run without running code on the ViewModel
Public Class CustomNumericUpDown
    Inherits Control

    ' Child controls resolved in OnApplyTemplate.
    Private textBoxPart As TextBox
    ' The value before an out-of-range one, which the nested change reports as its old value.
    Private valueBeforeClamp As Double?

    ' Core value
    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register(
            "Value",
            GetType(Double),
            GetType(CustomNumericUpDown),
            New PropertyMetadata(0.0, AddressOf OnValueChanged)
        )

    ''' <summary>
    ''' Bindings and SetValue skip this wrapper. OnValueChanged clamps again so those writes are
    ''' covered too.
    ''' </summary>
    Public Property Value As Double
        Get
            Return CDbl(GetValue(ValueProperty))
        End Get
        Set(ByVal value As Double)
            ' Clamp
            Dim clamped As Double = Math.Max(Minimum, Math.Min(Maximum, value))
            SetValue(ValueProperty, clamped)
        End Set
    End Property


    ' Display name
    Public Shared ReadOnly DisplayNameProperty As DependencyProperty =
        DependencyProperty.Register(
            "DisplayName",
            GetType(String),
            GetType(CustomNumericUpDown),
            New PropertyMetadata(String.Empty)
        )

    Public Property DisplayName As String
        Get
            Return CStr(GetValue(DisplayNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(DisplayNameProperty, value)
        End Set
    End Property


    ' Min/Max
    Public Shared ReadOnly MinimumProperty As DependencyProperty =
        DependencyProperty.Register(
            "Minimum",
            GetType(Double),
            GetType(CustomNumericUpDown),
            New PropertyMetadata(Double.MinValue)
        )

    ''' <summary>
    ''' The defaults make the range effectively unbounded. Changing Minimum or Maximum does not
    ''' re-clamp the current Value. The new range only applies on the next set.
    ''' </summary>
    Public Property Minimum As Double
        Get
            Return CDbl(GetValue(MinimumProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaximumProperty As DependencyProperty =
        DependencyProperty.Register(
            "Maximum",
            GetType(Double),
            GetType(CustomNumericUpDown),
            New PropertyMetadata(Double.MaxValue)
        )

    Public Property Maximum As Double
        Get
            Return CDbl(GetValue(MaximumProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(MaximumProperty, value)
        End Set
    End Property


    ' Step / increment
    Public Shared ReadOnly IncrementProperty As DependencyProperty =
        DependencyProperty.Register(
            "Increment",
            GetType(Double),
            GetType(CustomNumericUpDown),
            New PropertyMetadata(0.1)
        )

    Public Property Increment As Double
        Get
            Return CDbl(GetValue(IncrementProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(IncrementProperty, value)
        End Set
    End Property

    ' Formatting
    Public Shared ReadOnly DecimalPlacesProperty As DependencyProperty =
        DependencyProperty.Register(
            "DecimalPlaces",
            GetType(Integer),
            GetType(CustomNumericUpDown),
            New PropertyMetadata(-1, AddressOf OnDecimalPlacesChanged)
        )

    ''' <summary>
    ''' A negative value, which is the default -1, means the value is shown with plain ToString.
    ''' Zero or more gives a fixed number of places.
    ''' </summary>
    Public Property DecimalPlaces As Integer
        Get
            Return CInt(GetValue(DecimalPlacesProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(DecimalPlacesProperty, value)
        End Set
    End Property

    Private Shared Sub OnDecimalPlacesChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim numericUpDown As CustomNumericUpDown = CType(d, CustomNumericUpDown)
        If numericUpDown?.textBoxPart IsNot Nothing Then
            ' Reformats the text now, so it does not wait for the next value change.
            numericUpDown.textBoxPart.Text = numericUpDown.FormatValue(numericUpDown.Value)
        End If
    End Sub


    ' Routed event to stay compatible with WPF events
    Public Shared ReadOnly ValueChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent(
            "ValueChanged",
            RoutingStrategy.Bubble,
            GetType(RoutedPropertyChangedEventHandler(Of Double)),
            GetType(CustomNumericUpDown)
        )

    ''' <summary>
    ''' RaiseEvent is empty. The event is raised through the routed ValueChangedEvent with
    ''' RaiseEvent on the element.
    ''' </summary>
    Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Double)
        AddHandler(value As RoutedPropertyChangedEventHandler(Of Double))
            Me.AddHandler(ValueChangedEvent, value)
        End AddHandler

        RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Double))
            Me.RemoveHandler(ValueChangedEvent, value)
        End RemoveHandler

        RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        End RaiseEvent
    End Event

    ' Value changed event
    Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim numericUpDown As CustomNumericUpDown = CType(d, CustomNumericUpDown)

        If numericUpDown IsNot Nothing Then
            Dim newValue As Double = CDbl(e.NewValue)
            Dim clampedValue As Double = Math.Max(numericUpDown.Minimum, Math.Min(numericUpDown.Maximum, newValue))

            ' Writing the clamped value back re-enters this handler. That nested call updates the
            ' text and raises ValueChanged, so an out-of-range value never raises the event
            ' itself.
            If clampedValue <> newValue Then
                numericUpDown.valueBeforeClamp = CDbl(e.OldValue)
                numericUpDown.Value = clampedValue
            Else
                If numericUpDown.textBoxPart IsNot Nothing Then
                    numericUpDown.textBoxPart.Text = numericUpDown.FormatValue(newValue)
                End If

                ' The event bubbles, so ancestors can handle it without subscribing to this
                ' control.
                numericUpDown.RaiseEvent(
                    New RoutedPropertyChangedEventArgs(Of Double)(
                        If(numericUpDown.valueBeforeClamp, CDbl(e.OldValue)),
                        newValue,
                        ValueChangedEvent))
                numericUpDown.valueBeforeClamp = Nothing
            End If
        End If

    End Sub

    ' Constructor
    Public Sub New()
        MyBase.New()
        ' Makes the implicit theme style keyed by this type supply the template.
        DefaultStyleKey = GetType(CustomNumericUpDown)
    End Sub

    ' Template logic (ensures text box text and button increment/decrement logic)
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        ' Grab child parts
        textBoxPart = TryCast(GetTemplateChild("PART_TextBox"), TextBox)
        Dim upArrowButton As RepeatButton = TryCast(GetTemplateChild("UpArrowButton"), RepeatButton)
        Dim downArrowButtonPart As RepeatButton = TryCast(GetTemplateChild("DownArrowButton"), RepeatButton)

        ' Wire up input/ action logic
        If upArrowButton IsNot Nothing Then
            AddHandler upArrowButton.Click, AddressOf OnUpRepeatButtonClick
        End If

        If downArrowButtonPart IsNot Nothing Then
            AddHandler downArrowButtonPart.Click, AddressOf OnDownRepeatButtonClick
        End If

        If textBoxPart IsNot Nothing Then
            AddHandler textBoxPart.LostFocus, AddressOf OnTextBoxLostFocus
            AddHandler textBoxPart.KeyDown, AddressOf OnTextBoxKeyDown
            textBoxPart.Text = FormatValue(Value)
        End If
    End Sub

    ' spinner buttons
    Private Sub OnUpRepeatButtonClick(sender As Object, e As RoutedEventArgs)
        ' Snapping happens before clamping. For example, with Maximum 1.05 and Increment 0.1, a
        ' value of 1.0 steps to 1.1, which is then clamped to 1.05.
        Value = SnapToIncrement(Value + Increment)
    End Sub

    Private Sub OnDownRepeatButtonClick(sender As Object, e As RoutedEventArgs)
        Value = SnapToIncrement(Value - Increment)
    End Sub

    ' Snap to the nearest increment multiple anchored at zero (e.g. increment 0.1 with value 15.82 becomes 15.8). 
    ' Exact decimal arithmetic via Decimal avoids float drift (0.1 + 0.2 = 0.30000000000000004).
    ' If the values can't be represented as a Decimal, fall back to Double arithmetic instead.
    ' An increment <= 0 disables snapping and lets the value move freely between presses.
    Private Function SnapToIncrement(rawValue As Double) As Double
        If Increment <= 0 Then Return rawValue
        Try
            Dim incrementDecimal As Decimal = CDec(Increment)
            ' CDec throws OverflowException for values beyond the Decimal range, such as the
            ' default Double.MaxValue bound.
            Return CDbl(Math.Round(CDec(rawValue) / incrementDecimal, MidpointRounding.AwayFromZero) * incrementDecimal)
        Catch ex As OverflowException
            ' Math.Round here rounds halves to even, while the Decimal path rounds them away from
            ' zero.
            Return Math.Round(rawValue / Increment) * Increment
        End Try
    End Function

    ' text box handling
    Private Sub OnTextBoxLostFocus(sender As Object, e As RoutedEventArgs)
        CommitText()
    End Sub

    Private Sub OnTextBoxKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            CommitText()
            ' Selecting all after Enter lets the next typing replace the committed value.
            textBoxPart?.SelectAll()
        End If
    End Sub

    Private Sub CommitText()
        If textBoxPart IsNot Nothing Then
            Dim txt As String = textBoxPart.Text
            Dim parsed As Double
            ' Parsing uses the current culture. Empty or unparseable text leaves Value unchanged.
            If Double.TryParse(txt, parsed) Then
                ' Typed values are clamped but not snapped to Increment.
                Value = Math.Max(Minimum, Math.Min(Maximum, parsed))
            End If
            ' The text is always reformatted. If Value did not change, OnValueChanged does not
            ' fire and would not refresh it.
            textBoxPart.Text = FormatValue(Value)
        End If
    End Sub

    Private Function FormatValue(v As Double) As String
        If DecimalPlaces >= 0 Then
            ' For example, DecimalPlaces 2 shows 3.14159 as "3.14", formatted in the current
            ' culture.
            Return v.ToString("F" & DecimalPlaces)
        Else
            Return v.ToString()
        End If
    End Function

End Class
