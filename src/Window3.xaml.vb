Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class Window3
	Inherits Window
	Public Sub New()
		' Loads the window's XAML markup, so named elements exist only after this call.
		Me.InitializeComponent()
	End Sub
	
End Class
