' Draws a text label over a shape as a WPF adorner. The text, its top-left position and the bold
' and italic flags are attached properties stored on the shape itself and set through the shared
' Get/Set pairs. On each render the adorner reads those four values from its adorned element,
' builds 14-unit black Verdana text, applies bold or italic to the whole string and draws it at
' the anchor point. The label appears only once the adorner is placed in an AdornerLayer over the
' shape.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace WPFShapeTextDecoration

''' <summary>
''' Defines a text value for a shape.
''' </summary>
Public Class TextShapeDecoration
	Inherits Adorner

	''' <summary>
	''' Each property's metadata sets AffectsArrange and AffectsRender, so a change on the element
	''' holding the value queues new arrange and render passes for that element. The text defaults
	''' to an empty string.
	''' </summary>
	Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.RegisterAttached("Text", GetType(String), GetType(TextShapeDecoration), New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.AffectsArrange Or FrameworkPropertyMetadataOptions.AffectsRender))
	''' <summary>
	''' Defaults to Point(0, 0), which draws the text at the shape's top-left corner.
	''' </summary>
	Public Shared ReadOnly AnchorProperty As DependencyProperty = DependencyProperty.RegisterAttached("AnchorProperty", GetType(Point), GetType(TextShapeDecoration), New FrameworkPropertyMetadata(New Point(), FrameworkPropertyMetadataOptions.AffectsArrange Or FrameworkPropertyMetadataOptions.AffectsRender))
    Public Shared ReadOnly TextBold As DependencyProperty = DependencyProperty.RegisterAttached("TextBold", GetType(Boolean), GetType(TextShapeDecoration), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsArrange Or FrameworkPropertyMetadataOptions.AffectsRender))
    Public Shared ReadOnly TextItialic As DependencyProperty = DependencyProperty.RegisterAttached("TextItialic", GetType(Boolean), GetType(TextShapeDecoration), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsArrange Or FrameworkPropertyMetadataOptions.AffectsRender))

	Public Sub New(ByVal decoratedShape As Shape)
		MyBase.New(decoratedShape)

    End Sub



    ''' <summary>
    ''' Reads from whatever element it is given, so OnRender passes the adorned shape rather than
    ''' the adorner itself.
    ''' </summary>
    Public Shared Function GetText(ByVal obj As DependencyObject) As String
        Return CStr(obj.GetValue(TextProperty))
    End Function

    Public Shared Sub SetText(ByVal obj As DependencyObject, ByVal value As String)
        obj.SetValue(TextProperty, value)
    End Sub

    Public Shared Function GetAnchor(ByVal obj As DependencyObject) As Point
        Return CType(obj.GetValue(AnchorProperty), Point)
    End Function


    Public Shared Sub SetAnchor(ByVal obj As DependencyObject, ByVal value As Point)
        obj.SetValue(AnchorProperty, value)
    End Sub

    Public Shared Function GetTextBold(ByVal obj As DependencyObject) As Boolean
        Return CBool(obj.GetValue(TextBold))
    End Function


    Public Shared Sub SetTextBold(ByVal obj As DependencyObject, ByVal value As Boolean)
        obj.SetValue(TextBold, value)
    End Sub

    Public Shared Function GetTextItialic(ByVal obj As DependencyObject) As Boolean
        Return CBool(obj.GetValue(TextItialic))
    End Function


    Public Shared Sub SetTextItialic(ByVal obj As DependencyObject, ByVal value As Boolean)
        obj.SetValue(TextItialic, value)
    End Sub


    Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)

        Dim text As String = GetText(Me.AdornedElement)
        Dim formattedText As FormattedText

        Try
            ' Text starts as 14-unit black text. TextBold sets the weight to bold, and TextItialic
            ' sets the style to italic.
            formattedText = New FormattedText(text, CultureInfo.CurrentUICulture, Me.FlowDirection, New Typeface("Verdana"), 14, Brushes.Black)
            ' SetFontWeight and SetFontStyle are called without a range, so they apply to every
            ' character of the string.
            If GetTextBold(Me.AdornedElement) Then
                formattedText.SetFontWeight(FontWeights.Bold)
            End If
            If GetTextItialic(Me.AdornedElement) Then
                formattedText.SetFontStyle(FontStyles.Italic)
            End If
        Catch ex As Exception
            ' The fallback drops the bold and italic changes. It repeats the same constructor call,
            ' so an error from that call still escapes.
            formattedText = New FormattedText(text, CultureInfo.CurrentUICulture, Me.FlowDirection, New Typeface("Verdana"), 14, Brushes.Black)
        End Try


        ' DrawText puts the text's top-left corner at the anchor, in the adorned shape's
        ' coordinates. For example, an anchor of (10, 20) starts the text 10 units right of and 20
        ' units below the shape's top-left corner.
        Dim anchor As Point = GetAnchor(Me.AdornedElement)
        drawingContext.DrawText(formattedText, anchor)
    End Sub

End Class

End Namespace
