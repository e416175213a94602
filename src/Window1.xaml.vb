' Code-behind for Window1: the constructor loads the window's XAML-defined content, and the btn1
' click handler has an empty body.
Imports System
Imports System.Windows
Imports System.Windows.Media.Animation
''' <summary>
''' Interaction logic for Window1.xaml
''' </summary>
Partial Public Class Window1
    Inherits Window
    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Private Sub btn1_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn1.Click

    End Sub
End Class
