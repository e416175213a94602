' Stand-in for ColorPickerControls.ImageColorPicker (not served by any registry here): an image
' of colours; a click picks the colour under the pointer into SelectedColor.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class ImageColorPicker
    Inherits Image

    Private Const Size As Integer = 256

    Public Shared ReadOnly SelectedColorProperty As DependencyProperty = DependencyProperty.Register("SelectedColor", GetType(Color), GetType(ImageColorPicker), New FrameworkPropertyMetadata(Colors.Black))

    Public Property SelectedColor() As Color
        Get
            Return CType(GetValue(SelectedColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(SelectedColorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Hues run left to right, from full colour at the top to black at the bottom.
    ''' </summary>
    Public Sub New()
        Dim pixels(Size * Size * 3 - 1) As Byte
        For y As Integer = 0 To Size - 1
            For x As Integer = 0 To Size - 1
                Dim hue As Double = x * 6.0 / Size
                Dim level As Double = 1.0 - y / CDbl(Size)
                Dim i As Integer = (y * Size + x) * 3
                pixels(i) = Channel(hue, level, 5)
                pixels(i + 1) = Channel(hue, level, 3)
                pixels(i + 2) = Channel(hue, level, 1)
            Next
        Next
        Source = BitmapSource.Create(Size, Size, 96, 96, PixelFormats.Rgb24, Nothing, pixels, Size * 3)
        Stretch = Stretch.Fill
    End Sub

    Private Shared Function Channel(ByVal hue As Double, ByVal level As Double, ByVal offset As Double) As Byte
        Dim k As Double = (hue + offset) Mod 6.0
        Dim v As Double = 1.0 - Math.Max(0.0, Math.Min(1.0, Math.Min(k, 4.0 - k)))
        Return CByte(Math.Round(255 * v * level))
    End Function

    Protected Overrides Sub OnMouseLeftButtonDown(ByVal e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        Dim bitmap As BitmapSource = TryCast(Source, BitmapSource)
        If IsNothing(bitmap) OrElse ActualWidth = 0 OrElse ActualHeight = 0 Then Return
        Dim p As Point = e.GetPosition(Me)
        Dim x As Integer = Math.Min(bitmap.PixelWidth - 1, CInt(Math.Floor(p.X * bitmap.PixelWidth / ActualWidth)))
        Dim y As Integer = Math.Min(bitmap.PixelHeight - 1, CInt(Math.Floor(p.Y * bitmap.PixelHeight / ActualHeight)))
        Dim pixel(3) As Byte
        Dim bgra As New FormatConvertedBitmap(bitmap, PixelFormats.Bgra32, Nothing, 0)
        bgra.CopyPixels(New Int32Rect(Math.Max(0, x), Math.Max(0, y), 1, 1), pixel, 4, 0)
        SelectedColor = Color.FromArgb(pixel(3), pixel(2), pixel(1), pixel(0))
    End Sub
End Class
