' Adorner painting a translucent green box with a navy 1.5-unit border over the shape it is
' attached to.
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Shapes

Public Class POIDecoration
    Inherits Adorner


    Public Sub New(decoratedShape As Shape)
        MyBase.New(decoratedShape)
    End Sub

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)
        ' The rect starts at 0,0 in the shape's own space, and a shape not yet measured gives it
        ' zero size.
        Dim rectSize As Rect = New Rect(AdornedElement.DesiredSize)
        Dim backgroundBrush As New SolidColorBrush(Colors.Green)
        backgroundBrush.Opacity = 0.2

        Dim borderPen As New Pen(New SolidColorBrush(Colors.Navy), 1.5)
        drawingContext.DrawRectangle(backgroundBrush, borderPen, rectSize)
    End Sub


End Class
