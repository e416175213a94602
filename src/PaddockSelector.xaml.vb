' A WPF window lets the user pick a paddock, either from a site list or by clicking a polygon
' drawn over a property map, and hands the choice back through SelectedPaddock when Select closes
' it. On load the data layer gets the connection string and the property list is filled. Each
' property choice rebuilds the canvas, drawing a background image, a yellow boundary with a grey
' mask outside it and translucent paddock polygons, then reloads the sites. The formloading flag
' is shared between handlers, so combo changes made by code are not treated as user choices.
' Hover, click and restyling all compare against SelectedPolyGUID. Labels are added as adorners
' after the next layout pass, and zooming divides stroke widths by the scale.
Imports System.Windows
Imports System.Windows.Shapes
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports VisualFarm.WPFShapeTextDecoration

Partial Public Class PaddockSelectorWindow

    ''' <summary>
    ''' True until Loaded finishes, and raised briefly while a click sets ComboBox2. While it is
    ''' set, the ComboBox2 and Slider1 handlers do nothing.
    ''' </summary>
    Private formloading As Boolean = True
    ''' <summary>
    ''' The property last returned by the data layer; LoadMapPoly and LoadPolies read its boundary
    ''' and paddock shapes.
    ''' </summary>
    Private CurrentMap As dbInteraction.PropertyMap
    ''' <summary>
    ''' Running z-order for paddock polygons; ClearCanvas resets it to 0.
    ''' </summary>
    Private zIndex As Integer = 0
    ''' <summary>
    ''' Set when paddocks are added. The next LayoutUpdated then calls AddPolyLabels, which clears
    ''' it once labels are placed.
    ''' </summary>
    Private LabelsRequired As Boolean = False
    ''' <summary>
    ''' The current choice, from the site combo or a click. Styling code leaves this paddock alone,
    ''' and Select copies it to SelectedPaddock.
    ''' </summary>
    Private SelectedPolyGUID As Guid = Guid.Empty

    Private _ConnString As String = ""
    ''' <summary>
    ''' Copied into dbcls in Loaded, so it must be set before the window is shown.
    ''' </summary>
    Public Property ConnString() As String
        Get
            Return _ConnString
        End Get
        Set(ByVal value As String)
            _ConnString = value
        End Set
    End Property

    ''' <summary>
    ''' The chosen paddock's location GUID when the window closes; Guid.Empty when none was
    ''' chosen.
    ''' </summary>
    Private _SelectedPaddock As Guid = Guid.Empty
    Public Property SelectedPaddock() As Guid
        Get
            Return _SelectedPaddock
        End Get
        Set(ByVal value As Guid)
            _SelectedPaddock = value
        End Set
    End Property

    ''' <summary>
    ''' Data access object for properties, sites and maps; it receives ConnString on Loaded.
    ''' </summary>
    Private dbcls As New dbInteraction

    Public Sub New()
        InitializeComponent()
        ' ComboBox2 is wired here by AddHandler rather than by Handles.
        AddHandler ComboBox2.SelectionChanged, AddressOf ComboBox2_SelectionChanged
    End Sub

    ''' <summary>
    ''' The order matters. The connection string must be set before LoadProperties queries.
    ''' Selecting the first property loads its map and sites while formloading is still True, so the
    ''' first site is not taken as a choice.
    ''' </summary>
    Private Sub PaddockSelector_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        dbcls.ConnString = Me.ConnString
        ClearCanvas()
        ' Select stays disabled until a paddock or site is chosen.
        Button1.IsEnabled = False
        LoadProperties()
        formloading = False
    End Sub

    ''' <summary>
    ''' Empties the canvas of paddocks, boundary and mask, restores the plain background and
    ''' restarts the z counter. Button3 stays disabled until a property with paddocks loads.
    ''' </summary>
    Private Sub ClearCanvas()
        MasterCanvas.Children.Clear()
        Dim BackBrush As New SolidColorBrush(SystemColors.ControlLightColor)
        MasterCanvas.Background = BackBrush
        Dim ScrollViewerBack As New SolidColorBrush(SystemColors.ControlLightColor)
        ScrollViewer1.Background = ScrollViewerBack
        Button3.IsEnabled = False
        zIndex = 0
    End Sub

    ''' <summary>
    ''' Setting SelectedIndex to 0 raises ComboBox1_SelectionChanged, which loads the first
    ''' property. On a query error only a message box is shown.
    ''' </summary>
    Private Sub LoadProperties()
        Try
            Dim dt As DataTable = dbcls.getProperties
            ComboBox1.ItemsSource = dt.DefaultView
            ComboBox1.DisplayMemberPath = "PropertyName"
            ComboBox1.SelectedValuePath = "PropertyGUID"
            ComboBox1.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the site combo for one property. Each item shows LocationCode and has LocationGUID as
    ''' its value.
    ''' </summary>
    Private Sub LoadSites(ByVal propertyGUID As Guid)
        Try
            Dim dt As DataTable = dbcls.GetPropertySites(propertyGUID)
            ComboBox2.ItemsSource = dt.DefaultView
            ComboBox2.DisplayMemberPath = "LocationCode"
            ComboBox2.SelectedValuePath = "LocationGUID"
            ' Selecting index 0 raises SelectionChanged, which chooses the first site. While the
            ' window loads, the handler skips it, so Select stays disabled until the user chooses.
            ComboBox2.SelectedIndex = 0
        Catch ex As Exception
            MsgBox("Failed to load sites for current property: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The canvas is filled only when the map has a property GUID and at least one paddock shape.
    ''' Otherwise, or on any exception, the canvas is cleared without a message.
    ''' </summary>
    Private Sub LoadProperty(ByVal Pguid As Guid)
        Try
            ClearCanvas()
            CurrentMap = dbcls.LoadProperty(Pguid)
            If CurrentMap.PropertyGUID <> Guid.Empty AndAlso Not IsNothing(CurrentMap.MapPolies) AndAlso CurrentMap.MapPolies.Count > 0 Then

                Button3.IsEnabled = True

                ' The image is scaled uniformly and pinned to the top-left, so its origin sits at
                ' canvas (0,0), where the polygon coordinates start.
                If CurrentMap.MapFileName.Length > 0 Then
                    Dim imgconv As New ImageSourceConverter
                    Dim brush As New ImageBrush()
                    brush.Stretch = Stretch.Uniform
                    brush.AlignmentX = AlignmentX.Left
                    brush.AlignmentY = AlignmentY.Top
                    brush.ImageSource = DirectCast(imgconv.ConvertFromString(CurrentMap.MapFileName), ImageSource)
                    'set canvas' Background to brush
                    MasterCanvas.Background = brush
                End If

                ' The boundary and paddocks are drawn only when the map itself has a GUID.
                If CurrentMap.MapGUID <> Guid.Empty Then
                    LoadMapPoly()
                    LoadPolies()
                End If
            Else
                ClearCanvas()
            End If
        Catch ex As Exception
            ClearCanvas()
        End Try
    End Sub

    ''' <summary>
    ''' The boundary is drawn at z 1000 and its grey mask at 999, above every paddock. Their string
    ''' tags make the Paddock casts elsewhere return Nothing, so selection and labelling skip them.
    ''' </summary>
    Private Sub LoadMapPoly()
        If Not IsNothing(CurrentMap) AndAlso Not IsNothing(CurrentMap.MapPropertyPoly) Then
            Dim MapPoly As New Polygon
            For Each p As dbInteraction.PolyPoints In CurrentMap.MapPropertyPoly
                MapPoly.Points.Add(New Point(p.X, p.Y))
            Next
            MapPoly.Tag = "Map"
            MapPoly.Stroke = New SolidColorBrush(Colors.Yellow)
            MapPoly.StrokeThickness = 5.0
            MasterCanvas.Children.Add(MapPoly)
            Panel.SetZIndex(MapPoly, 1000)
            Dim InversePoly As Polygon = CreateInversePoly(MapPoly)
            InversePoly.Tag = "InverseMap"
            MasterCanvas.Children.Add(InversePoly)
            Panel.SetZIndex(InversePoly, 999)
        End If
    End Sub

    ''' <summary>
    ''' Each paddock polygon carries a Paddock object in Tag, holding its name, GUIDs and resolved
    ''' colour. Later styling and labelling read that object back.
    ''' </summary>
    Private Sub LoadPolies()
        If CurrentMap.MapPolies.Length > 0 Then
            For Each mp As dbInteraction.MapPolies In CurrentMap.MapPolies
                Dim pg As New Polygon
                Dim p As New Paddock
                p.PaddockName = mp.PaddockName
                p.PaddockGUID = mp.PaddockRef
                p.PolyGUID = mp.PolyGUID
                pg.Tag = p
                If Not IsNothing(mp.PaddockDesc) AndAlso mp.PaddockDesc.Length > 0 Then
                    pg.ToolTip = mp.PaddockDesc
                Else
                    pg.ToolTip = Nothing
                End If
                For Each mpoly As dbInteraction.PolyPoints In mp.PolyPoints
                    pg.Points.Add(New Point(mpoly.X, mpoly.Y))
                Next
                ' An empty or unparsable colour falls back to white. The stored string is always
                ' one that ColorConverter accepts later.
                If mp.ColourGroup.Length > 0 Then
                    Try
                        pg.Fill = New SolidColorBrush(ColorConverter.ConvertFromString(mp.ColourGroup))
                        p.ColourGroup = mp.ColourGroup
                    Catch ex As Exception
                        pg.Fill = New SolidColorBrush(Brushes.White.Color)
                        p.ColourGroup = Brushes.White.Color.ToString
                    End Try
                Else
                    pg.Fill = New SolidColorBrush(Brushes.White.Color)
                    p.ColourGroup = Brushes.White.Color.ToString
                End If
                pg.Stroke = New SolidColorBrush(Colors.Black)
                pg.StrokeThickness = 3.0
                pg.Opacity = 0.3
                pg.AllowDrop = True
                AddHandler pg.MouseEnter, AddressOf SelectPoly
                AddHandler pg.MouseLeave, AddressOf DeSelectPoly
                MasterCanvas.Children.Add(pg)
                ' Each paddock draws above the ones added before it. They stay under the mask's
                ' 999 while the property has fewer than 999 paddocks.
                zIndex += 1
                Panel.SetZIndex(pg, zIndex)
                ' Queues labelling for the next LayoutUpdated.
                LabelsRequired = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' The first column of the chosen row is used as the property GUID. The map is rebuilt before
    ''' the sites, so when a user changes property, the site combo's jump to index 0 can find and
    ''' highlight polygons on the new map.
    ''' </summary>
    Private Sub ComboBox1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBox1.SelectionChanged
        Dim data As DataRowView = e.AddedItems(0)
        LoadProperty(data.Item(0))
        LoadSites(data.Item(0))
    End Sub

    ''' <summary>
    ''' The user can also choose here: a site pick enables Select and highlights the matching
    ''' paddock.
    ''' </summary>
    Private Sub ComboBox2_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Only a site the user picks counts. While code sets the site, formloading is raised.
        If formloading OrElse IsNothing(ComboBox2.SelectedValue) Then Exit Sub
        ' The combo value (LocationGUID) is parsed through its string form and matched against
        ' each polygon's PaddockGUID.
        SelectedPolyGUID = New Guid(ComboBox2.SelectedValue.ToString)
        Button1.IsEnabled = True
        DeselectAllPolies()
        ' Only the first paddock on that site is highlighted.
        For Each obj In MasterCanvas.Children
            Dim p As Polygon = TryCast(obj, Polygon)
            If Not IsNothing(p) Then
                Dim tag As Paddock = TryCast(p.Tag, Paddock)
                If Not IsNothing(tag) AndAlso tag.PaddockGUID = SelectedPolyGUID Then
                    ApplySelectedPolyStyle(p)
                    p.Stroke = New SolidColorBrush(Colors.Red)
                    p.StrokeThickness = 8.0
                    Exit For
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Traces the canvas rectangle, then the boundary outline, then returns to the origin. Under
    ''' the polygon's default EvenOdd fill rule the boundary interior stays unfilled, so the grey
    ''' covers only the area outside the property. It uses the canvas size measured at the time of
    ''' the call.
    ''' </summary>
    Private Function CreateInversePoly(ByVal p As Polygon) As Polygon
        Dim iPoly As New Polygon
        iPoly.Points.Add(New Point(0, 0))
        iPoly.Points.Add(New Point(0, MasterCanvas.ActualHeight))
        iPoly.Points.Add(New Point(MasterCanvas.ActualWidth, MasterCanvas.ActualHeight))
        iPoly.Points.Add(New Point(MasterCanvas.ActualWidth, 0))
        iPoly.Points.Add(New Point(0, 0))

        For Each pt As Point In p.Points
            iPoly.Points.Add(pt)
        Next
        iPoly.Points.Add(New Point(0, 0))

        iPoly.Fill = New SolidColorBrush(Brushes.Gray.Color)
        iPoly.Opacity = 0.75

        Return iPoly
    End Function

    ''' <summary>
    ''' Preview events tunnel, so clicks are seen before child controls handle them. Only a Polygon
    ''' source tagged with a Paddock that has a non-empty GUID counts, which excludes the boundary
    ''' and the mask.
    ''' </summary>
    Private Sub PaddockSelector_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        'SELECT POLY
        If e.Source.GetType Is GetType(Polygon) Then
            Dim Poly As Polygon = TryCast(e.Source, Polygon)
            Dim tag As Paddock = TryCast(Poly.Tag, Paddock)
            If Not IsNothing(tag) AndAlso tag.PaddockGUID <> Guid.Empty Then
                SelectedPolyGUID = tag.PaddockGUID
                ' Raised around the assignment so ComboBox2_SelectionChanged returns early instead
                ' of repeating this selection.
                formloading = True
                ComboBox2.SelectedValue = SelectedPolyGUID
                formloading = False
                Button1.IsEnabled = True
                DeselectAllPolies()
                ApplySelectedPolyStyle(Poly)
                Poly.Stroke = New SolidColorBrush(Colors.Red)
                Poly.StrokeThickness = 8.0
            End If
        End If
    End Sub

    ''' <summary>
    ''' MouseEnter for paddocks. Every paddock is first reset, which leaves the chosen one
    ''' untouched, and then the hovered one is lit unless it is the chosen one. Tag is always a
    ''' Paddock here, because only LoadPolies attaches this handler.
    ''' </summary>
    Private Sub SelectPoly(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        DeselectAllPolies()
        Dim selected As Polygon = TryCast(sender, Polygon)
        If Not IsNothing(selected) Then
            Dim pad As Paddock = CType(selected.Tag, Paddock)
            If pad.PaddockGUID <> SelectedPolyGUID Then ApplySelectedPolyStyle(selected)
        End If
    End Sub

    ''' <summary>
    ''' Shared by hover and selection: a thicker, more opaque outline and a bold label. Selection
    ''' callers then override the stroke with red at 8.
    ''' </summary>
    Private Sub ApplySelectedPolyStyle(ByVal p As Polygon)
        If Not IsNothing(p) Then
            p.StrokeThickness = 4.0
            p.Opacity = 0.5
            Dim tag As Paddock = TryCast(p.Tag, Paddock)
            If Not IsNothing(tag) Then
                If tag.PaddockName.Length > 0 Then
                    TextShapeDecoration.SetTextBold(p, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' MouseLeave for paddocks. It restores the normal look unless the paddock is the chosen one,
    ''' so the selection outlive the pointer.
    ''' </summary>
    Private Sub DeSelectPoly(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim selected As Polygon = TryCast(sender, Polygon)
        If Not IsNothing(selected) Then
            Dim pad As Paddock = CType(selected.Tag, Paddock)
            If pad.PaddockGUID <> SelectedPolyGUID Then ApplyNormalPolyStyle(selected)
        End If
    End Sub

    ''' <summary>
    ''' Always unbolds the label. Stroke and fill are restored only for paddocks other than the
    ''' chosen one.
    ''' </summary>
    Private Sub ApplyNormalPolyStyle(ByVal p As Polygon)
        If Not IsNothing(p) Then
            Dim tag As Paddock = TryCast(p.Tag, Paddock)
            If Not IsNothing(tag) Then
                If tag.PaddockName.Length > 0 Then
                    TextShapeDecoration.SetTextBold(p, False)
                End If
                If SelectedPolyGUID <> tag.PaddockGUID Then
                    p.Stroke = New SolidColorBrush(Colors.Black)
                    ' Dividing by the canvas scale keeps the outline about 3 pixels on screen. At
                    ' scale 2 it is 1.5; before any zoom the identity transform gives M11 = 1.
                    p.StrokeThickness = 3.0 / MasterCanvas.LayoutTransform.Value.M11

                    If tag.ColourGroup.Length > 0 Then
                        Try
                            p.Fill = New SolidColorBrush(ColorConverter.ConvertFromString(tag.ColourGroup))
                            p.StrokeThickness = 3.0 / MasterCanvas.LayoutTransform.Value.M11
                            ' Opacity is reset only when the colour parses. In the white fallback
                            ' it keeps its current value.
                            p.Opacity = 0.3
                        Catch ex As Exception
                            p.Fill = New SolidColorBrush(Brushes.White.Color)
                        End Try
                    Else
                        p.Fill = New SolidColorBrush(Brushes.White.Color)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets every Paddock-tagged polygon. The chosen paddock keeps its stroke and fill because
    ''' ApplyNormalPolyStyle skips it.
    ''' </summary>
    Private Sub DeselectAllPolies()
        For Each o In MasterCanvas.Children
            Dim p As Polygon = TryCast(o, Polygon)
            If Not IsNothing(p) Then
                Dim tag As Paddock = TryCast(p.Tag, Paddock)
                If Not IsNothing(tag) Then
                    ApplyNormalPolyStyle(p)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Scales the canvas about its top-left corner through LayoutTransform, so the ScrollViewer
    ''' sees the larger size. Strokes are divided by the scale to keep a steady on-screen width: at
    ''' 0.5, paddocks get 6 and other polygons 10.
    ''' </summary>
    Private Sub Slider1_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles Slider1.ValueChanged
        If Not formloading Then
            Dim scale As Double = Slider1.Value
            MasterCanvas.LayoutTransform = New ScaleTransform(scale, scale, 0.0, 0.0)
            For Each obj In MasterCanvas.Children
                If obj.GetType Is GetType(Polygon) Then
                    Dim tvp As Polygon = TryCast(obj, Polygon)
                    Dim tag As Paddock = TryCast(tvp.Tag, Paddock)
                    If Not IsNothing(tag) Then
                        tvp.StrokeThickness = 3.0 / scale
                    Else
                        tvp.StrokeThickness = 5.0 / scale
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub MasterCanvas_MouseWheel(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles MasterCanvas.MouseWheel
        ' One wheel notch (Delta 120) changes the scale by 0.1, and a notch back (-120) by -0.1.
        ' The slider keeps the value within its own range, and marking the event handled stops the
        ' ScrollViewer from scrolling.
        Dim zoom As Double = e.Delta / 120 * 0.1
        Slider1.Value = Slider1.Value + zoom
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Runs after layout passes, so polygons have rendered geometry for the hit tests when labels
    ''' are placed.
    ''' </summary>
    Private Sub MasterCanvas_LayoutUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MasterCanvas.LayoutUpdated
        If LabelsRequired Then AddPolyLabels()
    End Sub

    ''' <summary>
    ''' Needs an adorner layer above the canvas. Old label adorners are removed first so repeated
    ''' runs don't stack labels. Each named paddock then gets its text, an anchor and a new adorner.
    ''' </summary>
    Private Sub AddPolyLabels()
        Dim i As Integer
        Dim adLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(MasterCanvas)
        If adLayer Is Nothing Then
            MessageBox.Show("No adorner layer was found.")
            Return
        End If

        Dim OldAdorners As New List(Of Adorner)
        For Each obj In MasterCanvas.Children
            Dim m As Polygon = TryCast(obj, Polygon)
            If Not IsNothing(m) Then
                Dim pad As Paddock = TryCast(m.Tag, Paddock)
                If Not IsNothing(pad) Then
                    If Not IsNothing(adLayer.GetAdorners(m)) Then
                        For Each mAdorner As Adorner In adLayer.GetAdorners(m)
                            OldAdorners.Add(mAdorner)
                        Next
                    End If
                End If
            End If
        Next
        For Each mAdorner As Adorner In OldAdorners
            adLayer.Remove(mAdorner)
        Next

        i = 0
        'now set labels

        Try
            For Each obj In MasterCanvas.Children
                If obj.GetType Is GetType(Polygon) Then
                    Dim tvp As Polygon = CType(obj, Polygon)
                    Dim tag As Paddock = TryCast(tvp.Tag, Paddock)
                    If Not IsNothing(tag) Then
                        If tag.PaddockName.Length > 0 Then
                            TextShapeDecoration.SetText(tvp, tag.PaddockName)
                            ' A new anchor is computed only when none is stored, or when both
                            ' stored values are 0.
                            If IsNothing(tag.LabelAnchorX) Or IsNothing(tag.LabelAnchorY) Or tag.LabelAnchorX = 0 And tag.LabelAnchorY = 0 Then
                                Dim L As Integer = PGetLeft(tvp)
                                Dim T As Integer = PGetTop(tvp)
                                Dim R As Integer = PGetRight(tvp)
                                Dim B As Integer = PGetBottom(tvp)
                                Dim W As Integer = 20
                                Dim H As Integer = 6 * tag.PaddockName.Length
                                ' Starts near the bounding-box centre, moved left by 6 per
                                ' character and up by 20. Example: L=100, R=300, T=50, B=150 and
                                ' the name "North" give H=30, xi=70 and yi=30, so the start is
                                ' (170, 80).
                                Dim xi As Integer = ((R - L) / 2) - H
                                Dim yi As Integer = ((B - T) / 2) - W
                                Dim PtAnchor As New Point(L + xi, T + yi)
                                Dim X As Integer = PtAnchor.X
                                Dim GaveUp As Boolean = False
                                ' Walks right one unit at a time until the point lies inside the
                                ' shape. If x passes 2000 it gives up and returns to the starting
                                ' x.
                                Do Until GaveUp OrElse TLPointIsInPoly(PtAnchor, tvp)
                                    PtAnchor.X += 1.0
                                    If PtAnchor.X > 2000.0 Then GaveUp = True
                                Loop
                                If GaveUp Then PtAnchor.X = X
                                Dim ptex As Point = PtAnchor
                                ' Offsets the anchor by 15 in each direction, so (170, 80) becomes
                                ' (185, 95). The result is saved on the tag so later passes reuse
                                ' it.
                                ptex.X += 15.0
                                ptex.Y += 15.0
                                tag.LabelAnchorX = ptex.X
                                tag.LabelAnchorY = ptex.Y
                                TextShapeDecoration.SetAnchor(tvp, ptex)
                            Else
                                Dim ptex As New Point(tag.LabelAnchorX, tag.LabelAnchorY)
                                TextShapeDecoration.SetAnchor(tvp, ptex)
                            End If

                            Dim myTextPresenter As New TextShapeDecoration(tvp)
                            ' Not hit-testable, so clicks on a label still reach the polygon
                            ' beneath it.
                            myTextPresenter.IsHitTestVisible = False
                            myTextPresenter.ClipToBounds = True
                            adLayer.Add(myTextPresenter)
                            i += 1
                        Else
                            LabelsRequired = False
                        End If
                    End If
                End If
            Next
            ' If an exception is swallowed below, this line is skipped and the flag stays set, so
            ' labelling is retried on the next layout pass.
            LabelsRequired = False
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Moves right until the point is inside the shape, then down while it stays inside. It returns
    ''' the first point below that inside run.
    ''' </summary>
    Private Function GetPointInPoly(ByVal p As Point, ByVal poly As Polygon) As Point
        Dim PtInPoly As Point = p
        Do Until TLPointIsInPoly(PtInPoly, poly)
            PtInPoly.X += 1.0
        Loop
        Do While BLPointIsInPoly(PtInPoly, poly)
            PtInPoly.Y += 1.0
        Loop

        Return PtInPoly
    End Function

    Private Function TLPointIsInPoly(ByVal p As Point, ByVal poly As Polygon) As Boolean
        ' RenderedGeometry uses the polygon's own coordinates, the same space as its Points, so
        ' canvas points need no conversion.
        Dim myGeometry As Geometry = poly.RenderedGeometry
        Dim result As Boolean = myGeometry.FillContains(p)
        Return result
    End Function

    Private Function BLPointIsInPoly(ByVal p As Point, ByVal poly As Polygon) As Boolean
        ' Same test as TLPointIsInPoly.
        Dim myGeometry As Geometry = poly.RenderedGeometry
        Dim result As Boolean = myGeometry.FillContains(p)
        Return result
    End Function

    ''' <summary>
    ''' Starts from a value larger than any expected coordinate and keeps the minimum X. CInt rounds
    ''' halves to even, and a polygon with no points returns the start value.
    ''' </summary>
    Private Function PGetLeft(ByVal poly As Polygon) As Integer
        Dim Xi As Integer = 1500000
        For Each pt As Point In poly.Points
            If pt.X < Xi Then Xi = CInt(pt.X)
        Next
        Return Xi
    End Function

    Private Function PGetTop(ByVal poly As Polygon) As Integer
        Dim Yi As Integer = 1500000
        For Each pt As Point In poly.Points
            If pt.Y < Yi Then Yi = CInt(pt.Y)
        Next
        Return Yi
    End Function

    Private Function PGetRight(ByVal poly As Polygon) As Integer
        ' Starts from 0, so a shape lying wholly at negative X reports 0.
        Dim Xa As Integer = 0
        For Each pt As Point In poly.Points
            If pt.X > Xa Then Xa = CInt(pt.X)
        Next
        Return Xa
    End Function

    Private Function PGetBottom(ByVal poly As Polygon) As Integer
        ' Starts from 0, so a shape lying wholly at negative Y reports 0.
        Dim Ya As Integer = 0
        For Each pt As Point In poly.Points
            If pt.Y > Ya Then Ya = CInt(pt.Y)
        Next
        Return Ya
    End Function

    ''' <summary>
    ''' Select is enabled only after a site or paddock is chosen, and it returns that GUID.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click
        SelectedPaddock = SelectedPolyGUID
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button2.Click
        ' Cancel always returns Guid.Empty, even if a paddock was chosen.
        SelectedPaddock = Guid.Empty
        Me.Close()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button3.Click
        ResizeForm()
    End Sub

    ''' <summary>
    ''' Toggles between a compact 324×181 window and a full 1113×496 one. Any height of at least 496
    ''' counts as full.
    ''' </summary>
    Private Sub ResizeForm()
        If Me.Height >= 496.0 Then
            Me.Height = 181.0
            Me.Width = 324.0
        Else
            Me.Height = 496.0
            Me.Width = 1113.0
        End If
    End Sub

End Class
