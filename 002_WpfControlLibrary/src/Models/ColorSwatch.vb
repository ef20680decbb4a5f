' Groups four brushes, for outline, neutral, info and background colours, as plain settable
' properties.
Imports System.Windows.Media

Namespace Models
Public Class ColorSwatch
    Public Property OutlineColor As Brush
    Public Property NeutralColor As Brush
    Public Property InfoColor As Brush
    Public Property BackgroundColor As Brush
End Class
End Namespace
