' Lets the user move animals between paddocks by dragging rows from one of two grids onto paddock
' polygons drawn over a property map. Choosing a property in the combo box loads it through
' dbInteraction. It is painted as a background image with coloured paddock polygons, a highlighted
' outline and a grey outside mask, and labels are added from LayoutUpdated after layout. The
' location table for the viewing date feeds the second grid, filtered to the clicked paddock or to
' animals with no location. A drop onto a paddock opens a details popup, whose OK handler records
' one movement per dragged record under a shared batch GUID and then reports counts.
' SelectedPolyGUID and the held records in data are the shared state that links hover, click,
' drag, drop and OK.
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Infragistics.Windows
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Selection
Imports System.Windows.Media.Animation
Imports VisualFarm.WPFShapeTextDecoration


Partial Public Class AnimalMoverWindow
    Inherits Window


    ''' <summary>
    ''' Stays True until Loaded finishes, so slider changes made during start-up do not rescale the
    ''' canvas.
    ''' </summary>
    Private formloading As Boolean = True
    Private Structure strAnimalsRef
        Dim Animals As List(Of Guid)
        Dim AnimalCount As Integer
    End Structure
    Private CurrentMap As dbInteraction.PropertyMap
    ''' <summary>
    ''' Running z-order for paddock polygons, which get 1, 2, 3 and so on, so they sit beneath the
    ''' mask at 999 and the outline at 1000.
    ''' </summary>
    Private zIndex As Integer = 0
    ''' <summary>
    ''' Set when paddock polygons are added and cleared once AddPolyLabels completes;
    ''' MasterCanvas_LayoutUpdated draws labels only while it is True.
    ''' </summary>
    Private LabelsRequired As Boolean = False
    ''' <summary>
    ''' Paddock GUID of the clicked or dragged-over polygon, with Guid.Empty meaning none. It is at
    ''' once the highlighted paddock, the paddock listed in the second grid and the destination used
    ''' by Drop and the OK handler.
    ''' </summary>
    Private SelectedPolyGUID As Guid = Guid.Empty
    Private DragStarted As Boolean = False
    ''' <summary>
    ''' Drag image that follows the cursor; it lives on MasterGrid's adorner layer and is removed
    ''' after DoDragDrop returns and on Drop.
    ''' </summary>
    Private dragAdorner As AdornerDragDrop = Nothing
    ''' <summary>
    ''' Records selected when a drag starts, kept through the details popup so the OK handler moves
    ''' exactly the dragged rows; OK and Cancel set it back to Nothing.
    ''' </summary>
    Private data As DataPresenterBase.SelectedItemHolder
    Private dragSource As XamDataGrid = Nothing, dragSourceItem As DataRecord = Nothing

    ''' <summary>
    ''' Animal locations as of dtpDate, loaded from the database and filtered locally by
    ''' LoadLocAnimals.
    ''' </summary>
    Private AnimalLocationsTable As DataTable
    Private HitTestContinue As Boolean = False
    Private DragSuccedded As Boolean = False
    Private SteFocus As Boolean = False


    Private _ConnString As String = ""
    ''' <summary>
    ''' Must be set before the window loads, because Loaded copies it into dbcls before the first
    ''' query.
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
    ''' Single database helper for every query in the window; it receives its connection string only
    ''' in Loaded.
    ''' </summary>
    Dim dbcls As New dbInteraction

    ''' <summary>
    ''' Shuts the details popup as the window closes, including when a move is still pending.
    ''' </summary>
    Private Sub AnimalMover_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        DetailsPopup.IsOpen = False
    End Sub

    ''' <summary>
    ''' Start-up order matters: the connection string goes in first, and the worksheet and filter
    ''' lists are bound before the animal grid so that LoadAllAnimals can read them. At that point
    ''' neither list has a selection, so the first load uses empty filter strings.
    ''' </summary>
    Private Sub AnimalMover_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        dbcls.ConnString = ConnString
        dtpDate.Value = Date.Today
        ClearCanvas()
        LoadWorksheet()
        LoadFilter()
        LoadAllAnimals()
        ' Setting SelectedIndex inside LoadProperties raises ComboBox1_SelectionChanged, which
        ' draws the first property's map.
        LoadProperties()
        ReloadAnimalsLocations()
        ' Nothing passed for a Guid arrives as Guid.Empty, so the second grid starts with animals
        ' that have no location.
        LoadLocAnimals(Nothing, "No Location")
        cbEnforceValidation.IsChecked = True
        formloading = False
    End Sub

    ''' <summary>
    ''' Removes every shape and the map image and restarts z-order numbering. Both backgrounds get
    ''' new brushes of the same system colour.
    ''' </summary>
    Private Sub ClearCanvas()
        MasterCanvas.Children.Clear()
        Dim brush As New SolidColorBrush(SystemColors.ControlLightColor)
        MasterCanvas.Background = brush
        Dim b As New SolidColorBrush(SystemColors.ControlLightColor)
        ScrollViewer1.Background = b
        zIndex = 0
    End Sub

    ''' <summary>
    ''' Binds the property list with the property GUID as the selected value; a load failure is only
    ''' reported in a message box.
    ''' </summary>
    Private Sub LoadProperties()
        Try
            Dim dtProperties As DataTable = dbcls.getProperties
            comboBox1.ItemsSource = dtProperties.DefaultView
            ComboBox1.DisplayMemberPath = "PropertyName"
            ComboBox1.SelectedValuePath = "PropertyGUID"
            ' Selecting the first row fires SelectionChanged and so the first map load; an empty
            ' table leaves nothing selected.
            ComboBox1.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Draws the property only when it has a GUID and at least one paddock polygon. Otherwise, and
    ''' on any exception, the canvas is left blank without a message.
    ''' </summary>
    Private Sub LoadProperty(ByVal Pguid As System.Guid)
        Try
            ClearCanvas()
            CurrentMap = dbcls.LoadProperty(Pguid)

            If CurrentMap.PropertyGUID <> Guid.Empty AndAlso Not IsNothing(CurrentMap.MapPolies) AndAlso CurrentMap.MapPolies.Count > 0 Then
                If CurrentMap.MapFileName.Length > 0 Then
                    Dim ibc As New ImageSourceConverter()
                    Dim tb As New ImageBrush
                    tb.Stretch = Stretch.Uniform
                    tb.AlignmentX = AlignmentX.Left
                    tb.AlignmentY = AlignmentY.Top
                    ' ImageSourceConverter turns the stored file name or URI string into an image.
                    ' Uniform stretch aligned top-left starts the image at the canvas origin, the
                    ' same origin the polygon points use.
                    tb.ImageSource = ibc.ConvertFromString(CurrentMap.MapFileName)
                    MasterCanvas.Background = tb
                End If
                ' The outline and paddocks need a map GUID, so a property without one shows at
                ' most its background image.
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

    Private Sub LoadMapPoly()
        ' The string tag "Map" makes TryCast to Paddock return Nothing, so labelling, styling and
        ' selection code all pass over the outline.
        If Not IsNothing(CurrentMap) AndAlso Not IsNothing(CurrentMap.MapPropertyPoly) Then
            Dim MapPoly As New Polygon
            For Each pt As dbInteraction.PolyPoints In CurrentMap.MapPropertyPoly
                MapPoly.Points.Add(New Point(pt.X, pt.Y))
            Next
            MapPoly.Tag = "Map"
            MapPoly.Stroke = New SolidColorBrush(Colors.Yellow)
            MapPoly.StrokeThickness = 5
            MasterCanvas.Children.Add(MapPoly)
            Panel.SetZIndex(MapPoly, 1000)

            'Now we create the inverse of the MapPoly to be used as a mask over all the other content
            Dim InversePoly As Polygon = CreateInversePoly(MapPoly)
            InversePoly.Tag = "InverseMap"
            MasterCanvas.Children.Add(InversePoly)
            ' The mask at 999 sits above every paddock and below the outline at 1000.
            Panel.SetZIndex(InversePoly, 999)
        End If
    End Sub
    Private Sub LoadPolies()
        If CurrentMap.MapPolies.Length > 0 Then
            ' Each entry becomes a polygon whose Tag holds a Paddock with name, GUIDs and colour.
            ' All later code finds paddocks through that tag.
            For Each m As dbInteraction.MapPolies In CurrentMap.MapPolies
                Dim p As New Polygon()
                Dim newPaddock As New Paddock
                newPaddock.PaddockName = m.PaddockName
                newPaddock.PaddockGUID = m.PaddockRef
                newPaddock.PolyGUID = m.PolyGUID
                p.Tag = newPaddock

                If Not IsNothing(m.PaddockDesc) AndAlso m.PaddockDesc.Length > 0 Then
                    p.ToolTip = m.PaddockDesc
                Else
                    p.ToolTip = Nothing
                End If
                For Each pt As dbInteraction.PolyPoints In m.PolyPoints
                    p.Points.Add(New Point(pt.X, pt.Y))
                Next
                ' ColorConverter accepts colour names or hex strings. An unparseable value throws
                ' and falls back to white, and the Paddock stores the colour actually used so
                ' ApplyNormalPolyStyle can restore the same fill.
                If m.ColourGroup.Length > 0 Then
                    Try
                        p.Fill = New System.Windows.Media.SolidColorBrush(ColorConverter.ConvertFromString(m.ColourGroup))
                        newPaddock.ColourGroup = m.ColourGroup
                    Catch ex As Exception
                        p.Fill = New System.Windows.Media.SolidColorBrush(Brushes.White.Color)
                        newPaddock.ColourGroup = Brushes.White.Color.ToString
                    End Try
                Else
                    p.Fill = New System.Windows.Media.SolidColorBrush(Brushes.White.Color)
                    newPaddock.ColourGroup = Brushes.White.Color.ToString
                End If

                p.Stroke = New SolidColorBrush(Colors.Black)
                p.StrokeThickness = 3
                p.Opacity = 0.3
                ' Lets the polygon raise drag events, which reach the window's DragOver and Drop
                ' handlers with the polygon as source.
                p.AllowDrop = True
                AddHandler p.MouseEnter, AddressOf SelectPoly
                AddHandler p.MouseLeave, AddressOf DeSelectPoly

                MasterCanvas.Children.Add(p)
                ' ClearCanvas resets zIndex, so each property's numbering starts again below the
                ' mask's 999.
                zIndex = zIndex + 1
                Panel.SetZIndex(p, zIndex)
                LabelsRequired = True
            Next
        End If
    End Sub


#Region " Combo Boxes "
    Private Sub ComboBox1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBox1.SelectionChanged
        ' AddedItems(0) is the newly chosen row; its first column is passed as the property GUID.
        Dim o As DataRowView = CType(e.AddedItems.Item(0), DataRowView)
        LoadProperty(o(0))
        ReloadAnimalsLocations()
        ' SelectedPolyGUID is not reset when the property changes, so the grid keeps listing the
        ' previously selected paddock.
        If Not IsNothing(SelectedPolyGUID) AndAlso SelectedPolyGUID <> System.Guid.Empty Then
            LoadLocAnimals(SelectedPolyGUID, dbcls.GetLocName(SelectedPolyGUID))
        Else
            LoadLocAnimals(Nothing, "No Location")
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Builds one polygon that traces the whole canvas square and then the map outline. WPF
    ''' polygons fill with the even-odd rule by default, so the area inside the map outline is left
    ''' unfilled and only the outside is greyed.
    ''' </summary>
    Private Function CreateInversePoly(ByVal p As Polygon) As Polygon
        Dim InversePoly As New Polygon()
        InversePoly.Points.Add(New Point(0, 0))
        ' Uses the canvas's current ActualWidth and ActualHeight, so the mask covers the canvas as
        ' sized when the map is loaded.
        InversePoly.Points.Add(New Point(0, MasterCanvas.ActualHeight))
        InversePoly.Points.Add(New Point(MasterCanvas.ActualWidth, MasterCanvas.ActualHeight))
        InversePoly.Points.Add(New Point(MasterCanvas.ActualWidth, 0))
        InversePoly.Points.Add(New Point(0, 0))
        Dim r As PointCollection = p.Points
        For Each h As Point In r
            InversePoly.Points.Add(h)
        Next
        ' Returning to (0,0) after the outline joins the inner ring back to the outer square, so
        ' both form one figure.
        InversePoly.Points.Add(New Point(0, 0))
        InversePoly.Fill = New SolidColorBrush(Brushes.Gray.Color)
        InversePoly.Opacity = 0.75
        Return InversePoly
    End Function

    ''' <summary>
    ''' Display and value are both the worksheet name. No item is selected initially, so the
    ''' worksheet filter starts out empty.
    ''' </summary>
    Private Sub LoadWorksheet()
        Try
            Dim dtWorksheet As DataTable = dbcls.GetWorksheets
            cmbWorksheet.ItemsSource = dtWorksheet.DefaultView
            cmbWorksheet.DisplayMemberPath = "WorksheetName"
            cmbWorksheet.SelectedValuePath = "WorksheetName"
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub LoadFilter()
        Try
            Dim dtFilter As DataTable = dbcls.GetFilters
            cmbFilter.ItemsSource = dtFilter.DefaultView
            cmbFilter.DisplayMemberPath = "FilterName"
            ' The selected value is the row's WhereClause text, which LoadAllAnimals hands
            ' unchanged to Animals_GetAnimals.
            cmbFilter.SelectedValuePath = "WhereClause"
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the all-animals grid from the current filter and worksheet, using empty strings
    ''' when nothing is chosen. It then hides the GUID column, allows extended multi-row selection,
    ''' makes the tag read-only and refreshes the count label.
    ''' </summary>
    Private Sub LoadAllAnimals()
        Try
            Try
                grdAllAnimals.SelectedItems.Records.Clear()
            Catch ex As Exception
                'We don't care if it failed because none could be selected which generates an exception but the desired outcome was all records deselected
            End Try
            Dim FilterString As String = ""
            If Not IsNothing(cmbFilter.SelectedValue) Then FilterString = CStr(cmbFilter.SelectedValue)
            Dim WorksheetString As String = ""
            If Not IsNothing(cmbWorksheet.SelectedValue) Then WorksheetString = CStr(cmbWorksheet.SelectedValue)
            Dim dtAnimals As DataTable = dbcls.Animals_GetAnimals(FilterString, WorksheetString)

            grdAllAnimals.DataSource = dtAnimals.DefaultView
            ' Field settings are applied after binding because the fields come from the new table;
            ' a table without AnimalGUID or AnimalTag throws and is reported.
            grdAllAnimals.Records.FieldLayout.Fields("AnimalGUID").Visibility = System.Windows.Visibility.Collapsed
            grdAllAnimals.Records.FieldLayout.Settings.SelectionTypeRecord = Infragistics.Windows.Controls.SelectionType.Extended
            grdAllAnimals.Records.FieldLayout.FieldSettings.CellClickAction = CellClickAction.SelectCell
            grdAllAnimals.Records.FieldLayout.Fields("AnimalTag").Settings.AllowEdit = False
            grdAllAnimals.Records.FieldLayout.FieldSettings.CellWidth = 180
            lblAllAnimalsCount.Content = grdAllAnimals.Records.Count().ToString() & " Animals"
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub ReloadAnimalsLocations()
        Try
            ' On failure the previous table stays in place, so the grids keep showing older
            ' locations.
            AnimalLocationsTable = dbcls.Animals_GetAnimalsInLocation(dtpDate.Value)
        Catch ex As Exception
            MsgBox("Failed to load Animals Current Locations: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Filters the location table in memory. ToTable copies the matching rows into a new table, so
    ''' the grid shows a snapshot until the next call.
    ''' </summary>
    Private Sub LoadLocAnimals(ByVal locGUID As Guid, ByVal PaddockName As String)
        Dim LocDataView As New DataView(AnimalLocationsTable)
        ' Callers pass Nothing for the no-location case, which becomes Guid.Empty and selects rows
        ' whose LocationGUID is null.
        If locGUID = Guid.Empty Then
            LocDataView.RowFilter = "LocationGUID IS NULL"
        Else
            ' Compares against the GUID's text form, for example "LocationGUID = '<guid text>'",
            ' which matches rows whose LocationGUID holds the same GUID.
            LocDataView.RowFilter = "LocationGUID = '" & locGUID.ToString & "'"
        End If

        grdLocAnimals.SelectedItems.Records.Clear()
        grdLocAnimals.DataSource = LocDataView.ToTable.DefaultView
        grdLocAnimals.Records.FieldLayout.Fields("AnimalGUID").Visibility = System.Windows.Visibility.Collapsed
        grdLocAnimals.Records.FieldLayout.Fields("LocationGUID").Visibility = System.Windows.Visibility.Collapsed
        grdLocAnimals.Records.FieldLayout.Settings.SelectionTypeRecord = Infragistics.Windows.Controls.SelectionType.Extended
        grdLocAnimals.Records.FieldLayout.FieldSettings.CellClickAction = CellClickAction.SelectCell
        grdLocAnimals.Records.FieldLayout.Fields("AnimalTag").Settings.AllowEdit = False
        grdLocAnimals.Records.FieldLayout.FieldSettings.CellWidth = 180

        lblLocAnimalsCount.Content = grdLocAnimals.Records.Count().ToString() & " Animals"

        gbAnimalsInLoc.Content = "Animals in: " & PaddockName
    End Sub

    ''' <summary>
    ''' Acts only when the click source is a Polygon. A paddock click selects and lists that
    ''' paddock. A click on the outline, the mask or a paddock with an empty GUID clears the
    ''' selection and lists unlocated animals. Clicks elsewhere leave the selection alone.
    ''' </summary>
    Private Sub AnimalMover_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        If (e.Source.GetType Is GetType(Polygon)) Then
            Dim shape As Polygon = TryCast(e.Source, Polygon)
            Dim PadInst As Paddock = TryCast(shape.Tag, Paddock)
            If Not IsNothing(PadInst) AndAlso PadInst.PaddockGUID <> Guid.Empty Then
                SelectedPolyGUID = PadInst.PaddockGUID
                DeselectAllPolies()
                ApplySelectedPolyStyle(shape)
                LoadLocAnimals(PadInst.PaddockGUID, PadInst.PaddockName)
            Else
                ' Assigning Nothing to a Guid stores Guid.Empty.
                SelectedPolyGUID = Nothing
                DeselectAllPolies()
                LoadLocAnimals(Nothing, "No Location")
            End If
        End If
    End Sub

    Private Sub AnimalMover_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.PreviewMouseMove
        ' Keeps the drag image under the cursor while a drag is flagged as started.
        If DragStarted Then
            dragAdorner.UpdatePosition(e.GetPosition(MasterGrid))
        End If
    End Sub

    Private Sub grdAllAnimals_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' Starts a drag when the left button is held over the grid with at least one record
        ' selected. Clearing SelectedPolyGUID means there is no destination until DragOver finds a
        ' paddock.
        If (Mouse.LeftButton = MouseButtonState.Pressed) AndAlso grdAllAnimals.SelectedItems.Count > 0 Then
            Dim dragSource As XamDataGrid = grdAllAnimals
            data = dragSource.SelectedItems
            Dim cell As New Label

            If TypeOf data Is DataPresenterBase.SelectedItemHolder And Mouse.LeftButton = MouseButtonState.Pressed Then
                ' Any earlier drag image is removed first, so MasterGrid carries only one.
                RemoveAdorner()
                dragAdorner = New AdornerDragDrop(MasterGrid, cell, data, Nothing)
                AdornerLayer.GetAdornerLayer(MasterGrid).Add(dragAdorner)
                dragAdorner.UpdatePosition(e.GetPosition(MasterGrid))
                DragStarted = True
                SelectedPolyGUID = Guid.Empty
                DragSuccedded = False
                ' DoDragDrop blocks until the drop or a cancel, so the RemoveAdorner after it runs
                ' in both cases.
                DragDrop.DoDragDrop(dragSource, data, DragDropEffects.Link)
                RemoveAdorner()
            End If
        End If
    End Sub
    Private Sub grdLocAnimals_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' Repeats the drag start for the location grid, so animals already in a paddock can be
        ' dragged to another one.
        If (Mouse.LeftButton = MouseButtonState.Pressed) AndAlso grdLocAnimals.SelectedItems.Count > 0 Then
            Dim dragSource As XamDataGrid = grdLocAnimals
            data = dragSource.SelectedItems
            Dim cell As New Label
            If TypeOf data Is DataPresenterBase.SelectedItemHolder And Mouse.LeftButton = MouseButtonState.Pressed Then
                RemoveAdorner()
                dragAdorner = New AdornerDragDrop(MasterGrid, cell, data, Nothing)
                AdornerLayer.GetAdornerLayer(MasterGrid).Add(dragAdorner)
                dragAdorner.UpdatePosition(e.GetPosition(MasterGrid))
                DragStarted = True
                SelectedPolyGUID = Guid.Empty
                DragDrop.DoDragDrop(dragSource, data, DragDropEffects.Link)
                RemoveAdorner()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The paddock under the cursor becomes the drop target while dragging. Moving off every
    ''' paddock resets the target to Empty. A drag from outside the window, with no drag image,
    ''' is ignored.
    ''' </summary>
    Private Sub AnimalMover_DragOver(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DragOver
        If IsNothing(dragAdorner) Then Exit Sub
        dragAdorner.UpdatePosition(e.GetPosition(MasterGrid))
        If (e.Source.GetType Is GetType(Polygon)) Then
            Dim shape As Polygon = TryCast(e.Source, Polygon)
            Dim PadInst As Paddock = TryCast(shape.Tag, Paddock)
            If Not IsNothing(PadInst) Then
                SelectedPolyGUID = PadInst.PaddockGUID
                DeselectAllPolies()
                ApplySelectedPolyStyle(shape)
            Else
                SelectedPolyGUID = Nothing
                DeselectAllPolies()
            End If
        Else
            SelectedPolyGUID = Nothing
            DeselectAllPolies()
        End If
    End Sub

    Private Sub AnimalMover_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.Drop
        DragSuccedded = True
        RemoveAdorner()
        ' A drop outside any paddock ends here with nothing moved and the records still held in
        ' data.
        If IsNothing(SelectedPolyGUID) Or SelectedPolyGUID = Guid.Empty Then Exit Sub
        ' Disables the map and greys the panels while the popup is open; the OK and Cancel
        ' handlers re-enable them.
        MasterGrid.IsEnabled = False
        MasterGrid.Background = New SolidColorBrush(Colors.LightGray)
        gbAllAnimals.Background = New SolidColorBrush(Colors.LightGray)
        gbAnimalsInLoc.Background = New SolidColorBrush(Colors.LightGray)
        Dim s As String = dbcls.GetLocName(SelectedPolyGUID)
        lblPopupTitle.Content = "Moving " & data.Records.Count.ToString & " animals to " & s
        ' The move date defaults to the viewing date as short-date text, which the OK handler
        ' parses back with CDate.
        dtpMoveDate.Text = CDate(dtpDate.Value).ToShortDateString
        tbMoveNote.Text = ""
        tbVendorDec.Text = ""

        ' The popup opens at the mouse point and the note box takes the keyboard, so Enter there
        ' commits at once.
        DetailsPopup.Placement = System.Windows.Controls.Primitives.PlacementMode.MousePoint
        DetailsPopup.IsOpen = True

        Keyboard.Focus(tbMoveNote)
        DragStarted = False
    End Sub

    ''' <summary>
    ''' Hover highlight. It clears the others first and skips the selected paddock, which already
    ''' carries the selected style. CType on Tag holds because LoadPolies attaches this handler only
    ''' to paddock polygons.
    ''' </summary>
    Private Sub SelectPoly(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        DeselectAllPolies()
        Dim mp As Polygon = TryCast(sender, Polygon)
        If Not IsNothing(mp) Then
            Dim p As Paddock = CType(mp.Tag, Paddock)
            If p.PaddockGUID <> SelectedPolyGUID Then ApplySelectedPolyStyle(mp)
        End If
    End Sub
    ''' <summary>
    ''' Thicker stroke, higher opacity and a bold label for named paddocks, set through
    ''' TextShapeDecoration's attached property. This stroke width is not divided by the zoom.
    ''' </summary>
    Private Sub ApplySelectedPolyStyle(ByVal p As Polygon)
        If Not IsNothing(p) Then
            p.StrokeThickness = 4
            p.Opacity = 0.5
            Dim mp As Paddock = TryCast(p.Tag, Paddock)
            If Not IsNothing(mp) AndAlso mp.PaddockName.Length > 0 Then
                TextShapeDecoration.SetTextBold(p, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mouse leave restores the normal style except on the selected paddock, which keeps its
    ''' highlight.
    ''' </summary>
    Private Sub DeSelectPoly(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim mp As Polygon = TryCast(sender, Polygon)
        If Not IsNothing(mp) Then
            Dim mPaddock As Paddock = CType(mp.Tag, Paddock)
            If mPaddock.PaddockGUID <> SelectedPolyGUID Then ApplyNormalPolyStyle(mp)
        End If
    End Sub

    ''' <summary>
    ''' Bold is turned off for every named paddock, but fill and stroke are restored only for
    ''' paddocks other than SelectedPolyGUID.
    ''' </summary>
    Private Sub ApplyNormalPolyStyle(ByVal p As Polygon)
        If Not IsNothing(p) Then
            Dim mp As Paddock = TryCast(p.Tag, Paddock)
            If Not IsNothing(mp) Then
                If mp.PaddockName.Length > 0 Then
                    TextShapeDecoration.SetTextBold(p, False)
                End If
                If SelectedPolyGUID <> mp.PaddockGUID Then
                    p.Stroke = New SolidColorBrush(Colors.Black)
                    ' M11 is the canvas's horizontal scale, so dividing keeps the outline 3 units
                    ' wide on screen; at zoom 1.5 the stroke becomes 2.
                    p.StrokeThickness = 3 / MasterCanvas.LayoutTransform.Value.M11
                    If mp.ColourGroup.Length > 0 Then
                        Try
                            p.Fill = New SolidColorBrush(ColorConverter.ConvertFromString(mp.ColourGroup))
                            p.StrokeThickness = 3 / MasterCanvas.LayoutTransform.Value.M11
                            p.Opacity = 0.3
                        Catch ex As Exception
                            p.Fill = New System.Windows.Media.SolidColorBrush(Brushes.White.Color)
                        End Try
                    Else
                        p.Fill = New System.Windows.Media.SolidColorBrush(Brushes.White.Color)
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Callers set SelectedPolyGUID first, so the old selection returns to normal while the new one
    ''' keeps its fill and stroke until ApplySelectedPolyStyle restyles it.
    ''' </summary>
    Private Sub DeselectAllPolies()
        For Each o As Object In MasterCanvas.Children
            Dim p As Polygon = TryCast(o, Polygon)
            If Not IsNothing(p) Then
                Dim mp As Paddock = TryCast(p.Tag, Paddock)
                If Not IsNothing(mp) Then
                    ApplyNormalPolyStyle(p)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scale is the slider value minus 0.025, and strokes are divided by it to keep on-screen width
    ''' constant. For example, slider 2.025 gives scale 2, paddock strokes 1.5 and 2.5 for the
    ''' outline and mask. Both look the same width as at scale 1.
    ''' </summary>
    Private Sub Slider1_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles Slider1.ValueChanged
        If Not formloading Then
            Dim vsc As Double = Slider1.Value - 0.025
            MasterCanvas.LayoutTransform = New ScaleTransform(vsc, vsc, 0, 0)
            Dim StrokeScalePoly As Polygon
            Dim vPaddock As Paddock
            For Each o As Object In MasterCanvas.Children
                If o.GetType() Is GetType(Polygon) Then
                    StrokeScalePoly = TryCast(o, Polygon)
                    vPaddock = TryCast(StrokeScalePoly.Tag, Paddock)
                    If Not IsNothing(vPaddock) Then
                        StrokeScalePoly.StrokeThickness = 3 / vsc
                    Else
                        StrokeScalePoly.StrokeThickness = 5 / vsc
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub MasterCanvas_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs)
        ' A standard wheel notch reports Delta 120, so each notch changes the slider by 0.1; two
        ' notches up (240) add 0.2, within the slider's own limits.
        Dim vDelta As Double = e.Delta / 120 * 0.1
        Slider1.Value += vDelta
        ' Marks the event handled so the surrounding ScrollViewer does not scroll as well.
        e.Handled = True
    End Sub

#Region " SubMaps Code"
    Private Sub MasterCanvas_LayoutUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MasterCanvas.LayoutUpdated
        ' LayoutUpdated fires after every layout pass; the flag limits label work to once per
        ' property load.
        If LabelsRequired Then
            AddPolyLabels()
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds paddock labels. Existing label adorners are removed first so repeated runs do not
    ''' stack them. Each named paddock then gets its text, an anchor that is computed or reused, and
    ''' a TextShapeDecoration adorner that ignores hit testing. Exceptions are swallowed, which
    ''' leaves LabelsRequired True, so the next layout pass tries again.
    ''' </summary>
    Private Sub AddPolyLabels()
        Dim layer As AdornerLayer = AdornerLayer.GetAdornerLayer(MasterCanvas)
        Dim p As Point
        Dim pLeft, pTop, pRight, pBottom As Integer
        If IsNothing(layer) Then
            MessageBox.Show("No adorner layer was found.")
            Return
        Else
            ' Adorners are collected first and removed afterwards, so the layer is not changed
            ' while the children are being enumerated.
            Dim RemoveList As New List(Of Adorner)
            For Each o As Object In MasterCanvas.Children
                Dim s As Polygon = TryCast(o, Polygon)
                If Not IsNothing(s) Then
                    Dim pd As Paddock = TryCast(s.Tag, Paddock)
                    If Not IsNothing(pd) AndAlso Not IsNothing(layer.GetAdorners(s)) Then
                        For Each a As Adorner In layer.GetAdorners(s)
                            RemoveList.Add(a)
                        Next
                    End If
                End If
            Next
            For Each a As Adorner In RemoveList
                layer.Remove(a)
            Next
        End If
        Dim l As Integer = 0
        Try
            For Each o As Object In MasterCanvas.Children
                If o.GetType() Is GetType(Polygon) Then
                    Dim PaddockPoly As Polygon = CType(o, Polygon)
                    Dim mp As Paddock = TryCast(PaddockPoly.Tag, Paddock)
                    If Not IsNothing(mp) Then
                        If mp.PaddockName.Length > 0 Then
                            TextShapeDecoration.SetText(PaddockPoly, mp.PaddockName)
                            ' An anchor of (0,0) counts as unset. Once computed, the anchor is
                            ' cached on the Paddock and reused on later runs.
                            If IsNothing(mp.LabelAnchorX) Or IsNothing(mp.LabelAnchorY) Or (mp.LabelAnchorX = 0 And mp.LabelAnchorY = 0) Then
                                pLeft = PGetLeft(PaddockPoly)
                                pTop = PGetTop(PaddockPoly)
                                pRight = PGetRight(PaddockPoly)
                                pBottom = PGetBottom(PaddockPoly)
                                Dim TextHeight As Integer = 20
                                ' Rough centring. "North" (5 characters) gives width 30; a 200×100
                                ' box gives offsets 100−30 = 70 and 50−20 = 30, so the search
                                ' starts at (left+70, top+30). The "/" yields a Double that is
                                ' rounded when stored as Integer.
                                Dim TextWidth As Integer = 6 * mp.PaddockName.Length
                                Dim RectWidth As Integer = pRight - pLeft
                                Dim RectHeight As Integer = pBottom - pTop
                                Dim HorizOffset As Integer = (RectWidth) / 2 - TextWidth
                                Dim VertOffset As Integer = (RectHeight) / 2 - TextHeight
                                p = New Point((pLeft + HorizOffset), (pTop + VertOffset))
                                Dim startx As Integer = p.X
                                Dim done As Boolean = False
                                ' Steps right one unit at a time until the point lies in the fill.
                                ' Past x 2000 the search stops and the original x is used, for
                                ' example when a concave paddock has no fill to the right of the
                                ' start.
                                While done = False And Not TLPointIsInPoly(p, PaddockPoly)
                                    p.X = p.X + 1
                                    If p.X > 2000 Then
                                        done = True
                                    End If
                                End While
                                If done = True Then
                                    p.X = startx
                                End If
                                Dim p1 As Point = p
                                ' Moves the anchor 15 units right and down from the found point,
                                ' placing the text inside the shape.
                                p1.X = p1.X + 15
                                p1.Y = p1.Y + 15
                                mp.LabelAnchorX = p1.X
                                mp.LabelAnchorY = p1.Y
                                TextShapeDecoration.SetAnchor(PaddockPoly, p1)
                            Else
                                Dim p2 As New Point(mp.LabelAnchorX, mp.LabelAnchorY)
                                TextShapeDecoration.SetAnchor(PaddockPoly, p2)
                            End If
                            Dim LabelAdorner As New TextShapeDecoration(PaddockPoly)
                            LabelAdorner.IsHitTestVisible = False
                            LabelAdorner.ClipToBounds = True
                            layer.Add(LabelAdorner)
                            l = l + 1
                        Else
                            ' Paddocks without a name get no label.
                            LabelsRequired = False
                        End If
                    End If
                End If
            Next
            LabelsRequired = False
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Moves right until the point is inside, then down while it stays inside, and returns the
    ''' first point below the fill in that column.
    ''' </summary>
    Private Function GetPointInPoly(ByVal p As Point, ByVal poly As Polygon) As Point
        Dim p1 As Point = p
        While Not TLPointIsInPoly(p1, poly)
            p1.X = p1.X + 1
        End While
        While BLPointIsInPoly(p1, poly)
            p1.Y = p1.Y + 1
        End While
        Return p1
    End Function
    Private Function TLPointIsInPoly(ByVal p As Point, ByVal poly As Polygon) As Boolean
        ' Both containment helpers test the point against the polygon's rendered geometry fill, so
        ' their results depend on the polygon having been laid out.
        Dim g As Geometry = poly.RenderedGeometry()
        Dim f As Boolean = g.FillContains(p)
        Return f
    End Function
    Private Function BLPointIsInPoly(ByVal p As Point, ByVal poly As Polygon) As Boolean
        Dim g As Geometry = poly.RenderedGeometry()
        Dim f As Boolean = g.FillContains(p)
        Return f
    End Function
    Private Function PGetLeft(ByVal poly As Polygon) As Integer
        ' Bounding-box helpers. Minimums start at 1500000 and maximums at 0, so a polygon lying
        ' wholly at negative coordinates reports right or bottom as 0. Double coordinates are
        ' rounded to Integer.
        Dim n As Integer = 1500000
        For Each p As Point In poly.Points
            If p.X < n Then n = p.X
        Next
        Return n
    End Function
    Private Function PGetTop(ByVal poly As Polygon) As Integer
        Dim n As Integer = 1500000
        For Each p As Point In poly.Points
            If p.Y < n Then n = p.Y
        Next
        Return n
    End Function
    Private Function PGetRight(ByVal poly As Polygon) As Integer
        Dim n As Integer = 0
        For Each p As Point In poly.Points
            If p.X > n Then n = p.X
        Next
        Return n
    End Function
    Private Function PGetBottom(ByVal poly As Polygon) As Integer
        Dim n As Integer = 0
        For Each p As Point In poly.Points
            If p.Y > n Then n = p.Y
        Next
        Return n
    End Function
#End Region


#Region " UI operations "
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click
        ' Closes without touching SelectedPaddock.
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Clears SelectedPaddock before closing.
        SelectedPaddock = Guid.Empty
        Me.Close()
    End Sub
#End Region

    Private Sub Button3_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ResizeForm()
    End Sub

    Private Sub cmbFilter_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbFilter.SelectionChanged
        LoadAllAnimals()
    End Sub
    Private Sub cmbWorksheet_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbWorksheet.SelectionChanged
        LoadAllAnimals()
    End Sub

    Private Sub btnSelectAll_AllAnimals_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSelectAll_AllAnimals.Click
        Try
            ' Adds every record of the current record manager to the selection; errors are
            ' ignored.
            grdAllAnimals.SelectedItems.Records.AddRange(grdAllAnimals.RecordManager.Current.ToArray)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnSelectAll_LocAnimals_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSelectAll_LocAnimals.Click
        Try
            grdLocAnimals.SelectedItems.Records.AddRange(grdLocAnimals.RecordManager.Current.ToArray)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Toggles on a height of 496: from the full 1113×496 size to a compact 324×181, and back.
    ''' </summary>
    Private Sub ResizeForm()
        If Me.Height >= 496 Then
            Me.Height = 181
            Me.Width = 324
        Else
            Me.Height = 496
            Me.Width = 1113

        End If
    End Sub

    Private Sub RemoveAdorner()
        If Not IsNothing(dragAdorner) Then
            AdornerLayer.GetAdornerLayer(MasterGrid).Remove(dragAdorner)
        End If

    End Sub
    ''' <summary>
    ''' Has the CustomPopupPlacementCallback signature, so WPF tries the returned placements in
    ''' order. The first is at the mouse in canvas coordinates. The second is 200 left and 300 up of
    ''' the mouse in grid coordinates.
    ''' </summary>
    Public Function placePopup(ByVal popupSize As Size, ByVal targetSize As Size, ByVal offset As Point) As CustomPopupPlacement()
        Dim TopLeftCorner As New CustomPopupPlacement(Mouse.GetPosition(MasterCanvas), PopupPrimaryAxis.Vertical)
        ' Center the popup
        Dim Centre As New CustomPopupPlacement(New Point(Mouse.GetPosition(MasterGrid).X - 200, Mouse.GetPosition(MasterGrid).Y - 300), PopupPrimaryAxis.Horizontal)
        Return New CustomPopupPlacement() {TopLeftCorner, Centre}
    End Function

    ''' <summary>
    ''' Discards the pending move: restores the map and panels and drops the held records without
    ''' writing anything.
    ''' </summary>
    Private Sub btnDescCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        MasterGrid.IsEnabled = True
        MasterGrid.Background = Nothing
        gbAllAnimals.Background = New SolidColorBrush(Colors.White)
        gbAnimalsInLoc.Background = New SolidColorBrush(Colors.White)

        DetailsPopup.IsOpen = False
        data = Nothing
    End Sub

    Private Sub btnDescOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' One batch GUID per click groups every movement made from this drop.
        Dim BatchGuid As Guid = Guid.NewGuid
        ' Data is cleared at the end, so any further Enter press after the first commit does
        ' nothing.
        If Not IsNothing(data) Then
            Dim SuccessorFailure As String

            Dim ParentPaddock As Paddock
            Dim Successes As Integer = 0, Failures As Integer = 0
            Dim Skipped_AnimalIsWithheld As Integer = 0
            Dim Skipped_AnimalIsAlreadyAtDest As Integer = 0

            ' Checks per record, in this order. Already at the destination on the move date is
            ' always skipped. Withheld animals are skipped only when validation is enforced.
            ' Otherwise a movement is written and counted as a success or failure. CDate parses
            ' the date text in the current culture and throws on text it cannot read.
            For Each r As DataRecord In data.Records()
                ' The GUID is read back from the hidden AnimalGUID cell's text.
                If dbcls.Animals_AnimalIsAlreadyInDestination(New Guid(r.Cells.Item("AnimalGUID").Value.ToString), SelectedPolyGUID, CDate(dtpMoveDate.Text)) Then
                    Skipped_AnimalIsAlreadyAtDest += 1
                ElseIf cbEnforceValidation.IsChecked.GetValueOrDefault Then
                    If dbcls.Animals_AnimalisWithHeld(New Guid(r.Cells.Item("AnimalGUID").Value.ToString), CDate(dtpMoveDate.Text)) Then
                        Skipped_AnimalIsWithheld += 1
                    Else
                        If dbcls.Animals_AddAnimalMovement(New Guid(r.Cells.Item("AnimalGUID").Value.ToString), SelectedPolyGUID, CDate(dtpMoveDate.Text), tbVendorDec.Text, tbMoveNote.Text, BatchGuid) Then
                            Successes += 1
                        Else
                            Failures += 1
                        End If
                    End If
                Else
                    If dbcls.Animals_AddAnimalMovement(New Guid(r.Cells.Item("AnimalGUID").Value.ToString), SelectedPolyGUID, CDate(dtpMoveDate.Text), tbVendorDec.Text, tbMoveNote.Text, BatchGuid) Then
                        Successes += 1
                    Else
                        Failures += 1
                    End If

                End If

            Next
            ' Locations are reloaded for the viewing date in dtpDate, not the move date.
            ReloadAnimalsLocations()
            MasterGrid.IsEnabled = True
            MasterGrid.Background = Nothing
            gbAllAnimals.Background = New SolidColorBrush(Colors.White)
            gbAnimalsInLoc.Background = New SolidColorBrush(Colors.White)

            DetailsPopup.IsOpen = False
            DeselectAllPolies()
            ' Highlights the destination paddock's polygon and lists its animals. SelectedPolyGUID
            ' is left unchanged, so the summary below still names the drop destination.
            For Each o As Object In MasterCanvas.Children
                If o.GetType() Is GetType(Polygon) Then
                    Dim p As Polygon = TryCast(o, Polygon)
                    ParentPaddock = TryCast(p.Tag, Paddock)
                    If Not IsNothing(ParentPaddock) AndAlso ParentPaddock.PaddockGUID = SelectedPolyGUID Then
                        ApplySelectedPolyStyle(p)
                        LoadLocAnimals(ParentPaddock.PaddockGUID, ParentPaddock.PaddockName)
                        Exit For
                    End If
                End If
            Next
            data = Nothing

            ' Only non-zero counts add a line. For example, dragging 5 with 2 already there and 3
            ' moved gives the header plus two lines.
            SuccessorFailure = "Results for Movement(s) to " & dbcls.GetLocName(SelectedPolyGUID)
            If Successes > 0 Then SuccessorFailure = SuccessorFailure & vbCrLf & "Sucessfully moved " & Successes.ToString & " animals."
            If Skipped_AnimalIsAlreadyAtDest > 0 Then SuccessorFailure = SuccessorFailure & vbCrLf & "Skipped " & Skipped_AnimalIsAlreadyAtDest.ToString & " animals because they were already in the destination location."
            If Skipped_AnimalIsWithheld > 0 Then SuccessorFailure = SuccessorFailure & vbCrLf & "Skipped " & Skipped_AnimalIsWithheld.ToString & " animals because they were being withheld for 1 or more procedures and the Enforce QA checkbox was checked."
            If Failures > 0 Then SuccessorFailure = SuccessorFailure & vbCrLf & "Failed to move " & Failures.ToString & " animals."

            MsgBox(SuccessorFailure, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Movement Results")
        End If
    End Sub

    ''' <summary>
    ''' A new viewing date reloads locations and relists the selected paddock, or unlocated animals
    ''' when there is none.
    ''' </summary>
    Private Sub dtpDate_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Object)) Handles dtpDate.ValueChanged
        ReloadAnimalsLocations()
        If Not IsNothing(SelectedPolyGUID) AndAlso SelectedPolyGUID <> System.Guid.Empty Then
            LoadLocAnimals(SelectedPolyGUID, dbcls.GetLocName(SelectedPolyGUID))
        Else
            LoadLocAnimals(Nothing, "No Location")
        End If
    End Sub

    Private Sub dtpMoveDate_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles dtpMoveDate.KeyDown
        ' Enter in any popup field commits as if OK were clicked.
        If e.Key = Key.Enter Then btnDescOK_Click(Nothing, Nothing)
    End Sub

    Private Sub tbMoveNote_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tbMoveNote.KeyDown
        If e.Key = Key.Enter Then btnDescOK_Click(Nothing, Nothing)
    End Sub

    Private Sub tbVendorDec_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tbVendorDec.KeyDown
        If e.Key = Key.Enter Then btnDescOK_Click(Nothing, Nothing)
    End Sub

    Private Sub DetailsPopup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles DetailsPopup.KeyDown
        ' The popup commits on both KeyDown and KeyUp for Enter; whichever arrives second finds
        ' data already cleared and does nothing.
        If e.Key = Key.Enter Then btnDescOK_Click(Nothing, Nothing)
    End Sub

    Private Sub DetailsPopup_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles DetailsPopup.KeyUp
        If e.Key = Key.Enter Then btnDescOK_Click(Nothing, Nothing)
    End Sub

End Class
