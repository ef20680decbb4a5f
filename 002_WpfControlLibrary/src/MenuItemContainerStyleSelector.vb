Imports System.Windows
Imports System.Windows.Controls

' ItemContainerStyle selector that omits styles for separators and uses the
' MenuItemStyle for all other items
Public Class MenuItemContainerStyleSelector
    Inherits StyleSelector

    Public Property MenuItemStyle As Style

    Public Overrides Function SelectStyle(ByVal item As Object, ByVal container As DependencyObject) As Style
        ' Returning Nothing leaves a separator with its default style, so MenuItemStyle is never
        ' applied to a Separator container.
        If TypeOf container Is Separator Then
            Return Nothing
        End If

        ' Every other container gets MenuItemStyle, even when that style is Nothing.
        Return MenuItemStyle
    End Function
End Class
