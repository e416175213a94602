' Stand-in for Infragistics' WPF editors (not served by any registry here): only the members that
' VisualFarm calls, handed to WPF's own DatePicker and TextBox.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://infragistics.com/Editors", "Infragistics.Windows.Editors")>

Namespace Infragistics.Windows.Editors

    ''' <summary>
    ''' A DatePicker whose date is also its Value; ValueChanged is raised whenever Value changes.
    ''' </summary>
    Public Class XamDateTimeEditor
        Inherits DatePicker

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Object), GetType(XamDateTimeEditor), New PropertyMetadata(Nothing, AddressOf OnValuePropertyChanged))

        Public Event ValueChanged As RoutedPropertyChangedEventHandler(Of Object)

        Public Property Value() As Object
            Get
                Return GetValue(ValueProperty)
            End Get
            Set(ByVal value As Object)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Private Shared Sub OnValuePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            CType(d, XamDateTimeEditor).OnValueChanged(e)
        End Sub

        Private Sub OnValueChanged(ByVal e As DependencyPropertyChangedEventArgs)
            If IsNothing(e.NewValue) Then
                SelectedDate = Nothing
            Else
                SelectedDate = CDate(e.NewValue)
            End If
            RaiseEvent ValueChanged(Me, New RoutedPropertyChangedEventArgs(Of Object)(e.OldValue, e.NewValue))
        End Sub

        Protected Overrides Sub OnSelectedDateChanged(ByVal e As SelectionChangedEventArgs)
            MyBase.OnSelectedDateChanged(e)
            If Not Equals(Value, If(SelectedDate.HasValue, CObj(SelectedDate.Value), Nothing)) Then
                Value = If(SelectedDate.HasValue, CObj(SelectedDate.Value), Nothing)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A TextBox whose Value is the number typed in it, Nothing while it holds no number.
    ''' </summary>
    Public Class XamNumericEditor
        Inherits TextBox

        Public Property Value() As Object
            Get
                Dim number As Double
                If Double.TryParse(Text, number) Then Return number
                Return Nothing
            End Get
            Set(ByVal value As Object)
                If IsNothing(value) Then
                    Text = ""
                Else
                    Text = value.ToString
                End If
            End Set
        End Property
    End Class

End Namespace
