Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

'Dialog window for image display with top toolbar region and collapsible side pane
<TemplatePart(Name:="PART_CloseButton", Type:=GetType(Button))>
Public Class SideImageDialog
    Inherits Window

    ' Parameter to bind an image to the side pane preview
    Public Shared ReadOnly ImageProperty As DependencyProperty =
        DependencyProperty.Register(
            "Image",
            GetType(ImageSource),
            GetType(SideImageDialog),
            New PropertyMetadata(Nothing)
        )

    Public Property Image As ImageSource
        Get
            Return CType(GetValue(ImageProperty), ImageSource)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(ImageProperty, value)
        End Set
    End Property

    ' Constructor
    Public Sub New()
        MyBase.New()
        ' AllowsTransparency only works with WindowStyle None and must be set before the window is
        ' shown, which is why both are set here.
        WindowStyle = WindowStyle.None
        AllowsTransparency = True
        Background = Brushes.Transparent
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ' Resolved as a dynamic resource. A missing "SideImageDialogStyle" key leaves the default
        ' style and raises no error.
        SetResourceReference(FrameworkElement.StyleProperty, "SideImageDialogStyle")
    End Sub

    ' Template logic to wire up close button action
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        Dim closeButton = TryCast(GetTemplateChild("PART_CloseButton"), Button)
        If closeButton IsNot Nothing Then AddHandler closeButton.Click, Sub() Me.Close()
    End Sub

    ' Allow dragging the window by its toolbar area
    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        ' DragMove throws unless the left button is pressed. Controls that handle the press
        ' themselves, such as buttons, never reach here.
        If e.ButtonState = MouseButtonState.Pressed Then DragMove()
    End Sub
End Class
