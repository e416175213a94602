Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

''' <summary>
''' This class draws an element on top of everything in its AdornedElement class
''' that will be used in dragdrop operations
''' </summary>

Public Class AdornerDragDrop
    Inherits Adorner

    Private elementToShow As UIElement = Nothing
    Private position As Point

    ''' <summary>
    ''' This is the original constructor which passes in any arbitrary element - if this is a poi_pin from the map then may not draw
    ''' correctly because it has halos and numbers in the original object, not the clone.
    ''' </summary>
    ''' <param name="element"></param>
    ''' <param name="elementToShow"></param>

    Public Sub New(ByVal element As UIElement, ByVal elementToShow As UIElement, Optional ByVal StyleToApply As Style = Nothing)
        MyBase.New(element)
        Me.elementToShow = CreateClone(elementToShow, StyleToApply)
    End Sub

    ''' <summary>
    ''' This is a second overload of the constructor that takes one more parameter - data. The data parameter is the element to be bound

    ''' </summary>
    ''' <param name="element"></param>
    ''' <param name="elementToShow"></param>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal element As UIElement, ByVal elementToShow As UIElement, ByVal data As Object, Optional ByVal StyleToApply As Style = Nothing)
        MyBase.New(element)
        Me.IsHitTestVisible = False ' the drag image must not hide the drop target under the pointer

        ' The types are compared exactly, so a subclass of ListBoxItem takes the Else branch. Data
        ' must not be Nothing here. Only this branch uses StyleToApply; the other two ignore it.
        If data.GetType = GetType(System.Windows.Controls.ListBoxItem) Then
            Me.elementToShow = CreateClone(elementToShow, StyleToApply)
        ElseIf data.GetType = GetType(Infragistics.Windows.DataPresenter.DataPresenterBase.SelectedItemHolder) Then
            Me.elementToShow = CreateClone3(elementToShow, data) ' code to clone selected grid rows
        Else
            ' When the element is a ContentControl, any data that reaches this branch is cast to
            ' strPaddockRef, so it must be one.
            Me.elementToShow = CreateClone2(elementToShow, data)
        End If
    End Sub


    ''' <summary>
    ''' The adorner claims the whole constraint. The clone is laid out at the origin, and the
    ''' translate in GetDesiredTransform moves it.
    ''' </summary>
    Protected Overrides Function MeasureOverride(ByVal constraint As Size) As Size
        Me.elementToShow.Measure(constraint)
        Return constraint
    End Function


    Protected Overrides Function ArrangeOverride(ByVal finalSize As Size) As Size
        Me.elementToShow.Arrange(New Rect(finalSize))
        Return finalSize
    End Function

    Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
        Return Me.elementToShow
    End Function

    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            ' There is always exactly one child, the clone built in the constructor.
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' The layer's own transform comes first and the pointer offset is added after it, so the clone
    ''' sits at position in the adorned element's coordinates. Until the first position update,
    ''' position is (0,0) and the clone is drawn at the adorned element's top-left.
    ''' </summary>
    Public Overrides Function GetDesiredTransform(ByVal transform As GeneralTransform) As GeneralTransform
        Dim result As GeneralTransformGroup = New GeneralTransformGroup()
        result.Children.Add(transform)
        result.Children.Add(New TranslateTransform(Me.position.X, Me.position.Y))
        Return result
    End Function


    Public Sub UpdatePosition(ByVal point As Point)
        Me.position = point
        ' Update makes the layer ask for the desired transform again, so the clone follows the
        ' pointer. If the adorner is not yet in a layer, the point is only stored and takes effect
        ' once it is added.
        Dim adornerLayer As AdornerLayer = TryCast(Me.Parent, AdornerLayer)

        If adornerLayer IsNot Nothing Then
            adornerLayer.Update(Me.AdornedElement)
        End If
    End Sub


    Public Sub UpdatePOIPosition(ByVal point As Point)
        ' For example, a pointer at (100, 200) draws the pin clone at (100, 175).
        point.Y -= 25  ' adjust the height so the pin tip is used by the drag drop to add the pin - makes placement more accurate
        Me.position = point
        Dim adornerLayer As AdornerLayer = TryCast(Me.Parent, AdornerLayer)

        If adornerLayer IsNot Nothing Then
            adornerLayer.Update(Me.AdornedElement)
        End If
    End Sub


    ''' <summary>
    ''' This constructor uses a clone of the object being dragged
    ''' if this is a poi_pin it is more complicated because they have two elements in a tree - we need to copy just the poi element
    ''' </summary>
    ''' <param name="element"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function CreateClone(ByVal element As UIElement, Optional ByVal StyleToApply As Style = Nothing) As System.Windows.Controls.ContentControl
        Dim ret As System.Windows.Controls.ContentControl = New System.Windows.Controls.ContentControl()
        
        If TypeOf element Is ContentControl Then ' from map or country, pin, bin... information rosters as the element is a ContentControl

            Dim fromPoiPinContentControl As ContentControl = TryCast(element, ContentControl)

            ' adding a poi_pin from the map
            Dim fromPoiPin As VisualFarm.SB_WPF.POI_Pin = TryCast(fromPoiPinContentControl.Content, VisualFarm.SB_WPF.POI_Pin)
            If fromPoiPin Is Nothing Then
                ' Any other content, such as an ordinary list item's, is drawn as a picture of the
                ' element at the arranged origin.
                ret.Content = New Border With {.Width = element.RenderSize.Width, .Height = element.RenderSize.Height, .Background = New VisualBrush(element), .VerticalAlignment = VerticalAlignment.Top, .HorizontalAlignment = Windows.HorizontalAlignment.Left}
                Return ret
            End If
            Dim toPoiPin As VisualFarm.SB_WPF.POI_Pin = New VisualFarm.SB_WPF.POI_Pin()
            ' The actual rendered size is copied so the clone matches the pin as it appears on the
            ' map. Only Fill and the optional style are carried over.
            toPoiPin.Height = fromPoiPin.ActualHeight
            toPoiPin.Width = fromPoiPin.ActualWidth
            toPoiPin.Fill = fromPoiPin.Fill
            If IsNothing(StyleToApply) = False Then toPoiPin.Style = StyleToApply
            ' Top-left alignment keeps the pin at the arranged origin, so the translation offset
            ' lands on its corner.
            toPoiPin.VerticalAlignment = VerticalAlignment.Top
            toPoiPin.HorizontalAlignment = Windows.HorizontalAlignment.Left

            ret.Content = toPoiPin
            ret.ContentTemplate = fromPoiPinContentControl.ContentTemplate
        End If

        ' adding a listboxitem from a listbox displaying the maprow images - devs
        If TypeOf element Is ContentPresenter Then
            Dim fromListBoxContentPresenter As ContentPresenter = TryCast(element, ContentPresenter)

            ret.Content = fromListBoxContentPresenter.Content
            ret.ContentTemplate = fromListBoxContentPresenter.ContentTemplate
        End If

        Return ret

    End Function


    Private Shared Function CreateClone2(ByVal element As UIElement, ByVal data As Object) As System.Windows.Controls.ContentControl
        Dim ret As System.Windows.Controls.ContentControl = New System.Windows.Controls.ContentControl()

        If TypeOf element Is ContentControl Then ' from map or country, pin, bin... information rosters as the element is a ContentControl

            Dim fromContentControl As ContentControl = TryCast(element, ContentControl)

            ' code to add animals to paddocks from paddock pics
            Dim paddockRef As SetupPaddocksWindow.strPaddockRef = CType(data, SetupPaddocksWindow.strPaddockRef)

            ' Only the paddock name is shown, drawn with the source element's template.
            ret.Content = paddockRef.PaddockName
            ret.ContentTemplate = fromContentControl.ContentTemplate

        End If


        ' adding a listboxitem from a listbox displaying the maprow images - devs
        If TypeOf element Is ContentPresenter Then
            Dim fromListBoxContentPresenter As ContentPresenter = TryCast(element, ContentPresenter)

            ret.Content = fromListBoxContentPresenter.Content
            ret.ContentTemplate = fromListBoxContentPresenter.ContentTemplate
        End If

        Return ret

    End Function


    Private Shared Function CreateClone3(ByVal element As UIElement, ByVal data As Object) As System.Windows.Controls.ContentControl
        Dim ret As System.Windows.Controls.ContentControl = New System.Windows.Controls.ContentControl()

        If TypeOf element Is ContentControl Then ' from map or country, pin, bin... information rosters as the element is a ContentControl

            Dim fromContentControl As ContentControl = TryCast(element, ContentControl)

            ' code to move animals from animal roster or barn to paddocks
            Dim nSelectedItemsHolder As Infragistics.Windows.DataPresenter.DataPresenterBase.SelectedItemHolder = CType(data, Infragistics.Windows.DataPresenter.DataPresenterBase.SelectedItemHolder)

            ' For example, three selected records show "  Moving 3 Animals".
            ret.Content = "  Moving " & nSelectedItemsHolder.Records.Count.ToString & " Animals"
            ret.ContentTemplate = fromContentControl.ContentTemplate

        End If


        ' adding a listboxitem from a listbox displaying the maprow images - devs
        If TypeOf element Is ContentPresenter Then
            Dim fromListBoxContentPresenter As ContentPresenter = TryCast(element, ContentPresenter)

            ret.Content = fromListBoxContentPresenter.Content
            ret.ContentTemplate = fromListBoxContentPresenter.ContentTemplate
        End If

        Return ret

    End Function


  
End Class
