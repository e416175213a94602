' A sealed UIElement whose constructor does nothing and whose overrides of IsEnabledCore,
' VisualChildrenCount and OnRender each just return or call the base implementation, so it behaves
' like a plain UIElement.
Imports System.Windows

Namespace SB_WPF

	Public NotInheritable Class ucPOI
		Inherits UIElement

		Public Sub New()

		End Sub
        Protected Overrides ReadOnly Property IsEnabledCore() As Boolean
            Get
                Return MyBase.IsEnabledCore
            End Get
        End Property

        Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
            Get
                Return MyBase.VisualChildrenCount
            End Get
         End Property

        Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
            MyBase.OnRender(drawingContext)
        End Sub
    End Class

End Namespace
