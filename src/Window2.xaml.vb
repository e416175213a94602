' Code-behind for Window2, whose constructor only loads its XAML-defined content.
Imports System.Windows

Partial Public Class Window2
    Inherits Window

    Public Sub New()
        Me.InitializeComponent()
    End Sub
End Class
