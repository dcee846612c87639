' Pairs a list of WPF points with the brush used to draw them.
Imports System.Windows
Imports System.Windows.Media

Public Class clsIVcurve
    Public Property pts As New List(Of Point)
    Public Property lineBrush As Brush
End Class
