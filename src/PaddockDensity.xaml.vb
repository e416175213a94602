' Shows a property map as a zoomable canvas of paddock polygons and colours each paddock by its
' animal count on a chosen date, using a band table picked from presets or built in a custom
' popup. Loading a property clears the canvas, fetches the map through dbcls, draws the outline
' with a grey mask outside it, and draws one polygon per paddock carrying a Paddock object in its
' Tag. It then colours those polygons from the population query. The band table lives in
' CurrentGroup and must exist before any colouring, so the Loaded handler fills the band combo
' before the property combo. Paddock labels are added as adorners on the first layout pass after
' drawing, and zoom, hover and opacity changes restyle or rebuild the polygons in place.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports VisualFarm.WPFShapeTextDecoration
Imports VisualFarm.WPFShapeTextDecoration.TextShapeDecoration
Imports Infragistics.Windows.Editors
Imports ColorPickerControls

Partial Public Class PaddockDensityWindow
    Inherits System.Windows.Window
    ''' <summary>
    ''' True until the Loaded handler finishes; the slider, date and checkbox handlers skip their
    ''' work while it is set, so giving controls their first values does not trigger reloads. The
    ''' two combo box handlers do not check it.
    ''' </summary>
    Private formloading As Boolean = True
    ''' <summary>
    ''' Map returned by the last LoadProperty; its outline points, paddock polygons and background
    ''' file name decide what is drawn.
    ''' </summary>
    Private CurrentMap As dbInteraction.PropertyMap
    ''' <summary>
    ''' Running Z order for paddock polygons, kept below the outline at 1000 and its mask at 999.
    ''' </summary>
    Private zIndex As Integer = 0
    ''' <summary>
    ''' Set when paddock polygons are added; the next LayoutUpdated builds the name labels and
    ''' clears it.
    ''' </summary>
    Private LabelsRequired As Boolean = False
    ''' <summary>
    ''' Paddock GUID compared by the hover handlers; a paddock whose GUID matches is not restyled on
    ''' mouse enter or leave.
    ''' </summary>
    Private SelectedPolyGUID As System.Guid = Guid.Empty
    ''' <summary>
    ''' Band table with Integer Min and Max columns and a Colour string, rows in ascending order.
    ''' Max 0 marks the zero-count band and Max -1 the open-ended last band; SetPaddockColour reads
    ''' only Max and Colour.
    ''' </summary>
    Private CurrentGroup As DataTable
    Private _ConnString As String = ""
    Dim dbcls As New dbInteraction

    ''' <summary>
    ''' Must be set before the window loads, since the Loaded handler copies it into dbcls before
    ''' any query runs.
    ''' </summary>
    Public Property ConnString() As String
        Get
            Return _ConnString
        End Get
        Set(ByVal value As String)
            _ConnString = value
        End Set
    End Property

    Private Sub PaddockDensity_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        dtpDate.Value = DateTime.Today
        dbcls.ConnString = ConnString
        ClearCanvas()
        ' Bands are loaded before properties because selecting the first property draws and
        ' colours the map at once, and colouring reads CurrentGroup, which the band combo's
        ' selection handler builds.
        LoadGroupSizes()
        LoadProperties()
        ' Only from here on do the slider, date and checkbox handlers react.
        formloading = False
    End Sub
    ''' <summary>
    ''' Removes all shapes and any background map image. LoadProperty calls it before each load, and
    ''' again when the map has no paddocks or loading throws, leaving a blank canvas.
    ''' </summary>
    Private Sub ClearCanvas()
        MasterCanvas.Children.Clear()
        Dim rGrid As New SolidColorBrush(SystemColors.ControlLightColor)
        MasterCanvas.Background = rGrid
        Dim rScroll As New SolidColorBrush(SystemColors.ControlLightColor)
        ScrollViewer1.Background = rScroll
        zIndex = 0
    End Sub
    Private Sub LoadProperties()
        Try
            Dim dtProperties As DataTable = dbcls.getProperties()
            ' Binding through IListSource gives the combo the table's view, so each item is a
            ' DataRowView, which the selection handler relies on. Setting SelectedIndex to 0 fires
            ' that handler and loads the first property. Errors are only shown in a message box.
            ComboBox1.ItemsSource = DirectCast(dtProperties, IListSource).GetList()
            ComboBox1.DisplayMemberPath = "PropertyName"
            ComboBox1.SelectedValuePath = "PropertyGUID"
            ComboBox1.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub LoadGroupSizes()
        Try
            Dim dtGroupSizes As New DataTable
            dtGroupSizes.Columns.Add("GroupName")
            dtGroupSizes.Columns.Add("GroupID")
            ' The GroupID letter picks the case in AddCurrentGroupRows, and C opens the custom
            ' band editor. newrow is reused because each Rows.Add copies its values into a new
            ' row.
            Dim newrow(1) As String
            newrow(0) = "Small Groups"
            newrow(1) = "S"
            dtGroupSizes.Rows.Add(newrow)
            newrow(0) = "Meduim Groups"
            newrow(1) = "M"
            dtGroupSizes.Rows.Add(newrow)
            newrow(0) = "Large Groups"
            newrow(1) = "L"
            dtGroupSizes.Rows.Add(newrow)
            newrow(0) = "Custom"
            newrow(1) = "C"
            dtGroupSizes.Rows.Add(newrow)
            ComboBox2.ItemsSource = DirectCast(dtGroupSizes, IListSource).GetList()
            ComboBox2.DisplayMemberPath = "GroupName"
            ComboBox2.SelectedValuePath = "GroupID"
            ' Selecting index 0 raises ComboBox2_SelectionChanged, which builds the Small band
            ' table before any property is loaded.
            ComboBox2.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub LoadProperty(ByVal Pguid As Guid)
        Try
            ClearCanvas()
            CurrentMap = dbcls.LoadProperty(Pguid)
            ' A map with an Empty PropertyGUID, no paddock list or an empty one ends in a blank
            ' canvas through the nested checks below.
            If Not CurrentMap.PropertyGUID = Guid.Empty Then
                If Not IsNothing(CurrentMap.MapPolies) Then
                    If CurrentMap.MapPolies.Count > 0 Then
                        ' The background image is drawn only when the map names a file and the
                        ' background box is ticked. It keeps its aspect ratio and is anchored
                        ' top-left, the canvas origin that polygon points are measured from.
                        If CurrentMap.MapFileName.Length > 0 AndAlso cbBG.IsChecked Then
                            Dim conv As New ImageSourceConverter()
                            Dim BMP As New ImageBrush()
                            BMP.Stretch = Stretch.Uniform
                            BMP.AlignmentX = AlignmentX.Left
                            BMP.AlignmentY = AlignmentY.Top
                            ' ImageSourceConverter takes a path or URI string; a file it cannot
                            ' load throws, and the catch below turns that into a blank canvas.
                            BMP.ImageSource = DirectCast(conv.ConvertFromString(CurrentMap.MapFileName), ImageSource)
                            MasterCanvas.Background = BMP
                        End If
                        ' Outline and paddocks are drawn only when the map has a map GUID, but
                        ' colouring still runs; with no paddock polygons on the canvas it finds
                        ' nothing to colour.
                        If Not CurrentMap.MapGUID = Guid.Empty Then
                            LoadMapPoly()
                            LoadPolies()
                        End If
                        LoadHeatMap()
                    Else
                        ClearCanvas()
                    End If
                Else
                    ClearCanvas()
                End If
            Else
                ClearCanvas()
            End If
        Catch ex As Exception
            ' Any exception here clears the canvas without a message. LoadHeatMap catches its own
            ' errors, so those do not reach this catch.
            ClearCanvas()
        End Try
    End Sub
    Private Sub LoadMapPoly()
        ' Draws the property outline in yellow above everything else and its inverse mask just
        ' below it, so paddocks, numbered from 1 upward, sit underneath both.
        If Not IsNothing(CurrentMap) AndAlso Not IsNothing(CurrentMap.MapPropertyPoly) Then
            Dim RefPoly As New Polygon
            For Each pnt As dbInteraction.PolyPoints In CurrentMap.MapPropertyPoly
                RefPoly.Points.Add(New Point(pnt.X, pnt.Y))
            Next
            RefPoly.Tag = "Map" 'This tag is used by the calibrate mapping to identify this point as the reference data point so it can be updated.
            RefPoly.Stroke = New SolidColorBrush(System.Windows.Media.Colors.Yellow)
            RefPoly.StrokeThickness = 5
            MasterCanvas.Children.Add(RefPoly)
            Panel.SetZIndex(RefPoly, 1000)
            ' The mask takes the canvas's ActualWidth and ActualHeight at this moment; later size
            ' changes do not resize it.
            Dim IVPoly As Polygon = CreateInversePoly(RefPoly)
            IVPoly.Tag = "InverseMap"
            MasterCanvas.Children.Add(IVPoly)
            Panel.SetZIndex(IVPoly, 999)
        End If
    End Sub
    Private Sub LoadPolies()
        If CurrentMap.MapPolies.Length > 0 Then
            For Each mp As dbInteraction.MapPolies In CurrentMap.MapPolies
                Dim p As New System.Windows.Shapes.Polygon
                Dim pd As New Paddock
                pd.PaddockName = mp.PaddockName
                pd.PaddockGUID = mp.PaddockRef
                pd.PolyGUID = mp.PolyGUID
                ' Every later method tells paddock polygons apart from the outline and mask by
                ' this Paddock Tag; those two carry strings instead.
                p.Tag = pd
                ' The description, if any, becomes the tooltip until LoadHeatMap replaces it with
                ' an animal count.
                If Not IsNothing(mp.PaddockDesc) AndAlso mp.PaddockDesc.Length > 0 Then
                    p.ToolTip = mp.PaddockDesc
                Else
                    p.ToolTip = Nothing
                End If
                For Each pnt As dbInteraction.PolyPoints In mp.PolyPoints
                    p.Points.Add(New Point(pnt.X, pnt.Y))
                Next
                ' An empty stored colour, or one ColorConverter cannot parse, falls back to white.
                ' The fallback is recorded on the Paddock as well, so the Paddock and the fill
                ' agree.
                If mp.ColourGroup.Length > 0 Then
                    Try
                        p.Fill = New SolidColorBrush(ColorConverter.ConvertFromString(mp.ColourGroup))
                        pd.ColourGroup = mp.ColourGroup
                    Catch ex As Exception
                        p.Fill = New SolidColorBrush(Brushes.White.Color)
                        pd.ColourGroup = Brushes.White.Color.ToString
                    End Try
                Else
                    p.Fill = New SolidColorBrush(Brushes.White.Color)
                    pd.ColourGroup = Brushes.White.Color.ToString
                End If
                p.Stroke = New SolidColorBrush(System.Windows.Media.Colors.Black)
                p.StrokeThickness = 3
                ' Opacity is read from Slider2 only here, which is why a change to that slider
                ' rebuilds the whole map.
                p.Opacity = Slider2.Value
                p.AllowDrop = True
                AddHandler p.MouseEnter, AddressOf SelectPoly
                AddHandler p.MouseLeave, AddressOf DeSelectPoly
                MasterCanvas.Children.Add(p)
                ' ClearCanvas resets zIndex, so each reload numbers its paddocks from 1.
                zIndex = zIndex + 1
                Panel.SetZIndex(p, zIndex)
                ' Tells the next layout pass to build labels; when the map has no paddocks the
                ' flag keeps its earlier value.
                LabelsRequired = True
            Next
        End If
    End Sub
    ''' <summary>
    ''' Builds a grey mask over everything outside the property outline. It traces the canvas frame
    ''' from the origin, returns to the origin, then traces the outline. The Polygon
    ''' default EvenOdd fill rule leaves the outline area unfilled as a hole.
    ''' </summary>
    Private Function CreateInversePoly(ByVal p As Polygon) As Polygon
        Dim tpoly As New Polygon
        'create points in Top Left,Bottom Left, Bottom Right, Top Right and close poly
        tpoly.Points.Add(New Point(0, 0))
        ' Example: on an 800 by 600 canvas the frame runs (0,0), (0,600), (800,600), (800,0),
        ' (0,0), then follows the outline points, then returns to (0,0).
        tpoly.Points.Add(New Point(0, MasterCanvas.ActualHeight))
        tpoly.Points.Add(New Point(MasterCanvas.ActualWidth, MasterCanvas.ActualHeight))
        tpoly.Points.Add(New Point(MasterCanvas.ActualWidth, 0))
        tpoly.Points.Add(New Point(0, 0))
        'add the polygon points
        For Each pnt As Point In p.Points
            tpoly.Points.Add(pnt)
        Next
        'close the polygon.
        tpoly.Points.Add(New Point(0, 0))
        tpoly.Fill = New SolidColorBrush(Brushes.Gray.Color)
        tpoly.Opacity = 0.75
        Return tpoly
    End Function
    Private Sub ComboBox1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBox1.SelectionChanged
        ' The added item is a DataRowView from the properties table; its first column is passed to
        ' LoadProperty and converted implicitly to a Guid.
        Dim SelectedData As DataRowView = e.AddedItems(0)
        LoadProperty(SelectedData(0))
    End Sub
    Private Sub ComboBox2_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBox2.SelectionChanged
        ' Paddocks are reset to white first so those without a population row do not keep a colour
        ' from the previous band table; tooltips are left as they are.
        For Each ob In MasterCanvas.Children
            Dim p As Polygon = TryCast(ob, Polygon)
            If Not IsNothing(p) Then
                Dim pd As Paddock = TryCast(p.Tag, Paddock)
                If Not IsNothing(pd) Then
                    p.Fill = New SolidColorBrush(Brushes.White.Color)
                End If
            End If
        Next
        ' A new table replaces the old one, so any custom bands entered earlier are discarded.
        CurrentGroup = New DataTable
        CurrentGroup.Columns.Add("Min", GetType(Integer))
        CurrentGroup.Columns.Add("Max", GetType(Integer))
        CurrentGroup.Columns.Add("Colour")
        ' The typed columns make the DataTable convert the string Min and Max values to Integer.
        AddCurrentGroupRows()
        LoadHeatMap()
    End Sub
    Private Sub AddCurrentGroupRows()
        ' The three presets use the same six colours, green to red, and differ only in their
        ' bounds. Each starts with a 0 to 0 band for empty paddocks and ends with a Max -1 band
        ' covering everything above the last bound.
        Select Case ComboBox2.SelectedValue
            Case "S"
                Dim newrow(2) As String
                newrow(0) = 0
                newrow(1) = 0
                newrow(2) = System.Windows.Media.Colors.Green.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 1
                newrow(1) = 50
                newrow(2) = System.Windows.Media.Colors.GreenYellow.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 51
                newrow(1) = 100
                newrow(2) = System.Windows.Media.Colors.Yellow.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 101
                newrow(1) = 150
                newrow(2) = System.Windows.Media.Colors.Orange.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 151
                newrow(1) = 200
                newrow(2) = System.Windows.Media.Colors.OrangeRed.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 201
                ' -1 marks the open-ended band, read by SetPaddockColour and UpdatePopLegend.
                newrow(1) = -1
                newrow(2) = System.Windows.Media.Colors.Red.ToString
                CurrentGroup.Rows.Add(newrow)
            Case "M"
                Dim newrow(2) As String
                newrow(0) = 0
                newrow(1) = 0
                newrow(2) = System.Windows.Media.Colors.Green.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 1
                newrow(1) = 100
                newrow(2) = System.Windows.Media.Colors.GreenYellow.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 101
                newrow(1) = 200
                newrow(2) = System.Windows.Media.Colors.Yellow.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 201
                newrow(1) = 500
                newrow(2) = System.Windows.Media.Colors.Orange.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 501
                newrow(1) = 1000
                newrow(2) = System.Windows.Media.Colors.OrangeRed.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 1001
                newrow(1) = -1
                newrow(2) = System.Windows.Media.Colors.Red.ToString
                CurrentGroup.Rows.Add(newrow)
            Case "L"
                Dim newrow(2) As String
                newrow(0) = 0
                newrow(1) = 0
                newrow(2) = System.Windows.Media.Colors.Green.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 1
                newrow(1) = 500
                newrow(2) = System.Windows.Media.Colors.GreenYellow.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 501
                newrow(1) = 1000
                newrow(2) = System.Windows.Media.Colors.Yellow.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 1001
                newrow(1) = 2000
                newrow(2) = System.Windows.Media.Colors.Orange.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 2001
                newrow(1) = 5000
                newrow(2) = System.Windows.Media.Colors.OrangeRed.ToString
                CurrentGroup.Rows.Add(newrow)
                newrow(0) = 5001
                newrow(1) = -1
                newrow(2) = System.Windows.Media.Colors.Red.ToString
                CurrentGroup.Rows.Add(newrow)
            ' The custom case adds no rows here. The table stays empty until btnOK in the popup
            ' adds the entered bands, so until then the legend is empty and paddocks stay white.
            Case "C"
                ' Gives the first band's minimum a starting value of 0 when the editor is blank.
                If IsNothing(XamNumericEditor1.Value) Then XamNumericEditor1.Value = 0
                ' Rectangle1 holds the colour for the next band and btnAdd reads it as a solid
                ' brush. If it has no solid brush, it is given transparent black.
                If Not IsNothing(Rectangle1.Fill) AndAlso Rectangle1.Fill.GetType Is GetType(SolidColorBrush) Then
                Else
                    Dim tcol As New Color
                    tcol.B = 0
                    tcol.G = 0
                    tcol.R = 0
                    tcol.A = 0
                    Rectangle1.Fill = New SolidColorBrush(tcol)
                End If
                ' The band editor opens centred over MainGrid.
                CustomGroupPopup.PlacementTarget = MainGrid
                CustomGroupPopup.Placement = Primitives.PlacementMode.Center
                CustomGroupPopup.IsOpen = True
        End Select
        ' The legend mirrors whatever the table holds now, which is nothing for the custom case.
        UpdatePopLegend()
    End Sub
    Private Sub UpdatePopLegend()
        StackPanel1.Children.Clear()
        For Each rw As DataRow In CurrentGroup.Rows
            Dim Min_Max As String = ""
            ' Example: Min 0 and Max 0 shows "0", Min 201 and Max -1 shows "201 or more", Min 1
            ' and Max 50 shows "1 to 50". The Max 0 test comes first.
            If rw("Max") = 0 Then
                Min_Max = "0"
            ElseIf rw("Max") = "-1" Then
                Min_Max = rw("Min").ToString & " or more"
            Else
                Min_Max = rw("Min").ToString & " to " & rw("Max").ToString
            End If
            ' The stored colour string is parsed back into a Color for the legend swatch.
            Dim n As New PopLegendItem(ColorConverter.ConvertFromString(rw("Colour")), Min_Max)
            StackPanel1.Children.Add(n)
        Next
    End Sub
    ''' <summary>
    ''' Recolours every paddock that has a population row for the selected property and date.
    ''' Paddocks without a row keep their current fill and tooltip. A failure is shown, and the
    ''' paddocks not yet reached keep their previous colours.
    ''' </summary>
    Private Sub LoadHeatMap()
        Try
            ' Rows are fetched for the selected property and date. Column 0 is compared with the
            ' paddock GUID as text, and column 1 is the animal count.
            Dim dtCurrentPopulations As DataTable = dbcls.GetPropertySitePopulations(ComboBox1.SelectedValue, dtpDate.Value)
            '****** Code below should read through each row in the datatable and colour the matching polies with the correct colour.
            For Each ob In MasterCanvas.Children
                Dim p As Polygon = TryCast(ob, Polygon)
                If Not IsNothing(p) Then
                    Dim pd As Paddock = TryCast(p.Tag, Paddock)
                    If Not IsNothing(pd) Then
                        ' The inner loop stops at the first matching row, so if a paddock has two
                        ' rows only the first counts.
                        For Each rw As DataRow In dtCurrentPopulations.Rows
                            If pd.PaddockGUID.ToString = rw(0).ToString Then
                                SetPaddockColour(p, rw(1))
                                ' The count replaces any description tooltip set by LoadPolies.
                                p.ToolTip = rw(1).ToString & " animals"
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            MsgBox("Failed to load paddock populations: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Walks the bands in table order using only Max. The first band whose Max is at least the
    ''' count sets the fill and stops. A Max -1 band sets the fill without stopping, so it only wins
    ''' when no band after it matches; the presets and btnOK put it last. Example with Small bands:
    ''' 75 fails Max 0 and 50, then matches Max 100 for Yellow. 250 matches nothing before the -1
    ''' row, giving Red, and 0 matches Max 0, giving Green. With an empty table the fill is
    ''' unchanged.
    ''' </summary>
    Private Sub SetPaddockColour(ByRef p As Polygon, ByVal animCount As Integer)
        Dim i As Integer = 0
        For i = 0 To CurrentGroup.Rows.Count - 1
            If CurrentGroup.Rows(i).Item("Max") = -1 Then
                p.Fill = New SolidColorBrush(ColorConverter.ConvertFromString(CurrentGroup.Rows(i).Item("Colour")))
            ElseIf animCount <= CurrentGroup.Rows(i).Item("Max") Then
                p.Fill = New SolidColorBrush(ColorConverter.ConvertFromString(CurrentGroup.Rows(i).Item("Colour")))
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Mouse enter: every paddock is first returned to normal style, so a highlight left over from
    ''' a missed leave event is cleared before the hovered one is styled.
    ''' </summary>
    Private Sub SelectPoly(ByVal sender As Object, ByVal e As MouseEventArgs)
        DeselectAllPolies()
        Dim p As Polygon = TryCast(sender, Polygon)
        If Not IsNothing(p) Then
            ' The Tag is cast straight to Paddock because LoadPolies attaches this handler only to
            ' polygons it gave a Paddock.
            Dim d As Paddock = CType(p.Tag, Paddock)
            If Not d.PaddockGUID = SelectedPolyGUID Then
                ApplySelectedPolyStyle(p)
            End If
        End If
    End Sub
    Private Sub ApplySelectedPolyStyle(ByVal p As Polygon)
        If Not IsNothing(p) Then
            ' This thickness is not divided by the zoom scale as normal style is, so at zoom 2 the
            ' hovered outline appears 8 units wide against 3 for the others.
            p.StrokeThickness = 4

            ' Opacity rises by 0.2 only when that keeps it at or below 1. For example, slider 0.3
            ' gives 0.5; above 0.8 the opacity is left unchanged.
            If Slider2.Value <= 0.8 Then
                p.Opacity = Slider2.Value + 0.2
            End If

            Dim pd As Paddock = TryCast(p.Tag, Paddock)
            If Not IsNothing(pd) Then
                ' Only named paddocks get labels, so only they have text to embolden.
                If pd.PaddockName.Length > 0 Then
                    TextShapeDecoration.SetTextBold(p, True)
                End If
            End If
        End If
    End Sub
    Private Sub DeSelectPoly(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim p As Polygon = TryCast(sender, Polygon)
        If Not IsNothing(p) Then
            Dim pd As Paddock = CType(p.Tag, Paddock)
            ' A paddock matching SelectedPolyGUID keeps its current look on mouse leave.
            If Not pd.PaddockGUID = SelectedPolyGUID Then
                ApplyNormalPolyStyle(p)
            End If
        End If
    End Sub
    Private Sub ApplyNormalPolyStyle(ByVal p As Polygon)
        If Not IsNothing(p) Then
            Dim pd As Paddock = TryCast(p.Tag, Paddock)
            If Not IsNothing(pd) Then
                If pd.PaddockName.Length > 0 Then
                    TextShapeDecoration.SetTextBold(p, False)
                End If
                ' Stroke and opacity are restored only for paddocks other than SelectedPolyGUID;
                ' the label is un-bolded in either case.
                If SelectedPolyGUID <> pd.PaddockGUID Then
                    p.Stroke = New SolidColorBrush(System.Windows.Media.Colors.Black)
                    ' M11 is the canvas's current horizontal scale, so dividing by it keeps the
                    ' outline 3 units wide on screen; at zoom 1.5 it is set to 2. With no zoom
                    ' applied the layout transform is the identity and M11 is 1.
                    p.StrokeThickness = 3 / MasterCanvas.LayoutTransform.Value.M11
                    p.Opacity = Slider2.Value
                End If
            End If
        End If
    End Sub
    Private Sub DeselectAllPolies()
        For Each ob In MasterCanvas.Children
            Dim p As Polygon = TryCast(ob, Polygon)
            If Not IsNothing(p) Then
                Dim pd As Paddock = TryCast(p.Tag, Paddock)
                If Not IsNothing(pd) Then
                    ApplyNormalPolyStyle(p)
                End If
            End If
        Next
    End Sub
    Private Sub Slider1_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double)) Handles Slider1.ValueChanged
        If Not formloading Then
            ' The slider value is offset by 0.025, so a slider value of 1.025 shows the map at
            ' 1:1. A layout transform is used so the scroll viewer's extent grows and shrinks with
            ' the zoom.
            Dim newScale As Double = Slider1.Value - 0.025
            MasterCanvas.LayoutTransform = New ScaleTransform(newScale, newScale, 0, 0)
            ' Strokes are divided by the scale to keep a constant on-screen width, 3 for paddocks
            ' and 5 otherwise; at scale 2 a paddock stroke becomes 1.5. The mask falls in the else
            ' branch but has no stroke brush, so its thickness has no visible effect.
            For Each cElement In MasterCanvas.Children
                If cElement.GetType Is GetType(Polygon) Then
                    Dim p As Polygon = TryCast(cElement, Polygon)
                    Dim d As Paddock = TryCast(p.Tag, Paddock)
                    If Not IsNothing(d) Then 'is a paddock polygon so set scale with normal line
                        p.StrokeThickness = 3 / newScale
                    Else ' it's a map polygon so set scale with heavy line.
                        p.StrokeThickness = 5 / newScale
                    End If
                End If
            Next
        End If
    End Sub
    Private Sub MasterCanvas_MouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
        ' A standard wheel notch reports 120, so each notch moves the zoom slider by 0.1; Delta
        ' -240 lowers it by 0.2. Slider1 keeps the value within its own range, and its
        ' ValueChanged handler applies the zoom.
        Dim AdjBy As Double = (e.Delta / 120) * 0.1
        Slider1.Value += AdjBy
        ' Marking the event handled stops the scroll viewer from also scrolling on the wheel.
        e.Handled = True
    End Sub
    Private Sub MasterCanvas_LayoutUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MasterCanvas.LayoutUpdated
        ' LayoutUpdated fires after every layout pass, so the flag limits label building to the
        ' pass after paddocks are drawn. Label positions test points against RenderedGeometry,
        ' which reflects layout, so labelling waits until a pass has run.
        If LabelsRequired Then
            AddPolyLabels()
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the name labels of the paddock polygons as TextShapeDecoration adorners. Old
    ''' adorners are removed first, then each named paddock gets its text and an anchor, which is
    ''' computed once and kept on its Paddock object.
    ''' </summary>
    Private Sub AddPolyLabels()
        Dim AdLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(MasterCanvas)

        ' LabelsRequired stays set on this path, so the check and its message repeat on the next
        ' layout pass.
        If AdLayer Is Nothing Then
            MessageBox.Show("No adorner layer was found.")
            Return
        End If
        ' Adorners are gathered first and removed in a second loop, keeping removal apart from the
        ' enumeration.
        Dim Removed As New List(Of Adorner)

        For Each ob In MasterCanvas.Children
            Dim p As Polygon = TryCast(ob, Polygon)
            If Not IsNothing(p) Then
                Dim pd As Paddock = TryCast(p.Tag, Paddock)
                If Not IsNothing(pd) Then
                    If Not IsNothing(AdLayer.GetAdorners(p)) Then
                        For Each ad As Adorner In AdLayer.GetAdorners(p)
                            Removed.Add(ad)
                        Next
                    End If
                End If
            End If
        Next
        For Each remAd As Adorner In Removed
            AdLayer.Remove(remAd)
        Next
        Dim AdornerCounter As Integer = 0
        Try
            For Each obj In MasterCanvas.Children
                If (obj.GetType() Is GetType(Polygon)) Then
                    Dim shapeo As Polygon = CType(obj, Polygon)
                    Dim pd As Paddock = TryCast(shapeo.Tag, Paddock)
                    If Not IsNothing(pd) Then
                        If pd.PaddockName.Length > 0 Then ' Need to check if it is a paddock polygon or not.
                            SetText(shapeo, pd.PaddockName)
                            ' A stored anchor of (0,0) counts as unset and a new one is computed;
                            ' any other stored anchor is reused.
                            If IsNothing(pd.LabelAnchorX) Or IsNothing(pd.LabelAnchorY) Or pd.LabelAnchorX = 0 And pd.LabelAnchorY = 0 Then
                                'starting point
                                Dim pLeft As Integer = PGetLeft(shapeo)
                                Dim pTop As Integer = PGetTop(shapeo)
                                Dim pRight As Integer = PGetRight(shapeo)
                                Dim pBottom As Integer = PGetBottom(shapeo)
                                Dim MarginH As Integer = 20
                                Dim MarginW As Integer = 6 * pd.PaddockName.Length
                                Dim xOffSet As Integer = ((pRight - pLeft) / 2) - MarginW
                                Dim yOffSet As Integer = ((pBottom - pTop) / 2) - MarginH
                                Dim p As Point = New Point(pLeft + xOffSet, pTop + yOffSet)
                                Dim RefX As Integer = p.X
                                Dim GaveUp As Boolean = False
                                ' Steps right one unit at a time until the point falls inside the
                                ' paddock's fill. Past x = 2000 it gives up and returns to the
                                ' starting x.
                                While Not GaveUp AndAlso Not TLPointIsInPoly(p, shapeo)
                                    p.X = p.X + 1
                                    If p.X > 2000 Then GaveUp = True
                                End While
                                If GaveUp Then p.X = RefX
                                Dim sPoint As Point = p
                                ' The label is anchored 15 units right of and below the point
                                ' found.
                                sPoint.X = sPoint.X + 15
                                sPoint.Y = sPoint.Y + 15
                                '--Use this code to set a label direct at point
                                pd.LabelAnchorX = sPoint.X
                                pd.LabelAnchorY = sPoint.Y
                                SetAnchor(shapeo, sPoint)
                            Else
                                Dim tPoint As New Point(pd.LabelAnchorX, pd.LabelAnchorY)
                                SetAnchor(shapeo, tPoint)
                            End If
                            Dim ShapeDec As TextShapeDecoration = New TextShapeDecoration(shapeo)
                            ' Not hit-test visible, so mouse events pass through to the polygon
                            ' underneath and hover styling keeps working.
                            ShapeDec.IsHitTestVisible = False
                            ShapeDec.ClipToBounds = True
                            AdLayer.Add(ShapeDec)
                            AdornerCounter = AdornerCounter + 1
                        Else
                            LabelsRequired = False
                        End If
                    End If
                End If
            Next
            ' An exception skips this line and is dropped without a message. The flag keeps
            ' whatever value it had, so labelling is retried on the next layout pass unless an
            ' unnamed paddock already cleared it.
            LabelsRequired = False
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Moves right until the point is inside the polygon's fill, then down while it stays inside,
    ''' returning the first point below the fill on that column.
    ''' </summary>
    Private Function GetPointInPoly(ByVal p As Point, ByVal poly As Polygon) As Point
        Dim p2 As Point = p
        While Not TLPointIsInPoly(p2, poly)
            p2.X = p2.X + 1
        End While
        While BLPointIsInPoly(p2, poly)
            p2.Y = p2.Y + 1
        End While
        Return p2
    End Function
    ''' <summary>
    ''' Tests the point against the polygon's rendered fill in the polygon's own coordinates;
    ''' BLPointIsInPoly performs the identical test.
    ''' </summary>
    Private Function TLPointIsInPoly(ByVal p As Point, ByVal poly As Polygon) As Boolean
        Dim geom = poly.RenderedGeometry

        Dim inside = geom.FillContains(p)

        Return inside
    End Function
    Private Function BLPointIsInPoly(ByVal p As Point, ByVal poly As Polygon) As Boolean
        Dim geom = poly.RenderedGeometry

        Dim inside = geom.FillContains(p)

        Return inside
    End Function
    ''' <summary>
    ''' Bounding-box helpers. Left and top start at 1500000 and keep the smallest coordinate, while
    ''' right and bottom start at 0 and keep the largest, each converted to Integer. A polygon with
    ''' no points returns those starting values, and negative coordinates give 0 for right or
    ''' bottom.
    ''' </summary>
    Private Function PGetLeft(ByVal poly As Polygon) As Integer
        Dim retval As Integer = 1500000
        For Each p As Point In poly.Points
            If p.X < retval Then retval = p.X
        Next
        Return retval
    End Function
    Private Function PGetTop(ByVal poly As Polygon) As Integer
        Dim retval As Integer = 1500000
        For Each p As Point In poly.Points
            If p.Y < retval Then retval = p.Y
        Next
        Return retval
    End Function
    Private Function PGetRight(ByVal poly As Polygon) As Integer
        Dim retval As Integer = 0
        For Each p As Point In poly.Points
            If p.X > retval Then retval = p.X
        Next
        Return retval
    End Function
    Private Function PGetBottom(ByVal poly As Polygon) As Integer
        Dim retval As Integer = 0
        For Each p As Point In poly.Points
            If p.Y > retval Then retval = p.Y
        Next
        Return retval
    End Function
    ''' <summary>
    ''' Closes the band editor without adding rows; with Custom chosen, the table then stays empty
    ''' and paddocks stay white.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        CustomGroupPopup.IsOpen = False
    End Sub

    ''' <summary>
    ''' Appends one band per setup item in display order, taking Min and Max from each item, except
    ''' that the last item gets Max -1 and becomes open-ended whatever Max was entered. Example:
    ''' items 0-0, 1-20 and 21-40 become rows (0,0), (1,20) and (21,-1), shown as 0, 1 to 20 and 21
    ''' or more. Rows are added to whatever the table already holds.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        If StackPanel2.Children.Count > 0 Then
            Dim i As Integer = 0
            ' One array serves every row, since each Rows.Add copies its values into a new
            ' DataRow.
            Dim newrow(2) As Object
            For i = 0 To StackPanel2.Children.Count - 1
                Dim gp As PopLegendSetupItem = TryCast(StackPanel2.Children(i), PopLegendSetupItem)
                If Not IsNothing(gp) Then
                    If i = StackPanel2.Children.Count - 1 Then
                        newrow(0) = gp.PopMin
                        newrow(1) = -1
                        newrow(2) = gp.Colour
                        CurrentGroup.Rows.Add(newrow)
                    Else
                        newrow(0) = gp.PopMin
                        newrow(1) = gp.PopMax
                        newrow(2) = gp.Colour
                        CurrentGroup.Rows.Add(newrow)
                    End If
                End If
            Next
        End If
        ' The legend and paddock colours are refreshed from the updated table before the popup
        ' closes.
        UpdatePopLegend()
        LoadHeatMap()
        CustomGroupPopup.IsOpen = False
    End Sub

    Private Sub btnOK2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK2.Click
        ' Only a solid brush is copied. The same brush object is then shared by the swatch and
        ' Rectangle1, so btnAdd's in-place colour change also shows on the swatch.
        If Not IsNothing(ColourSwatchSample.Fill) AndAlso ColourSwatchSample.Fill.GetType Is GetType(SolidColorBrush) Then
            Rectangle1.Fill = ColourSwatchSample.Fill
        End If
        ColorPickerPopup.IsOpen = False
    End Sub

    Private Sub Rectangle1_PreviewMouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Rectangle1.PreviewMouseLeftButtonDown
        ' The colour picker opens just below the colour rectangle it edits.
        ColorPickerPopup.PlacementTarget = Rectangle1
        ColorPickerPopup.Placement = Primitives.PlacementMode.Bottom
        ColorPickerPopup.IsOpen = True
    End Sub

    Private Sub picker1_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles picker1.MouseLeftButtonUp
        ' The swatch shows the colour just picked, which btnOK2 copies to Rectangle1.
        ColourSwatchSample.Fill = New SolidColorBrush(picker1.SelectedColor)
    End Sub

    Private Sub btnCancelCP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancelCP.Click
        ColorPickerPopup.IsOpen = False
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAdd.Click
        ' A band's Max must be at least its Min; equal values give a single-count band such as 0 -
        ' 0.
        If XamNumericEditor2.Value >= XamNumericEditor1.Value Then
            ' Only the newest band may be removed, so the previous last item loses its remove
            ' button before a new one is added.
            If StackPanel2.Children.Count > 0 Then
                Dim GP As PopLegendSetupItem = TryCast(StackPanel2.Children(StackPanel2.Children.Count - 1), PopLegendSetupItem)
                If Not IsNothing(GP) Then
                    GP.HideRemoveButton()
                End If
            End If
            Try
                Dim tStr As String = XamNumericEditor1.Value.ToString & " - " & XamNumericEditor2.Value.ToString
                Dim tColour As New Color
                Dim tNew As PopLegendSetupItem
                ' If Rectangle1 holds no solid brush, tBrush is Nothing and reading its colour
                ' throws; the catch shows the message and leaves the editors unchanged.
                Dim tBrush As SolidColorBrush = TryCast(Rectangle1.Fill, SolidColorBrush)
                tColour = tBrush.Color
                tNew = New PopLegendSetupItem(tColour, tStr)
                ' The item's RemovePopItem event calls RemoveLastItem.
                AddHandler tNew.RemovePopItem, AddressOf RemoveLastItem
                tNew.PopMin = XamNumericEditor1.Value
                tNew.PopMax = XamNumericEditor2.Value
                StackPanel2.Children.Add(tNew)
            Catch ex As Exception
                MsgBox("Failed to add item, check values and try again")
                Exit Sub
            End Try
            ' Prepares the next band to follow on: Min becomes the old Max plus 1 and Max one
            ' above that, so after adding 1 - 50 the editors show 51 and 52.
            XamNumericEditor1.Value = XamNumericEditor2.Value + 1
            XamNumericEditor2.Value = XamNumericEditor1.Value + 1
            Dim tColour2 As New Color
            ' SwatchBrush is the brush in Rectangle1.Fill, changed in place. tColour above is a
            ' Color structure, so the band already added keeps its own colour.
            Dim SwatchBrush As SolidColorBrush = TryCast(Rectangle1.Fill, SolidColorBrush)
            tColour2 = SwatchBrush.Color
            ' The colour is stepped so the next band starts with a different colour.
            IncrementColour(tColour2)
            SwatchBrush.Color = tColour2
            Rectangle1.Fill = SwatchBrush
        Else
            MsgBox("Max value must be greater than or equal to Min value, check your Max value and try again.")
        End If
    End Sub
    ''' <summary>
    ''' Nudges a colour for the next band. Alpha rises by 10 below 50 and falls by 10 above 220.
    ''' Then the channel strictly larger than both others rises by 20 while under 210; otherwise the
    ''' next channel in a fixed order does. When all three are 210 or more, the colour resets to a
    ''' faint one with alpha 0 and that channel at 20. No value passes 229, so the byte additions
    ''' stay in range.
    ''' </summary>
    Private Sub IncrementColour(ByRef c As Color)
        If c.A < 50 Then
            c.A += 10
        ElseIf c.A > 220 Then
            c.A -= 10
        End If
        ' When no channel is strictly largest, as with the transparent black default or with R
        ' equal to G, only alpha changes. From the default, alpha goes 10, 20, 30, 40, 50 and then
        ' the colour stops changing.
        If c.B > c.G And c.B > c.R Then
            If c.B < 210 Then
                c.B += 20
            ElseIf c.G < 210 Then
                c.G += 20
            ElseIf c.R < 210 Then
                c.R += 20
            Else
                c.A = 0
                c.B = 20
                c.G = 0
                c.R = 0
            End If
        ElseIf c.G > c.B And c.G > c.R Then
            If c.G < 210 Then
                c.G += 20
            ElseIf c.R < 210 Then
                c.R += 20
            ElseIf c.B < 210 Then
                c.B += 20
            Else
                c.A = 0
                c.B = 0
                c.G = 20
                c.R = 0
            End If
        ElseIf c.R > c.B And c.R > c.G Then
            ' Example: red with R 200 becomes R 220; after that R is no longer under 210, so B
            ' climbs by 20 on each call.
            If c.R < 210 Then
                c.R += 20
            ElseIf c.B < 210 Then
                c.B += 20
            ElseIf c.G < 210 Then
                c.G += 20
            Else
                c.A = 0
                c.B = 0
                c.G = 0
                c.R = 20
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes the newest band, gives the remove button back to the band now last, and sets the
    ''' editors to follow its Max; a remaining last band of 1 - 50 gives 51 and 52. When the list
    ''' becomes empty the editors keep their values, and errors are ignored.
    ''' </summary>
    Private Sub RemoveLastItem(ByVal Sender As Object, ByVal e As EventArgs)
        Try
            StackPanel2.Children.RemoveAt(StackPanel2.Children.Count - 1)
            If StackPanel2.Children.Count > 0 Then
                Dim GP As PopLegendSetupItem = TryCast(StackPanel2.Children(StackPanel2.Children.Count - 1), PopLegendSetupItem)
                If Not IsNothing(GP) Then
                    GP.ShowRemoveButton()
                    XamNumericEditor1.Value = GP.PopMax + 1
                    XamNumericEditor2.Value = XamNumericEditor1.Value + 1
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A new date only recolours the paddocks; the map is not reloaded.
    ''' </summary>
    Private Sub dtpDate_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles dtpDate.ValueChanged
        If Not formloading Then
            LoadHeatMap()
        End If
    End Sub

    ''' <summary>
    ''' Opacity is read only when paddocks are built, so the whole property is reloaded to apply it.
    ''' </summary>
    Private Sub Slider2_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles Slider2.ValueChanged
        If Not formloading Then
            LoadProperty(ComboBox1.SelectedValue)
        End If
    End Sub

    ''' <summary>
    ''' Enables the opacity slider at 0.3 so the background shows through, then reloads to draw the
    ''' image. Changing Slider2.Value also raises its ValueChanged handler, which reloads the
    ''' property as well.
    ''' </summary>
    Private Sub cbBG_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cbBG.Checked
        If Not formloading Then
            Cursor = Cursors.Wait
            Slider2.IsEnabled = True
            Slider2.Value = 0.3
            LoadProperty(ComboBox1.SelectedValue)
            Cursor = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' Disables the slider at full opacity and reloads; LoadProperty skips the image because the
    ''' box is now unchecked.
    ''' </summary>
    Private Sub cbBG_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cbBG.Unchecked
        If Not formloading Then
            Cursor = Cursors.Wait
            Slider2.IsEnabled = False
            Slider2.Value = 1
            LoadProperty(ComboBox1.SelectedValue)
            Cursor = Cursors.Arrow
        End If
    End Sub
End Class
